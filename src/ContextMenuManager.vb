' Adds caller-registered items to the right-click menus of the host application's grids and
' reports clicks on them through ItemClick. A Windows Forms timer is started in the constructor
' and restarted on logon, view, record, panel and tab changes. On each tick it calls
' AttachToContextMenu, which finds the visible grid through GetGrid and appends each entry whose
' GridType matches, unless that key is already in the menu. MouseDown on CurrentGrid records the
' row under a right-click, and ClickItem passes that row on. Custom items are measured and drawn
' by reflection through the view's private menuImage field, which is held in View.
Imports Act.UI
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Reflection
Public Class ContextMenuManager

    ''' <summary>
    ''' Source of the application object, tab control, view names and version number used
    ''' throughout.
    ''' </summary>
    Private AM As ActManager
    ''' <summary>
    ''' Raised by ClickItem with the key kept in the menu item's Tag, the menu's source control, and
    ''' the row at CurrentRow. The row is Nothing when no row was captured.
    ''' </summary>
    Public Event ItemClick(ByVal ItemKey As String, ByVal Grid As Object, ByVal CurrentRow As Object)

    ''' <summary>
    ''' Reassigned on every tick to the grid last found. Because it is WithEvents, the MouseDown
    ''' handler follows it to each new grid.
    ''' </summary>
    Private WithEvents CurrentGrid As Control
    ''' <summary>
    ''' Index of the row under the last right-click. It is -1 after any other mouse-down, or when
    ''' the hit test fails or hits something other than a row.
    ''' </summary>
    Private CurrentRow As Integer
    Private WithEvents App As ActApplication
    Private WithEvents T As Timer
    Private WithEvents TabControl As TabControl
    ''' <summary>
    ''' First current view whose menuImage field was non-null. It is only set while Nothing, so once
    ''' captured it is kept for later views.
    ''' </summary>
    Private View As Object

    ''' <summary>
    ''' Collection of contextmenu entries to add
    ''' </summary>
    ''' <remarks></remarks>
    Public ContextMenuEntries As ArrayList

    ''' <summary>
    ''' The timer is enabled at once, so attachment is attempted every 2000 ms even before
    ''' AfterLogon fires.
    ''' </summary>
    Public Sub New(ByVal ActManager As ActManager)
        Me.AM = ActManager
        Me.App = AM.App

        ContextMenuEntries = New ArrayList

        T = New Timer
        T.Interval = 2000
        T.Enabled = True
    End Sub

    ''' <summary>
    ''' A Windows Forms timer ticks on the UI thread, which the control-tree walking in
    ''' AttachToContextMenu needs.
    ''' </summary>
    Private Sub T_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles T.Tick
        Me.AttachToContextMenu()
    End Sub

    ''' <summary>
    ''' The tab control is re-read so the WithEvents SelectedIndexChanged handler tracks the current
    ''' one.
    ''' </summary>
    Private Sub App_AfterLogon(ByVal sender As Object, ByVal e As System.EventArgs) Handles App.AfterLogon
        Me.TabControl = AM.GetTabControl()
        Me.T.Start()
    End Sub

    ''' <summary>
    ''' A view change can replace the tab control, so it is fetched again, as after logon.
    ''' </summary>
    Private Sub App_CurrentViewChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles App.CurrentViewChanged
        Me.TabControl = AM.GetTabControl()
        Me.T.Start()
    End Sub

    Private Sub App_CurrentContactChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles App.CurrentContactChanged
        Me.TabControl = AM.GetTabControl()
        Me.T.Start()
    End Sub

    Private Sub App_CurrentCompanyChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles App.CurrentCompanyChanged
        Me.TabControl = AM.GetTabControl()
        Me.T.Start()
    End Sub

    ''' <summary>
    ''' A panel change keeps the current tab control and only makes sure the timer is running.
    ''' </summary>
    Private Sub App_OnActivePanelChange(ByVal newPanel As String) Handles App.OnActivePanelChange
        Me.T.Start()
    End Sub

    Private Sub TabControl_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TabControl.SelectedIndexChanged
        Me.T.Start()
    End Sub

    ''' <summary>
    ''' Depth-first search that returns the first control, ParentControl included, whose Name equals
    ''' ControlName exactly. An exception in one child's subtree is swallowed, and the next child is
    ''' searched. With no match the function ends without a Return and gives Nothing.
    ''' </summary>
    Public Function GetControlByName(ByVal ParentControl As Object, ByVal ControlName As String) As Control
        If ParentControl.Name = ControlName Then
            Return ParentControl
        Else
            Dim C As Control
            For Each Control As Control In CType(ParentControl, Control).Controls
                Try : C = GetControlByName(Control, ControlName) : Catch ex As Exception : End Try
                If Not C Is Nothing Then
                    Return C
                End If
            Next
        End If
    End Function
    ''' <summary>
    ''' Same search as GetControlByName, matched on the full type name from GetType.ToString. A
    ''' subclass of the named type does not match, because the strings must be equal.
    ''' </summary>
    Public Function GetControlByType(ByVal ParentControl As Object, ByVal TypeName As String) As Control
        If ParentControl.GetType.ToString = TypeName Then
            Return ParentControl
        Else
            Dim C As Control
            For Each Control As Control In CType(ParentControl, Control).Controls
                Try : C = GetControlByType(Control, TypeName) : Catch ex As Exception : End Try
                If Not C Is Nothing Then
                    Return C
                End If
            Next
        End If
    End Function
    ''' <summary>
    ''' Returns the visible grid together with a GridType that selects which entries apply. List
    ''' views search the form's top-level controls. Other views search only the selected tab page.
    ''' When nothing matches, the composite comes back with Grid left Nothing.
    ''' </summary>
    Public Function GetGrid() As GridComposite
        Dim IsListView As Boolean = False
        Dim GC As New GridComposite

        ' Only these five views use the top-level control search; every other view goes to the
        ' tab-page search.
        If AM.App.CurrentViewName = AM.ActNames(enumNames.CompanyListView) _
        Or AM.App.CurrentViewName = AM.ActNames(enumNames.ContactListView) _
        Or AM.App.CurrentViewName = AM.ActNames(enumNames.GroupListView) _
        Or AM.App.CurrentViewName = AM.ActNames(enumNames.OpportunityListView) _
        Or AM.App.CurrentViewName = AM.ActNames(enumNames.TaskView) Then
            'Interesting view (list views) get whichever grid is there
            IsListView = True
        End If
        If IsListView Then
            'Search for grid in listview controls
            For Each ctl As Control In CType(AM.App.CurrentView, Form).Controls
                ' Controls are visited in form order, and the first one that matches a branch
                ' returns. On version 12 or later the grid is the panel's child at index 1, and on
                ' earlier versions it is the child at index 0.
                If ctl.Name.ToUpper = "PANELMAIN" Then
                    If AM.ActVersion >= 12 Then
                        GC.Grid = ctl.Controls(1)
                    Else
                        GC.Grid = ctl.Controls(0)
                    End If
                    Select Case AM.App.CurrentViewName
                        Case AM.ActNames(enumNames.CompanyListView)
                            GC.GridType = enumGridTypes.enumCompanyListGrid
                        Case AM.ActNames(enumNames.ContactListView)
                            GC.GridType = enumGridTypes.enumContactListGrid
                        Case AM.ActNames(enumNames.GroupListView)
                            GC.GridType = enumGridTypes.enumGroupListGrid
                        Case AM.ActNames(enumNames.OpportunityListView)

                            ' The opportunity grid is tried in order: by the fixed child path,
                            ' then by name, then by type. Each later step runs only while no grid
                            ' named "oppGrid" has been found.
                            If GC.Grid.Name <> "oppGrid" Then
                                Try
                                    GC.Grid = ctl.Controls(1).Controls(2)
                                Catch ex As Exception

                                End Try
                            End If
                            If GC.Grid.Name <> "oppGrid" Then
                                GC.Grid = Me.GetControlByName(ctl, "oppGrid")

                            End If
                            ' GetControlByName gives Nothing when no control has that name, hence
                            ' the null check before Name. If the type search fails as well, Grid
                            ' stays Nothing and AttachToContextMenu attaches nothing.
                            If GC.Grid Is Nothing OrElse GC.Grid.Name <> "oppGrid" Then
                                GC.Grid = Me.GetControlByType(ctl, "Act.Shared.Windows.Forms.ActFlexGrid")
                            End If
                            GC.GridType = enumGridTypes.enumOpportunityListGrid
                    End Select
                    Return GC
                ElseIf ctl.Name.ToUpper = "ACTIVITYCTRL" Then
                    'Interesting because Contexmenu sourcecontrol has not correct Hittest
                    GC.Grid = ctl.Controls(0)
                    ' The activity control's first child is taken as the grid without checking its
                    ' type.
                    GC.GridType = enumGridTypes.enumActivityGrid
                    Return GC
                Else

                    ' In the opportunity list, the first top-level control that is neither the
                    ' main panel nor the activity control runs the same three-step fallback and
                    ' ends the search.
                    If AM.App.CurrentViewName = AM.ActNames(enumNames.OpportunityListView) Then
                        If AM.ActVersion >= 12 Then
                            GC.Grid = ctl.Controls(1)
                        Else
                            GC.Grid = ctl.Controls(0)
                        End If
                        If GC.Grid.Name <> "oppGrid" Then
                            Try
                                GC.Grid = ctl.Controls(1).Controls(2)
                            Catch ex As Exception

                            End Try
                        End If
                        If GC.Grid.Name <> "oppGrid" Then
                            GC.Grid = Me.GetControlByName(ctl, "oppGrid")
                        End If
                        If GC.Grid Is Nothing OrElse GC.Grid.Name <> "oppGrid" Then
                            GC.Grid = Me.GetControlByType(ctl, "Act.Shared.Windows.Forms.ActFlexGrid")
                        End If
                        GC.GridType = enumGridTypes.enumOpportunityListGrid
                        Return GC
                    End If
                    ' A grid placed directly on the form is recognised only by the exact name of
                    ' one of the two flex-grid types.
                    If ctl.GetType.ToString = "C1.Win.C1FlexGrid.C1FlexGrid" Or ctl.GetType.ToString = "Act.Shared.Windows.Forms.ActFlexGrid" Then
                        GC.Grid = ctl
                        Select Case AM.App.CurrentViewName
                            Case AM.ActNames(enumNames.CompanyListView)
                                GC.GridType = enumGridTypes.enumCompanyListGrid
                            Case AM.ActNames(enumNames.ContactListView)
                                GC.GridType = enumGridTypes.enumContactListGrid
                            Case AM.ActNames(enumNames.GroupListView)
                                GC.GridType = enumGridTypes.enumGroupListGrid
                            Case AM.ActNames(enumNames.OpportunityListView)
                                GC.GridType = enumGridTypes.enumOpportunityListGrid
                        End Select
                        Return GC
                    End If
                End If
            Next
        Else
            'Search for grid in tabpages
            Try
                ' Only the selected page is used, and only if its name is one of the eight listed.
                ' Any exception here, such as a missing tab control, is swallowed and the empty
                ' composite is returned.
                Dim TC As TabControl = AM.GetTabControl()
                For Each P As TabPage In TC.TabPages
                    If TC.SelectedTab Is P AndAlso (P.Name = "contactsTab" Or P.Name = "notesTab" Or P.Name = "historyTab" Or P.Name = "activitiesTab" Or P.Name = "opportunityTab" Or P.Name = "groupsTab" Or P.Name = "secondaryTab" Or P.Name = "libraryTab") Then
                        ' search for the selected tab, and check if it contains a grid

                        Select Case AM.App.CurrentViewName
                            ' contactsTab, groupsTab, secondaryTab and libraryTab, and pages in
                            ' views not listed here, leave GridType at the default value of a new
                            ' composite.
                            Case AM.ActNames(enumNames.ContactDetailView)
                                Select Case P.Name
                                    Case "notesTab"
                                        GC.GridType = enumGridTypes.enumContactNotesGrid
                                    Case "historyTab"
                                        GC.GridType = enumGridTypes.enumContactHistoryGrid
                                    Case "activitiesTab"
                                        GC.GridType = enumGridTypes.enumContactActivityGrid
                                    Case "opportunityTab"
                                        GC.GridType = enumGridTypes.enumContactOpportunityGrid
                                End Select
                            Case AM.ActNames(enumNames.CompanyDetailView)
                                Select Case P.Name
                                    Case "notesTab"
                                        GC.GridType = enumGridTypes.enumCompanyNotesGrid
                                    Case "historyTab"
                                        GC.GridType = enumGridTypes.enumCompanyHistoryGrid
                                    Case "activitiesTab"
                                        GC.GridType = enumGridTypes.enumCompanyActivityGrid
                                    Case "opportunityTab"
                                        GC.GridType = enumGridTypes.enumCompanyOpportunityGrid
                                End Select
                            Case AM.ActNames(enumNames.GroupDetailView)
                                Select Case P.Name
                                    Case "notesTab"
                                        GC.GridType = enumGridTypes.enumGroupNotesGrid
                                    Case "historyTab"
                                        GC.GridType = enumGridTypes.enumGroupHistoryGrid
                                    Case "activitiesTab"
                                        GC.GridType = enumGridTypes.enumGroupActivityGrid
                                    Case "opportunityTab"
                                        GC.GridType = enumGridTypes.enumGroupOpportunityGrid
                                End Select
                            Case AM.ActNames(enumNames.OpportunityDetailView)
                                Select Case P.Name
                                    Case "notesTab"
                                        GC.GridType = enumGridTypes.enumOpportunityNotesGrid
                                    Case "historyTab"
                                        GC.GridType = enumGridTypes.enumOpportunityHistoryGrid
                                    Case "activitiesTab"
                                        GC.GridType = enumGridTypes.enumOpportunityActivityGrid
                                End Select
                        End Select
                        ' Walks up to six levels below the page, checking each control before its
                        ' children. After the first match, the Exit For checks stop further
                        ' siblings at every level. The first child at each deeper level is still
                        ' checked, though, and overwrites Grid if it is also a grid. Example:
                        ' page, panel, grid. The panel fails, the grid matches, the first child
                        ' below it is checked, and the loops unwind.
                        GC.Grid = Nothing
                        For Each ctl As Control In P.Controls
                            If ctl.GetType.ToString = "C1.Win.C1FlexGrid.C1FlexGrid" Or ctl.GetType.ToString = "Act.Shared.Windows.Forms.ActFlexGrid" Then
                                GC.Grid = ctl
                            End If

                            For Each ctrl As Control In ctl.Controls

                                If ctrl.GetType.ToString = "C1.Win.C1FlexGrid.C1FlexGrid" Or ctrl.GetType.ToString = "Act.Shared.Windows.Forms.ActFlexGrid" Then
                                    GC.Grid = ctrl
                                End If

                                For Each ctrl2 As Control In ctrl.Controls

                                    If ctrl2.GetType.ToString = "C1.Win.C1FlexGrid.C1FlexGrid" Or ctrl2.GetType.ToString = "Act.Shared.Windows.Forms.ActFlexGrid" Then
                                        GC.Grid = ctrl2
                                    End If

                                    For Each ctrl3 As Control In ctrl2.Controls

                                        If ctrl3.GetType.ToString = "C1.Win.C1FlexGrid.C1FlexGrid" Or ctrl3.GetType.ToString = "Act.Shared.Windows.Forms.ActFlexGrid" Then
                                            GC.Grid = ctrl3
                                        End If


                                        For Each ctrlx As Control In ctrl3.Controls

                                            If ctrlx.GetType.ToString = "C1.Win.C1FlexGrid.C1FlexGrid" Or ctrlx.GetType.ToString = "Act.Shared.Windows.Forms.ActFlexGrid" Then
                                                GC.Grid = ctrlx
                                            End If

                                            For Each ctrly As Control In ctrlx.Controls

                                                If ctrly.GetType.ToString = "C1.Win.C1FlexGrid.C1FlexGrid" Or ctrly.GetType.ToString = "Act.Shared.Windows.Forms.ActFlexGrid" Then
                                                    GC.Grid = ctrly
                                                End If
                                                If GC.Grid IsNot Nothing Then Exit For
                                            Next

                                            If GC.Grid IsNot Nothing Then Exit For
                                        Next

                                        If GC.Grid IsNot Nothing Then Exit For
                                    Next


                                    If GC.Grid IsNot Nothing Then Exit For
                                Next


                                If GC.Grid IsNot Nothing Then Exit For
                            Next


                            If GC.Grid IsNot Nothing Then Exit For
                        Next


                        ' Returns once the selected page has been searched, with Grid left Nothing
                        ' if no grid was found.
                        Return GC
                    End If
                Next
            Catch ex As Exception
            End Try
        End If
        ' Reached when no list-view control matched or the selected tab was not eligible.
        Return GC
    End Function


    ''' <summary>
    ''' Entries are kept in order of addition, and keys are not checked here. AddToContextMenu skips
    ''' a key the menu already holds, so a second entry with the same key never reaches that menu.
    ''' Icon may be Nothing. A caption of "-" gives an item with no Click handler.
    ''' </summary>
    Public Sub AddNewContextMenuEntry(ByVal EntryKey As String, ByVal Icon As Image, ByVal Caption As String, ByVal GridType As enumGridTypes)
        Dim CME As New ContextMenuEntry
        CME.EntryKey = EntryKey
        CME.Icon = Icon
        CME.Caption = Caption
        CME.GridType = GridType
        Me.ContextMenuEntries.Add(CME)
    End Sub

    ''' <summary>
    ''' Runs only from the timer. Every exception is swallowed, so a failure just waits for the next
    ''' tick.
    ''' </summary>
    Private Sub AttachToContextMenu()
        Try
            If View Is Nothing Then
                Try
                    ' GetReflectionField throws when the view lacks the field. That is caught
                    ' here, and View stays Nothing until a view with a non-null menuImage is
                    ' current.
                    If GetReflectionField(AM.App.CurrentView, "menuImage") IsNot Nothing Then View = AM.App.CurrentView
                Catch ex As Exception

                End Try
            End If
            Dim Grid As GridComposite = Me.GetGrid
            If Not Grid Is Nothing Then
                ' The WithEvents MouseDown handler is rewired to this grid even when no entry has
                ' a matching type.
                Me.CurrentGrid = Grid.Grid
                If Not CurrentGrid Is Nothing Then
                    For Each Item As ContextMenuEntry In Me.ContextMenuEntries
                        If Item.GridType = Grid.GridType Then
                            ' Runs again on each tick. The key check in AddToContextMenu keeps the
                            ' menu from filling with copies.
                            AddToContextMenu(Grid.Grid.contextmenu, Item)
                        End If
                    Next
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns False with the menu unchanged when an existing item's Tag equals the key. Otherwise
    ''' it appends a new item at the end and returns True.
    ''' </summary>
    Private Function AddToContextMenu(ByVal ContextMenu As ContextMenu, ByVal CME As ContextMenuEntry) As Boolean
        Dim M As MenuItem

        For Each M In ContextMenu.MenuItems
            If M.Tag = CME.EntryKey Then
                'Item already exists
                Return False
            End If
        Next
        M = New MenuItem
        ' Owner-draw makes MeasureItem and DrawItem fire. Both hand off to the host's menuImage
        ' object so the custom items are sized and drawn like the built-in ones. Without that
        ' object the items are drawn as plain menu items.
        M.OwnerDraw = View IsNot Nothing
        ' OwnerDraw is fixed when the item is created, so items added before View was captured
        ' keep plain drawing even after a view is found later.
        M.Text = CME.Caption
        M.Tag = CME.EntryKey

        AddHandler M.MeasureItem, AddressOf MeasureMenuItem
        AddHandler M.DrawItem, AddressOf DrawItem
        ' An item captioned "-" gets no Click handler, so it can never raise ItemClick.
        If CME.Caption <> "-" Then AddHandler M.Click, AddressOf ClickItem
        ContextMenu.MenuItems.Add(M)
        Return True
    End Function

    ''' <summary>
    ''' The size is left to menuImage's OnMeasureItem. If that call throws, InvokeMethod swallows
    ''' the error and the size is not set here.
    ''' </summary>
    Private Sub MeasureMenuItem(ByVal sender As Object, ByVal e As MeasureItemEventArgs)
        InvokeMenuImageMethod("OnMeasureItem", {sender, e})
    End Sub
    ''' <summary>
    ''' The host draws the item first, then the entry's icon is painted unscaled 4 px from the left
    ''' and 1 px below the top of the bounds. Every entry whose key matches draws its icon, so
    ''' entries sharing a key paint over each other.
    ''' </summary>
    Private Sub DrawItem(ByVal sender As Object, ByVal e As DrawItemEventArgs)
        InvokeMenuImageMethod("OnDrawItem", {sender, e})
        If sender.text <> "-" Then
            For Each CME As ContextMenuEntry In Me.ContextMenuEntries
                If sender.tag = CME.EntryKey And CME.Icon IsNot Nothing Then
                    e.Graphics.DrawImage(CME.Icon, e.Bounds.Left + 4, e.Bounds.Top + 1)
                End If
            Next


        End If
    End Sub

    ''' <summary>
    ''' Late-binds a call to an instance method of any visibility by name, with the runtime choosing
    ''' the overload from args. Any exception, including a missing method, gives Nothing.
    ''' </summary>
    Private Function InvokeMethod(ByVal obj As Object, ByVal methodName As String, ByVal ParamArray args() As Object) As Object
        Try
            Return (obj.GetType()).InvokeMember(methodName, BindingFlags.Instance Or _
                                                            BindingFlags.Public Or _
                                                            BindingFlags.NonPublic Or _
                                                            BindingFlags.InvokeMethod, _
                                                            Nothing, obj, args)
        Catch ex As Exception
        End Try

        Return Nothing
    End Function

    Private Sub InvokeMenuImageMethod(ByVal Methodname As String, ByVal Args() As Object)
        ' The field is read from View on every call rather than cached, so it always uses the
        ' view's current menuImage.
        InvokeMethod(GetReflectionField(View, "menuImage"), Methodname, Args)
    End Sub

    ''' <summary>
    ''' Reads a non-public instance field declared on the object's own type, so private fields of
    ''' base types are not found. When the field is missing, fld is Nothing and GetValue throws,
    ''' which callers catch.
    ''' </summary>
    Private Function GetReflectionField(ByVal obj As Object, ByVal FieldName As String) As Object
        Dim fld As FieldInfo = obj.GetType().GetField(FieldName, BindingFlags.NonPublic Or BindingFlags.Instance)
        Return fld.GetValue(obj)
    End Function

    ''' <summary>
    ''' Every mouse-down first resets CurrentRow, so a left click clears a row recorded by an
    ''' earlier right-click. HitTest is called late-bound on the grid, and only a hit type of 1
    ''' stores the row.
    ''' </summary>
    Private Sub CurrentGrid_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles CurrentGrid.MouseDown
        Try
            CurrentRow = -1
            If e.Button = Windows.Forms.MouseButtons.Right Then
                Dim m As Object = CObj(CurrentGrid).HitTest(e.X, e.Y)
                If m.type = 1 Then CurrentRow = m.Row
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The grid comes from the menu's SourceControl rather than CurrentGrid. If that lookup or Rows
    ''' throws, Grid and R stay Nothing and the event is still raised. Example: a right-click on row
    ''' 5 sets CurrentRow to 5, and choosing an entry raises ItemClick(key, grid, grid.Rows(5)).
    ''' </summary>
    Private Sub ClickItem(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim Grid As Object
        Dim R As Object
        Try
            Grid = sender.parent.Sourcecontrol
            If CurrentRow <> -1 Then
                R = Grid.Rows(CurrentRow)
            End If
        Catch ex As Exception

        End Try

        RaiseEvent ItemClick(sender.tag, Grid, R)
    End Sub
End Class
