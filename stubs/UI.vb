' Stand-in for the ACT! host's user interface (Act.UI): the application object that a plug-in
' gets, its views, its managers and a main window that a person can use.
Imports System.Drawing
Imports System.Windows.Forms
Imports Act.Framework
Imports Act.Framework.Companies
Imports Act.Framework.Contacts
Imports Act.Framework.Groups
Imports Act.Framework.Opportunities
Imports Act.Shared.Windows.Forms

Namespace Act.UI

    Public Interface IPlugin
        Sub OnLoad(ByVal actApp As ActApplication)
        Sub OnUnLoad()
    End Interface

    Public Class ActApplication

        Public Event AfterLogon As EventHandler
        Public Event CurrentViewChanged As EventHandler
        Public Event CurrentContactChanged As EventHandler
        Public Event CurrentCompanyChanged As EventHandler
        Public Event CurrentGroupChanged As EventHandler
        Public Event CurrentCompanyListChanged As EventHandler
        Public Event CurrentGroupListChanged As EventHandler
        Public Event OnActivePanelChange(ByVal newPanel As String)

        Public ReadOnly Version As Version
        Public ReadOnly ActFramework As New ActFramework
        Public ReadOnly ApplicationState As ApplicationState
        Public ReadOnly Explorer As New Explorer
        Public ReadOnly UIContactManager As UIContactManager
        Public ReadOnly UICompanyManager As UIManager
        Public ReadOnly UIGroupManager As UIManager
        Public ReadOnly UIOpportunityManager As UIOpportunityManager
        Public ReadOnly UILookupManager As UILookupManager
        Public ReadOnly MainWindow As MainWindow
        Public CurrentView As View
        Private ReadOnly Views As New Dictionary(Of String, View)

        Public Sub New(ByVal Version As Version)
            Me.Version = Version
            ApplicationState = New ApplicationState(Me)
            UIContactManager = New UIContactManager(Me, "Contact")
            UICompanyManager = New UIManager(Me, "Company")
            UIGroupManager = New UIManager(Me, "Group")
            UIOpportunityManager = New UIOpportunityManager(Me, "Opportunity")
            UILookupManager = New UILookupManager(Me)
            MainWindow = New MainWindow(Me)
        End Sub

        Public ReadOnly Property CurrentViewName As String
            Get
                Return If(CurrentView Is Nothing, "", CurrentView.InterfaceName)
            End Get
        End Property

        Public Property StatusBarTextCenter As String
            Get
                Return MainWindow.StatusBar.Panels(1).Text
            End Get
            Set(ByVal value As String)
                MainWindow.StatusBar.Panels(1).Text = value
            End Set
        End Property

        ''' <summary>
        ''' Logs the user on with all records as the current lists, raises AfterLogon and opens the
        ''' contact list.
        ''' </summary>
        Public Sub LogOn(ByVal UserName As String)
            ActFramework.LogOn(UserName)
            ApplicationState.CurrentCompanyList = ActFramework.Companies.GetAll
            ApplicationState.CurrentGroupList = ActFramework.Groups.GetAll
            ApplicationState.SetCurrentOpportunityList(ActFramework.Opportunities.GetAll, Nothing)
            RaiseEvent AfterLogon(Me, EventArgs.Empty)
            UIContactManager.ShowAllContacts()
        End Sub

        ''' <summary>
        ''' Shows the view of a kind such as "ContactList" or "CompanyDetail" with the current
        ''' records. Each kind has one view, made when it is first shown.
        ''' </summary>
        Friend Sub ShowView(ByVal Kind As String)
            If Not Views.ContainsKey(Kind) Then Views(Kind) = New View(Me, Kind)
            CurrentView = Views(Kind)
            CurrentView.Fill()
            MainWindow.ShowView(CurrentView)
            Explorer.ViewBarLabel.Text = CurrentView.InterfaceDisplayName()
            RaiseEvent OnActivePanelChange(Kind)
            RaiseEvent CurrentViewChanged(Me, EventArgs.Empty)
        End Sub

        Friend Sub RaiseChanged(ByVal What As String)
            Select Case What
                Case "Contact" : RaiseEvent CurrentContactChanged(Me, EventArgs.Empty)
                Case "Company" : RaiseEvent CurrentCompanyChanged(Me, EventArgs.Empty)
                Case "Group" : RaiseEvent CurrentGroupChanged(Me, EventArgs.Empty)
                Case "CompanyList" : RaiseEvent CurrentCompanyListChanged(Me, EventArgs.Empty)
                Case "GroupList" : RaiseEvent CurrentGroupListChanged(Me, EventArgs.Empty)
            End Select
        End Sub

    End Class

    ''' <summary>
    ''' The current lists with the lookups that found them, and the current records.
    ''' </summary>
    Public Class ApplicationState

        Private ReadOnly App As ActApplication
        Private Companies As CompanyList
        Private Groups As GroupList
        Private Contact As Contact
        Private Company As Company
        Private Group As Group
        Public CurrentContactList As ContactList
        Public CurrentOpportunityList As OpportunityList
        Public CurrentContactQuery As Lookup
        Public CurrentCompanyQuery As Lookup
        Public CurrentGroupQuery As Lookup
        Public CurrentOpportunityQuery As Lookup

        Friend Sub New(ByVal App As ActApplication)
            Me.App = App
        End Sub

        Public Sub SetCurrentContactList(ByVal Contacts As ContactList, ByVal Query As Lookup)
            CurrentContactList = Contacts
            CurrentContactQuery = Query
        End Sub

        Public Sub SetCurrentOpportunityList(ByVal Opportunities As OpportunityList, ByVal Query As Lookup)
            CurrentOpportunityList = Opportunities
            CurrentOpportunityQuery = Query
        End Sub

        Public Property CurrentCompanyList As CompanyList
            Get
                Return Companies
            End Get
            Set(ByVal value As CompanyList)
                Companies = value
                App.RaiseChanged("CompanyList")
            End Set
        End Property

        Public Property CurrentGroupList As GroupList
            Get
                Return Groups
            End Get
            Set(ByVal value As GroupList)
                Groups = value
                App.RaiseChanged("GroupList")
            End Set
        End Property

        Public Property CurrentContact As Contact
            Get
                Return Contact
            End Get
            Set(ByVal value As Contact)
                Contact = value
                App.RaiseChanged("Contact")
            End Set
        End Property

        Public Property CurrentCompany As Company
            Get
                Return Company
            End Get
            Set(ByVal value As Company)
                Company = value
                App.RaiseChanged("Company")
            End Set
        End Property

        Public Property CurrentGroup As Group
            Get
                Return Group
            End Get
            Set(ByVal value As Group)
                Group = value
                App.RaiseChanged("Group")
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Opens the list or detail view of one kind of record.
    ''' </summary>
    Public Class UIManager

        Protected ReadOnly App As ActApplication
        Private ReadOnly Kind As String

        Friend Sub New(ByVal App As ActApplication, ByVal Kind As String)
            Me.App = App
            Me.Kind = Kind
        End Sub

        Public Sub ShowListView()
            App.ShowView(Kind & "List")
        End Sub

        Public Sub ShowDetailView()
            App.ShowView(Kind & "Detail")
        End Sub

    End Class

    Public Class UIContactManager
        Inherits UIManager

        Friend Sub New(ByVal App As ActApplication, ByVal Kind As String)
            MyBase.New(App, Kind)
        End Sub

        Public Sub ShowAllContacts()
            App.UILookupManager.LookupContactsAndShowView(App.ActFramework.Contacts.GetAll)
        End Sub

    End Class

    Public Class UIOpportunityManager
        Inherits UIManager

        Friend Sub New(ByVal App As ActApplication, ByVal Kind As String)
            MyBase.New(App, Kind)
        End Sub

        ''' <summary>
        ''' Opens the opportunity list; the host has one layout, so the name is not used.
        ''' </summary>
        Public Sub ShowOpportunityView(ByVal LayoutName As String)
            ShowListView()
        End Sub

    End Class

    ''' <summary>
    ''' Makes a lookup the current list of its kind and opens that list.
    ''' </summary>
    Public Class UILookupManager

        Private ReadOnly App As ActApplication

        Friend Sub New(ByVal App As ActApplication)
            Me.App = App
        End Sub

        Public Sub LookupContactsAndShowView(ByVal Contacts As ContactList)
            App.ApplicationState.SetCurrentContactList(Contacts, App.ActFramework.Lookups.LookupContacts(Contacts))
            App.UIContactManager.ShowListView()
        End Sub

        Public Sub LookupAllCompanies()
            Dim All = App.ActFramework.Companies.GetAll
            App.ApplicationState.CurrentCompanyList = All
            App.ApplicationState.CurrentCompanyQuery = App.ActFramework.Lookups.LookupCompanies(All)
            App.UICompanyManager.ShowListView()
        End Sub

        Public Sub LookupAllGroups()
            Dim All = App.ActFramework.Groups.GetAll
            App.ApplicationState.CurrentGroupList = All
            App.ApplicationState.CurrentGroupQuery = App.ActFramework.Lookups.LookupGroups(All)
            App.UIGroupManager.ShowListView()
        End Sub

        Public Sub LookupAllOpportunities()
            Dim All = App.ActFramework.Opportunities.GetAll
            App.ApplicationState.SetCurrentOpportunityList(All, App.ActFramework.Lookups.LookupOpportunities(All))
            App.UIOpportunityManager.ShowListView()
        End Sub

    End Class

    ''' <summary>
    ''' A view of the host. A list view holds the panel "panelMain" with its grid at Controls(1)
    ''' from version 12 on and at Controls(0) before; a detail view holds a tab control whose
    ''' "contactsTab" lists the record's contacts. Clicking a row makes its record the current one.
    ''' </summary>
    Public Class View
        Inherits Form

        Private menuImage As New MenuImage
        Public ReadOnly InterfaceName As String
        Public ReadOnly Grid As New ActFlexGrid
        Private ReadOnly App As ActApplication
        Private ReadOnly Kind As String
        Private ReadOnly DisplayName As String
        Private ReadOnly Title As New Label

        Friend Sub New(ByVal App As ActApplication, ByVal Kind As String)
            Me.App = App
            Me.Kind = Kind
            InterfaceName = "Act.UI.I" & Kind & "View"
            ' Only these six kinds have a display name, so making a view of any other kind throws
            ' KeyNotFoundException. That includes UIContactManager.ShowDetailView and
            ' UIOpportunityManager.ShowDetailView, both inherited from UIManager, whereas ACT! has
            ' contact and opportunity detail views.
            DisplayName = New Dictionary(Of String, String) From {{"ContactList", "Contacts"}, {"CompanyList", "Companies"},
                {"GroupList", "Groups"}, {"OpportunityList", "Opportunities"}, {"CompanyDetail", "Company Detail"}, {"GroupDetail", "Group Detail"}}(Kind)
            TopLevel = False
            FormBorderStyle = FormBorderStyle.None
            Dock = DockStyle.Fill
            ClientSize = New Size(600, 400)
            Title.SetBounds(0, 0, 600, 20)
            Title.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            Title.Text = DisplayName
            Grid.Name = If(Kind = "OpportunityList", "oppGrid", "grid")
            Dim Body As Control
            If Kind.EndsWith("List") Then
                Body = New Panel With {.Name = "panelMain", .Dock = DockStyle.Fill}
                Body.Controls.AddRange(If(App.Version.Major >= 12, New Control() {Title, Grid}, New Control() {Grid, Title}))
                Grid.SetBounds(0, 20, 600, 380)
                Grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
            Else
                Body = New TabControl
                CType(Body, TabControl).TabPages.Add(New TabPage("Contacts") With {.Name = "contactsTab"})
                Body.Controls(0).Controls.Add(Grid)
                Grid.Dock = DockStyle.Fill
                Body.SetBounds(0, 20, 600, 380)
                Body.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
                Controls.Add(Title)
            End If
            Controls.Add(Body)
            AddHandler Grid.RowColChange, AddressOf Grid_RowColChange
        End Sub

        Public Function InterfaceDisplayName() As String
            Return DisplayName
        End Function

        ''' <summary>
        ''' Shows the current list of the view's kind, or the current record's contacts.
        ''' </summary>
        Friend Sub Fill()
            Dim State = App.ApplicationState
            Select Case Kind
                Case "ContactList" : Grid.SetRecords(State.CurrentContactList)
                Case "CompanyList" : Grid.SetRecords(State.CurrentCompanyList)
                Case "GroupList" : Grid.SetRecords(State.CurrentGroupList)
                Case "OpportunityList" : Grid.SetRecords(State.CurrentOpportunityList)
                Case Else
                    Dim Record As Object = If(Kind = "CompanyDetail", CObj(State.CurrentCompany), State.CurrentGroup)
                    Title.Text = If(Record Is Nothing, "", DisplayName & ": " & Record.Name)
                    Grid.SetRecords(If(Record Is Nothing, New ContactList, Record.GetContacts(Nothing)))
            End Select
        End Sub

        Private Sub Grid_RowColChange(ByVal sender As Object, ByVal e As EventArgs)
            If Grid.Row < 1 Then Return
            Dim Record = Grid.Rows(Grid.Row).DataSource
            If TypeOf Record Is Contact Then App.ApplicationState.CurrentContact = Record
            If TypeOf Record Is Company Then App.ApplicationState.CurrentCompany = Record
            If TypeOf Record Is Group Then App.ApplicationState.CurrentGroup = Record
        End Sub

    End Class

    ''' <summary>
    ''' Sizes and draws the owner-drawn items of the host's menus: the text after a margin for an
    ''' icon, the selected item highlighted and a separator "-" as a line.
    ''' </summary>
    Public Class MenuImage

        Public Sub OnMeasureItem(ByVal sender As Object, ByVal e As MeasureItemEventArgs)
            If sender.Text = "-" Then
                e.ItemHeight = 8
                e.ItemWidth = 16
            Else
                Dim Size = e.Graphics.MeasureString(sender.Text, SystemInformation.MenuFont)
                e.ItemHeight = CInt(Size.Height) + 6
                e.ItemWidth = CInt(Size.Width) + 32
            End If
        End Sub

        Public Sub OnDrawItem(ByVal sender As Object, ByVal e As DrawItemEventArgs)
            Dim Selected = (e.State And DrawItemState.Selected) <> 0
            e.Graphics.FillRectangle(If(Selected, SystemBrushes.Highlight, SystemBrushes.Menu), e.Bounds)
            If sender.Text = "-" Then
                Dim Y = e.Bounds.Top + e.Bounds.Height \ 2
                e.Graphics.DrawLine(SystemPens.ControlDark, e.Bounds.Left + 24, Y, e.Bounds.Right - 4, Y)
            Else
                e.Graphics.DrawString(sender.Text, SystemInformation.MenuFont, If(Selected, SystemBrushes.HighlightText, SystemBrushes.MenuText), e.Bounds.Left + 24, e.Bounds.Top + 3)
            End If
        End Sub

    End Class

    ''' <summary>
    ''' The host's explorer, whose view bar label names the current view.
    ''' </summary>
    Public Class Explorer
        Public ReadOnly ViewBarLabel As New Label With {.Dock = DockStyle.Top, .Height = 24, .Font = New Font(SystemFonts.DefaultFont, FontStyle.Bold)}
    End Class

    ''' <summary>
    ''' The host's main window: buttons for the lists and for the detail view of the current
    ''' company or group, the view bar label, the current view and the status bar.
    ''' </summary>
    Public Class MainWindow
        Inherits Form

        Public ReadOnly StatusBar As New StatusBar With {.ShowPanels = True}
        Private ReadOnly Content As New Panel With {.Dock = DockStyle.Fill}

        Friend Sub New(ByVal App As ActApplication)
            Text = "ACT! stand-in " & App.Version.ToString
            ClientSize = New Size(760, 520)
            Dim Buttons As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 34}
            AddButton(Buttons, "Contacts", AddressOf App.UIContactManager.ShowListView)
            AddButton(Buttons, "Companies", AddressOf App.UICompanyManager.ShowListView)
            AddButton(Buttons, "Groups", AddressOf App.UIGroupManager.ShowListView)
            AddButton(Buttons, "Opportunities", AddressOf App.UIOpportunityManager.ShowListView)
            AddButton(Buttons, "Company detail", AddressOf App.UICompanyManager.ShowDetailView)
            AddButton(Buttons, "Group detail", AddressOf App.UIGroupManager.ShowDetailView)
            StatusBar.Panels.AddRange({New StatusBarPanel, New StatusBarPanel With {.AutoSize = StatusBarPanelAutoSize.Spring}, New StatusBarPanel})
            Controls.AddRange({Content, App.Explorer.ViewBarLabel, Buttons, StatusBar})
        End Sub

        Private Sub AddButton(ByVal Bar As Control, ByVal Caption As String, ByVal Action As Action)
            Dim B As New Button With {.Text = Caption, .AutoSize = True}
            AddHandler B.Click, Sub() Action()
            Bar.Controls.Add(B)
        End Sub

        Friend Sub ShowView(ByVal V As View)
            Content.Controls.Clear()
            Content.Controls.Add(V)
            V.Show()
        End Sub

    End Class

End Namespace
