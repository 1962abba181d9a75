' Adds record-count labels and extra context-menu actions to the Act list views. After logon it
' reads AM's configuration, creates the context-menu manager, registers the menu entries and notes
' the session start time used by the demo time limit. Company and group view changes go through
' RefreshCount and two timers. Those timers share the ViewBarLabel field to show a "..."
' placeholder on the UI thread, count records on a timer thread, and then write the finished text.
' Menu clicks arrive in CMM_ItemClick, which gathers record IDs from the grid rows or from SQL
' queries and hands them to ShowCompanies, ShowContacts, ShowGroups or ShowOpps to replace the
' current list.
Option Explicit On

Imports Act.UI
Imports Act.Framework
Imports Act.Framework.Companies
Imports Act.Framework.Contacts
Imports Act.Framework.Groups
Imports Act.Framework.Opportunities
Imports Act.Shared
Imports Act.Shared.Collections
Imports Microsoft.VisualBasic
Imports System.Data.OleDb
Imports System.Data
Imports System.Linq
Imports System.Windows.Forms
Imports System.Data.SqlClient

''' <summary>
''' Act drives this class through IPlugin. OnLoad runs first and only wires up AM and the timers.
''' Everything that needs configuration, the licence state or the menu manager waits until the
''' AfterLogon handler.
''' </summary>
Public Class Plugin
    Implements Act.UI.IPlugin

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below attach to the application's events once
    ''' OnLoad assigns it. Before that assignment no view or logon handler can fire.
    ''' </summary>
    Private WithEvents _App As ActApplication
    ''' <summary>
    ''' Built in OnLoad from the application object. Every configuration read, licence check,
    ''' language and version test, ID lookup, connection string and log call in this class goes
    ''' through it.
    ''' </summary>
    Private AM As ActManager
    Private FirstTime As Boolean = True
    ''' <summary>
    ''' Created in the AfterLogon handler. Its ItemClick event is what runs CMM_ItemClick, so no
    ''' menu action can reach this class before logon.
    ''' </summary>
    Private WithEvents CMM As ContextMenuManager
    ''' <summary>
    ''' Set at logon. For an unlicensed install, CMM_ItemClick refuses actions once Now passes
    ''' StartDate plus ten minutes. For example, logon at 14:00 means clicks after 14:10 only show
    ''' the demo message.
    ''' </summary>
    Private StartDate As Date
    ''' <summary>
    ''' Shared between RefreshCount and LabelTimer_Tick on the UI thread and CountTimer_Elapsed on a
    ''' timer thread. It holds "" for "no result yet", "..." for "placeholder pending" or the
    ''' finished label text.
    ''' </summary>
    Private ViewBarLabel As String = ""
    ''' <summary>
    ''' A System.Timers.Timer raises Elapsed on a thread-pool thread, so the counting in
    ''' CountTimer_Elapsed does not run on the UI thread.
    ''' </summary>
    Private WithEvents CountTimer As Timers.Timer
    ''' <summary>
    ''' A Windows.Forms.Timer ticks on the UI thread, which is why only LabelTimer_Tick writes to
    ''' the view bar or status bar.
    ''' </summary>
    Private WithEvents LabelTimer As Windows.Forms.Timer

    ''' <summary>
    ''' Only stores the application, builds AM and prepares the timers. Configuration is not read
    ''' here, so RefreshCount's config checks are only meaningful after the AfterLogon handler has
    ''' run.
    ''' </summary>
    Public Sub OnLoad(ByVal actApp As Act.UI.ActApplication) Implements Act.UI.IPlugin.OnLoad

        _App = actApp
        AM = New ActManager(actApp)

        ' Both timers start out stopped. Enabled followed by Stop leaves them idle until
        ' RefreshCount or LabelTimer_Tick starts them. Each fires 200 ms after being started.
        CountTimer = New Timers.Timer
        CountTimer.Interval = 200
        CountTimer.Enabled = True
        CountTimer.Stop()
        LabelTimer = New Windows.Forms.Timer
        LabelTimer.Interval = 200
        LabelTimer.Enabled = True
        LabelTimer.Stop()

    End Sub

    Public Sub OnUnLoad() Implements Act.UI.IPlugin.OnUnLoad

    End Sub

    ''' <summary>
    ''' The order matters: the configuration is read first, then CMM is created, because InitCMM
    ''' calls CMM and would fail on Nothing. The demo clock starts last.
    ''' </summary>
    Private Sub _App_AfterLogon(ByVal sender As Object, ByVal e As EventArgs) Handles _App.AfterLogon

        ' Loads the settings that RefreshCount consults, ShowCompanyCount and ShowGroupCount,
        ' before any count is shown.
        AM.Config.ReadConfig()

        CMM = New ContextMenuManager(AM)

        InitCMM()

        ' Each logon resets the start time, so the ten-minute demo window restarts with every
        ' session.
        StartDate = Now

    End Sub

    ''' <summary>
    ''' This and the four handlers below only call RefreshCount. A view switch or a change to the
    ''' current company or group, or to their lists, therefore restarts the count.
    ''' </summary>
    Private Sub _App_CurrentViewChanged(ByVal sender As Object, ByVal e As EventArgs) Handles _App.CurrentViewChanged
        RefreshCount()
    End Sub

    Private Sub _App_CurrentCompanyListChanged(ByVal sender As Object, ByVal e As EventArgs) Handles _App.CurrentCompanyListChanged
        RefreshCount()
    End Sub

    Private Sub _App_CurrentGroupListChanged(ByVal sender As Object, ByVal e As EventArgs) Handles _App.CurrentGroupListChanged
        RefreshCount()
    End Sub

    Private Sub _App_CurrentGroupChanged(ByVal sender As Object, ByVal e As EventArgs) Handles _App.CurrentGroupChanged
        RefreshCount()
    End Sub

    Private Sub _App_CurrentCompanyChanged(ByVal sender As Object, ByVal e As EventArgs) Handles _App.CurrentCompanyChanged
        RefreshCount()
    End Sub

    ''' <summary>
    ''' Marks a new count as pending and starts LabelTimer only when the current view is a company
    ''' or group list or detail view and the matching config flag is on. If nothing matches, the
    ''' field is left at "..." with the timer idle until a later call starts it. For example, with
    ''' only ShowGroupCount on, the company list view starts nothing.
    ''' </summary>
    Private Sub RefreshCount()

        ' "..." is the signal LabelTimer_Tick reads as "show the placeholder and start counting".
        ViewBarLabel = "..."

        ' Any exception from the view or configuration access is swallowed, so it never propagates
        ' back into Act's event dispatch.
        Try
            If AM.Config.ShowCompanyCount = True Then
                ' CurrentViewName is compared against fixed interface-name strings. A view whose
                ' name matches none of the four strings gets no count.
                If _App.CurrentViewName = "Act.UI.ICompanyListView" Then
                    LabelTimer.Start()
                End If
                If _App.CurrentViewName = "Act.UI.ICompanyDetailView" Then
                    LabelTimer.Start()
                End If
            End If
            If AM.Config.ShowGroupCount = True Then
                If _App.CurrentViewName = "Act.UI.IGroupListView" Then
                    LabelTimer.Start()
                End If
                If _App.CurrentViewName = "Act.UI.IGroupDetailView" Then
                    LabelTimer.Start()
                End If
            End If
        Catch exc As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Small state machine driven by ViewBarLabel. "..." means show the view name with "..." and
    ''' start CountTimer. Any other non-empty text is the finished label: write it, clear the field
    ''' and stop. An empty string means CountTimer has not produced a label yet, so the tick does
    ''' nothing and LabelTimer keeps running.
    ''' </summary>
    Private Sub LabelTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles LabelTimer.Tick

        ' The placeholder branch. It shows the view's display name with "..." right away, so the
        ' user sees something before the count arrives 200 ms or more later.
        If ViewBarLabel = "..." Then
            ' When AM.ActVersion is below 12 the text goes to Explorer.ViewBarLabel; otherwise it
            ' goes to the centre status-bar text. The same split is used when the final label is
            ' written below.
            If AM.ActVersion < 12 Then
                _App.Explorer.ViewBarLabel.Text = _App.CurrentView.InterfaceDisplayName() & "..."
            Else
                _App.StatusBarTextCenter = _App.CurrentView.InterfaceDisplayName() & "..."
            End If
            ViewBarLabel = "..."
            ' Counting runs on CountTimer's thread so large lists do not block the UI. LabelTimer
            ' keeps ticking and picks up the result.
            CountTimer.Start()
        Else
            ' Reached once CountTimer_Elapsed has stored the finished text, for example "<display
            ' name> (3 Companies / 1 Division)".
            If ViewBarLabel <> "" Then
                If AM.ActVersion < 12 Then
                    _App.Explorer.ViewBarLabel.Text = ViewBarLabel
                Else
                    _App.StatusBarTextCenter = ViewBarLabel
                End If
                ' The field is cleared and the timer stopped together, so the next RefreshCount
                ' starts from a clean "..." state and nothing is written twice.
                ViewBarLabel = ""
                LabelTimer.Stop()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread. It has four independent Try blocks, each guarded by a
    ''' view-name check. Because CurrentViewName is a single string, at most one block builds a
    ''' label. A block that throws before its final assignment leaves ViewBarLabel empty, so
    ''' LabelTimer writes nothing and keeps ticking.
    ''' </summary>
    Private Sub CountTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles CountTimer.Elapsed

        ' CountTimer was created with Interval and Enabled only, so it keeps System.Timers.Timer's
        ' default AutoReset of true. Stopping at entry makes each Start produce one count rather
        ' than one every 200 ms.
        CountTimer.Stop()

        ' Both counters start at zero. The list blocks add to them and the detail blocks overwrite
        ' them. This is only consistent because a single block runs per call.
        Dim CountLow As Integer = 0
        Dim CountHigh As Integer = 0
        ' Clearing the field ends the "..." phase. If no view matches, or the matching block
        ' throws, it stays empty and LabelTimer writes nothing.
        ViewBarLabel = ""
        Dim lowtext As String
        Dim hightext As String

        Try
            ' Top-level records (HierarchyLevel 0) count as "high" and every other level counts as
            ' "low". For example, three level-0 companies and one level-1 company give "(3
            ' Companies / 1 Division)".
            If _App.CurrentViewName = "Act.UI.ICompanyListView" Then
                For Each cmp As Act.Framework.Companies.Company In _App.ApplicationState.CurrentCompanyList
                    If cmp.HierarchyLevel = 0 Then
                        CountHigh += 1
                    Else
                        CountLow += 1
                    End If
                Next
                ' The language check picks German or English captions. Each noun uses its singular
                ' form only when its count is exactly 1, so zero stays plural, as in "0
                ' Divisions".
                If AM.GetLanguage = enumActVersion.German Then
                    hightext = "Firmen"
                    lowtext = "Abteilungen"
                    If CountHigh = 1 Then
                        hightext = "Firma"
                    End If
                    If CountLow = 1 Then
                        lowtext = "Abteilung"
                    End If
                Else
                    hightext = "Companies"
                    lowtext = "Divisions"
                    If CountHigh = 1 Then
                        hightext = "Company"
                    End If
                    If CountLow = 1 Then
                        lowtext = "Division"
                    End If
                End If
                ' The label is the view's display name followed by "(high count high noun / low
                ' count low noun)". LabelTimer_Tick writes it on its next tick.
                ViewBarLabel = _App.CurrentView.InterfaceDisplayName() & " (" & CountHigh.ToString & " " & hightext & " / " & CountLow.ToString & " " & lowtext & ")"
            End If
        Catch exc As Exception
        End Try

        Try
            ' Same hierarchy split as the company list, counted over the current group list, with
            ' top-level groups as high and subgroups as low.
            If _App.CurrentViewName = "Act.UI.IGroupListView" Then
                For Each grp As Act.Framework.Groups.Group In _App.ApplicationState.CurrentGroupList
                    If grp.HierarchyLevel = 0 Then
                        CountHigh += 1
                    Else
                        CountLow += 1
                    End If
                Next
                If AM.GetLanguage = enumActVersion.German Then
                    hightext = "Gruppen"
                    lowtext = "Untergruppen"
                    If CountHigh = 1 Then
                        hightext = "Gruppe"
                    End If
                    If CountLow = 1 Then
                        lowtext = "Untergruppe"
                    End If
                Else
                    hightext = "Groups"
                    lowtext = "Subgroups"
                    If CountHigh = 1 Then
                        hightext = "Group"
                    End If
                    If CountLow = 1 Then
                        lowtext = "Subgroup"
                    End If
                End If
                ViewBarLabel = _App.CurrentView.InterfaceDisplayName() & " (" & CountHigh.ToString & " " & hightext & " / " & CountLow.ToString & " " & lowtext & ")"
            End If
        Catch exc As Exception
        End Try

        Try
            ' In the company detail view, CountLow is every contact from GetContacts and CountHigh
            ' the subset from GetLinkedContacts. Both are called with Nothing. For example, 5
            ' contacts with 2 linked give "(2 linked contacts / 5 Total)".
            If _App.CurrentViewName = "Act.UI.ICompanyDetailView" Then
                ' If there is no current company, cmp is Nothing, the next call throws, and the
                ' Catch leaves the label empty.
                Dim cmp As Act.Framework.Companies.Company = _App.ApplicationState.CurrentCompany
                CountLow = cmp.GetContacts(Nothing).Count
                CountHigh = cmp.GetLinkedContacts(Nothing).Count
                If AM.GetLanguage = enumActVersion.German Then
                    hightext = "verlinkte Kontakte"
                    ' "Total" and "Gesamt" have no singular variant, so only the high noun changes
                    ' when its count is 1.
                    lowtext = "Gesamt"
                    If CountHigh = 1 Then
                        hightext = "verlinkter Kontakt"
                    End If
                Else
                    hightext = "linked contacts"
                    lowtext = "Total"
                    If CountHigh = 1 Then
                        hightext = "linked contact"
                    End If
                End If
                ViewBarLabel = _App.CurrentView.InterfaceDisplayName() & " (" & CountHigh.ToString & " " & hightext & " / " & CountLow.ToString & " " & lowtext & ")"
            End If
        Catch exc As Exception
        End Try

        Try
            ' In the group detail view, the high count is the static members from
            ' GetStaticContacts and the low count is everything GetContacts returns. The label
            ' format matches the company detail block.
            If _App.CurrentViewName = "Act.UI.IGroupDetailView" Then
                Dim grp As Act.Framework.Groups.Group = _App.ApplicationState.CurrentGroup
                CountLow = grp.GetContacts(Nothing).Count
                CountHigh = grp.GetStaticContacts(Nothing).Count
                If AM.GetLanguage = enumActVersion.German Then
                    hightext = "statische Kontakte"
                    lowtext = "Gesamt"
                    If CountHigh = 1 Then
                        hightext = "statischer Kontakt"
                    End If
                Else
                    hightext = "static contacts"
                    lowtext = "Total"
                    If CountHigh = 1 Then
                        hightext = "static contact"
                    End If
                End If
                ViewBarLabel = _App.CurrentView.InterfaceDisplayName() & " (" & CountHigh.ToString & " " & hightext & " / " & CountLow.ToString & " " & lowtext & ")"
            End If
        Catch exc As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Registers every menu entry, per grid type, in the order the calls run. The German and
    ''' English branches use identical keys and differ only in captions, so CMM_ItemClick dispatches
    ''' on the key whatever the language. Entries captioned "-" act as separators and have no Case
    ''' in CMM_ItemClick.
    ''' </summary>
    Private Sub InitCMM()

        Dim DemoText As String = ""

        If AM.GetLanguage = enumActVersion.German Then

            ' When unlicensed, " (DEMO)" is appended to every non-separator caption. The same
            ' check is repeated in the English branch below.
            If AM.gLicenser.Licensed = False Then
                DemoText = " (DEMO)"
            End If

            CMM.AddNewContextMenuEntry("ListViewExtension.ContactList.Sep1", Nothing, "-", enumGridTypes.enumContactListGrid)

            CMM.AddNewContextMenuEntry("ListViewExtension.ContactList.ShowCompanies", Nothing, "Firmen zu ausgewählten Kontakten anzeigen" & DemoText, enumGridTypes.enumContactListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.ContactList.ContactsWithoutCompanies", Nothing, "Kontakte ohne Firma anzeigen" & DemoText, enumGridTypes.enumContactListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.ContactList.ContactsWithoutStaticGroups", Nothing, "Kontakte ohne statische Gruppen anzeigen" & DemoText, enumGridTypes.enumContactListGrid)
            ' Opportunity actions are only registered when AM.ActVersion is 12 or higher. The same
            ' gate recurs for the company and group opportunity entries.
            If AM.ActVersion >= 12 Then
                CMM.AddNewContextMenuEntry("ListViewExtension.ContactList.ContactsOpportunities", Nothing, "Kontakt VKs anzeigen" & DemoText, enumGridTypes.enumContactListGrid)
            End If
            CMM.AddNewContextMenuEntry("ListViewExtension.ContactList.Sep2", Nothing, "-", enumGridTypes.enumContactListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.ContactList.ShowAll", Nothing, "Alle Kontakte anzeigen" & DemoText, enumGridTypes.enumContactListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.CompanyList.Sep1", Nothing, "-", enumGridTypes.enumCompanyListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.CompanyList.CompaniesWithoutContacts", Nothing, "Firmen ohne verknüpfte Kontakte anzeigen" & DemoText, enumGridTypes.enumCompanyListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.CompanyList.SearchExclude", Nothing, "Ausgewählte Firmen weglassen" & DemoText, enumGridTypes.enumCompanyListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.CompanyList.SearchInclude", Nothing, "Suche: Ausgewählte Firmen" & DemoText, enumGridTypes.enumCompanyListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.CompanyList.CheckAll", Nothing, "Alle markieren" & DemoText, enumGridTypes.enumCompanyListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.CompanyList.DeCheckAll", Nothing, "Alle Markierungen aufheben" & DemoText, enumGridTypes.enumCompanyListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.CompanyList.Sep2", Nothing, "-", enumGridTypes.enumCompanyListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.CompanyList.ShowContacts", Nothing, "Kontakte zu ausgewählten Firmen anzeigen" & DemoText, enumGridTypes.enumCompanyListGrid)
            If AM.ActVersion >= 12 Then
                CMM.AddNewContextMenuEntry("ListViewExtension.CompanyList.ShowOpportunities", Nothing, "Firma VKs anzeigen" & DemoText, enumGridTypes.enumCompanyListGrid)
            End If
            CMM.AddNewContextMenuEntry("ListViewExtension.CompanyList.Sep3", Nothing, "-", enumGridTypes.enumCompanyListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.CompanyList.ShowAll", Nothing, "Alle Firmen anzeigen" & DemoText, enumGridTypes.enumCompanyListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.GroupList.Sep1", Nothing, "-", enumGridTypes.enumGroupListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.GroupList.SearchExclude", Nothing, "Ausgewählte Gruppen weglassen" & DemoText, enumGridTypes.enumGroupListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.GroupList.SearchInclude", Nothing, "Suche: Ausgewählte Gruppen" & DemoText, enumGridTypes.enumGroupListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.GroupList.CheckAll", Nothing, "Alle markieren" & DemoText, enumGridTypes.enumGroupListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.GroupList.DeCheckAll", Nothing, "Alle Markierungen aufheben" & DemoText, enumGridTypes.enumGroupListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.GroupList.Sep2", Nothing, "-", enumGridTypes.enumGroupListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.GroupList.ShowContacts", Nothing, "Kontakte zu ausgewählten Gruppen anzeigen" & DemoText, enumGridTypes.enumGroupListGrid)
            If AM.ActVersion >= 12 Then
                CMM.AddNewContextMenuEntry("ListViewExtension.GroupList.ShowOpportunities", Nothing, "Gruppe VKs anzeigen" & DemoText, enumGridTypes.enumGroupListGrid)
            End If
            CMM.AddNewContextMenuEntry("ListViewExtension.GroupList.Sep3", Nothing, "-", enumGridTypes.enumGroupListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.GroupList.ShowAll", Nothing, "Alle Gruppen anzeigen" & DemoText, enumGridTypes.enumGroupListGrid)

            ' The whole opportunity-grid menu exists only when AM.ActVersion is 12 or higher, so
            ' the OppList keys reach CMM_ItemClick only in that case.
            If AM.ActVersion >= 12 Then
                CMM.AddNewContextMenuEntry("ListViewExtension.OppList.Sep1", Nothing, "-", enumGridTypes.enumOpportunityListGrid)
                CMM.AddNewContextMenuEntry("ListViewExtension.OppList.CheckAll", Nothing, "Alle markieren" & DemoText, enumGridTypes.enumOpportunityListGrid)
                CMM.AddNewContextMenuEntry("ListViewExtension.OppList.DeCheckAll", Nothing, "Alle Markierungen aufheben" & DemoText, enumGridTypes.enumOpportunityListGrid)
                CMM.AddNewContextMenuEntry("ListViewExtension.OppList.Sep2", Nothing, "-", enumGridTypes.enumOpportunityListGrid)
                CMM.AddNewContextMenuEntry("ListViewExtension.OppList.ShowContacts", Nothing, "Kontakte zu ausgewählten VKs anzeigen" & DemoText, enumGridTypes.enumOpportunityListGrid)
                CMM.AddNewContextMenuEntry("ListViewExtension.OppList.ShowGroups", Nothing, "Gruppen zu ausgewählten VKs anzeigen" & DemoText, enumGridTypes.enumOpportunityListGrid)
                CMM.AddNewContextMenuEntry("ListViewExtension.OppList.ShowCompanies", Nothing, "Firmen zu ausgewählten VKs anzeigen" & DemoText, enumGridTypes.enumOpportunityListGrid)
                CMM.AddNewContextMenuEntry("ListViewExtension.OppList.Sep3", Nothing, "-", enumGridTypes.enumOpportunityListGrid)
                CMM.AddNewContextMenuEntry("ListViewExtension.OppList.ShowAll", Nothing, "Alle VKs anzeigen" & DemoText, enumGridTypes.enumOpportunityListGrid)
            End If

        Else

            ' The English branch has the same licence check and the same version gates as the
            ' German one. Only the caption texts differ.
            If AM.gLicenser.Licensed = False Then
                DemoText = " (DEMO)"
            End If

            CMM.AddNewContextMenuEntry("ListViewExtension.ContactList.Sep1", Nothing, "-", enumGridTypes.enumContactListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.ContactList.ShowCompanies", Nothing, "Show companies of selected contacts" & DemoText, enumGridTypes.enumContactListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.ContactList.ContactsWithoutCompanies", Nothing, "Show contacts without companies" & DemoText, enumGridTypes.enumContactListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.ContactList.ContactsWithoutStaticGroups", Nothing, "Show contacts without static groups" & DemoText, enumGridTypes.enumContactListGrid)
            If AM.ActVersion >= 12 Then
                CMM.AddNewContextMenuEntry("ListViewExtension.ContactList.ContactsOpportunities", Nothing, "Show contact opportunities" & DemoText, enumGridTypes.enumContactListGrid)
            End If
            CMM.AddNewContextMenuEntry("ListViewExtension.ContactList.Sep2", Nothing, "-", enumGridTypes.enumContactListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.ContactList.ShowAll", Nothing, "Show all contacts" & DemoText, enumGridTypes.enumContactListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.CompanyList.Sep1", Nothing, "-", enumGridTypes.enumCompanyListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.CompanyList.CompaniesWithoutContacts", Nothing, "Show companies without linked contacts" & DemoText, enumGridTypes.enumCompanyListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.CompanyList.SearchExclude", Nothing, "Exclude selected companies" & DemoText, enumGridTypes.enumCompanyListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.CompanyList.SearchInclude", Nothing, "Lookup: Selected companies" & DemoText, enumGridTypes.enumCompanyListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.CompanyList.CheckAll", Nothing, "Select all" & DemoText, enumGridTypes.enumCompanyListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.CompanyList.DeCheckAll", Nothing, "Clear selection" & DemoText, enumGridTypes.enumCompanyListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.CompanyList.Sep2", Nothing, "-", enumGridTypes.enumCompanyListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.CompanyList.ShowContacts", Nothing, "Show contacts from selected companies" & DemoText, enumGridTypes.enumCompanyListGrid)
            If AM.ActVersion >= 12 Then
                CMM.AddNewContextMenuEntry("ListViewExtension.CompanyList.ShowOpportunities", Nothing, "Show company opportunities" & DemoText, enumGridTypes.enumCompanyListGrid)
            End If
            CMM.AddNewContextMenuEntry("ListViewExtension.CompanyList.Sep3", Nothing, "-", enumGridTypes.enumCompanyListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.CompanyList.ShowAll", Nothing, "Show all companies" & DemoText, enumGridTypes.enumCompanyListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.GroupList.Sep1", Nothing, "-", enumGridTypes.enumGroupListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.GroupList.SearchExclude", Nothing, "Exclude selected groups" & DemoText, enumGridTypes.enumGroupListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.GroupList.SearchInclude", Nothing, "Lookup: Selected groups" & DemoText, enumGridTypes.enumGroupListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.GroupList.CheckAll", Nothing, "Select all" & DemoText, enumGridTypes.enumGroupListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.GroupList.DeCheckAll", Nothing, "Clear selection" & DemoText, enumGridTypes.enumGroupListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.GroupList.Sep2", Nothing, "-", enumGridTypes.enumGroupListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.GroupList.ShowContacts", Nothing, "Show contacts from selected groups" & DemoText, enumGridTypes.enumGroupListGrid)
            If AM.ActVersion >= 12 Then
                CMM.AddNewContextMenuEntry("ListViewExtension.GroupList.ShowOpportunities", Nothing, "Show group opportunities" & DemoText, enumGridTypes.enumGroupListGrid)
            End If
            CMM.AddNewContextMenuEntry("ListViewExtension.GroupList.Sep3", Nothing, "-", enumGridTypes.enumGroupListGrid)
            CMM.AddNewContextMenuEntry("ListViewExtension.GroupList.ShowAll", Nothing, "Show all groups" & DemoText, enumGridTypes.enumGroupListGrid)

            If AM.ActVersion >= 12 Then
                CMM.AddNewContextMenuEntry("ListViewExtension.OppList.Sep1", Nothing, "-", enumGridTypes.enumOpportunityListGrid)
                CMM.AddNewContextMenuEntry("ListViewExtension.OppList.CheckAll", Nothing, "Select all" & DemoText, enumGridTypes.enumOpportunityListGrid)
                CMM.AddNewContextMenuEntry("ListViewExtension.OppList.DeCheckAll", Nothing, "Clear selection" & DemoText, enumGridTypes.enumOpportunityListGrid)
                CMM.AddNewContextMenuEntry("ListViewExtension.OppList.Sep2", Nothing, "-", enumGridTypes.enumOpportunityListGrid)
                CMM.AddNewContextMenuEntry("ListViewExtension.OppList.ShowContacts", Nothing, "Show contacts from selected opportunities" & DemoText, enumGridTypes.enumOpportunityListGrid)
                CMM.AddNewContextMenuEntry("ListViewExtension.OppList.ShowGroups", Nothing, "Show groups from selected opportunities" & DemoText, enumGridTypes.enumOpportunityListGrid)
                CMM.AddNewContextMenuEntry("ListViewExtension.OppList.ShowCompanies", Nothing, "Show companies from selected opportunities" & DemoText, enumGridTypes.enumOpportunityListGrid)
                CMM.AddNewContextMenuEntry("ListViewExtension.OppList.Sep3", Nothing, "-", enumGridTypes.enumOpportunityListGrid)
                CMM.AddNewContextMenuEntry("ListViewExtension.OppList.ShowAll", Nothing, "Show all opportunities" & DemoText, enumGridTypes.enumOpportunityListGrid)
            End If
        End If

    End Sub

    ''' <summary>
    ''' The current company list and a lookup query built from that same list are set before
    ''' ShowListView. The list view then opens on exactly these companies, with a query that
    ''' describes them.
    ''' </summary>
    Private Sub ShowCompanies(ByVal Companies As CompanyList)

        AM.AppState.CurrentCompanyList = Companies
        AM.AppState.CurrentCompanyQuery = AM.AppFramework.Lookups.LookupCompanies(Companies)
        AM.App.UICompanyManager.ShowListView()

    End Sub

    ''' <summary>
    ''' When AM.ActVersion is 12 or higher, one lookup-manager call both sets and shows the
    ''' contacts. Below 12, the list is replaced while the existing contact query is kept, and then
    ''' the list view is shown.
    ''' </summary>
    Private Sub ShowContacts(ByVal Contacts As ContactList)

        If AM.ActVersion >= 12 Then
            AM.App.UILookupManager.LookupContactsAndShowView(Contacts)
        Else
            AM.AppState.SetCurrentContactList(Contacts, AM.AppState.CurrentContactQuery)
            AM.App.UIContactManager.ShowListView()
        End If

    End Sub

    ''' <summary>
    ''' Same sequence as ShowCompanies: set the list, build a matching lookup query, then show the
    ''' list view.
    ''' </summary>
    Private Sub ShowGroups(ByVal Groups As GroupList)

        AM.AppState.CurrentGroupList = Groups
        AM.AppState.CurrentGroupQuery = AM.AppFramework.Lookups.LookupGroups(Groups)
        AM.App.UIGroupManager.ShowListView()

    End Sub

    ''' <summary>
    ''' When AM.ActVersion is 12 or higher, a lookup query is built from the opportunities and the
    ''' list view is opened. Below 12, the current query is kept and ShowOpportunityView is called
    ''' with an empty string.
    ''' </summary>
    Private Sub ShowOpps(ByVal Opportunities As OpportunityList)

        If AM.ActVersion >= 12 Then
            AM.AppState.SetCurrentOpportunityList(Opportunities, AM.AppFramework.Lookups.LookupOpportunities(Opportunities))
            AM.App.UIOpportunityManager.ShowListView()
        Else
            AM.AppState.SetCurrentOpportunityList(Opportunities, AM.AppState.CurrentOpportunityQuery)
            AM.App.UIOpportunityManager.ShowOpportunityView("")
        End If

    End Sub

    ''' <summary>
    ''' Grid and CurrentRow arrive as Object, so calls such as Grid.Rows.Selected and DataSource.ID
    ''' are late-bound and are only checked at run time. Each Case gathers IDs into IDList and
    ''' passes them to a Get...ByID call on AM, then to the matching Show method. The CheckAll,
    ''' DeCheckAll and ShowAll keys act on the grid or the lookup manager directly.
    ''' </summary>
    Private Sub CMM_ItemClick(ByVal ItemKey As String, ByVal Grid As Object, ByVal CurrentRow As Object) Handles CMM.ItemClick

        ' Collects the IDs of whatever record type the chosen action targets: companies, contacts,
        ' groups or opportunities.
        Dim IDList As New ArrayList

        Dim Cmp As Act.Framework.Companies.Company
        Dim Cnt As Act.Framework.Contacts.Contact
        Dim Grp As Act.Framework.Groups.Group
        Dim row As Data.DataRow

        ' The demo gate runs before any action or logging. Once more than ten minutes have passed
        ' since logon, an unlicensed install shows a message in the user's language and returns
        ' without acting.
        If AM.gLicenser.Licensed = False Then
            If StartDate.AddMinutes(10) < Now Then
                If AM.GetLanguage = enumActVersion.German Then
                    MsgBox("DEMO Version arbeitet nur die ersten 10 Min. jeder ACT Sitzung. Bitte kontaktieren Sie Ihren ACT Admin.", MsgBoxStyle.Information, "ListViewExtension AddOn")
                Else
                    MsgBox("DEMO Version only works the first 10 min. of every ACT session. Please contact your Act Admin.", MsgBoxStyle.Information, "ListViewExtension AddOn")
                End If
                Exit Sub
            End If
        End If

        AM.Log("Start-> " & ItemKey)

        ' A failure in any Case is logged with the "###3" prefix and the action is abandoned. No
        ' message reaches the user.
        Try

            Select Case ItemKey
                Case "ListViewExtension.ContactList.ShowAll"

                    AM.App.UIContactManager.ShowAllContacts()

                ' Collects the company of each selected contact. Contacts whose CompanyID is
                ' Guid.Empty are skipped, and repeated companies are added once. For example,
                ' three selected contacts, two at one company and one with none, yield a single
                ' ID.
                Case "ListViewExtension.ContactList.ShowCompanies"
                    AM.Log("ShowCompanies")

                    Dim i As Integer
                    Try
                        AM.Log("Grid Count -> " & Grid.Rows.Selected.Count - 1)

                        For i = 0 To Grid.Rows.Selected.Count - 1
                            Try
                                ' A row whose DataSource is not a Contact throws here. It is
                                ' logged as "###2" and skipped without stopping the loop.
                                Cnt = DirectCast(Grid.Rows.Selected(i).DataSource, Act.Framework.Contacts.Contact)

                                If Cnt.CompanyID.Equals(System.Guid.Empty) = False Then
                                    If IDList.Contains(Cnt.CompanyID) = False Then
                                        IDList.Add(Cnt.CompanyID)
                                    End If
                                End If
                            Catch ex As Exception
                                AM.Log("###2 -> " & ex.Message)
                            End Try
                        Next
                    Catch ex As Exception
                        AM.Log("###1 -> " & ex.Message)
                    End Try

                    AM.Log("IDs Count -> " & IDList.Count)

                    ShowCompanies(AM.GetCompaniesByID(IDList))

                    AM.Log("Ready")

                Case "ListViewExtension.ContactList.ContactsWithoutCompanies"

                    ' The SQL result goes into this table. Column 0 of each row is the contact ID
                    ' that is copied into IDList below.
                    Dim Table As New DataTable("IDs")

                    ' DISTINCT is needed because a contact can match several accessor rows for the
                    ' same user through the ACL joins. The joins keep only contacts the current
                    ' user can access that have no COMPANYID.
                    Dim sql As String = "SELECT DISTINCT TBL_CONTACT.CONTACTID FROM TBL_CONTACT INNER JOIN " & _
                        " TBL_CONTACT_ACL ON TBL_CONTACT.CONTACTID = TBL_CONTACT_ACL.CONTACTID INNER JOIN " & _
                        "TBL_USER_ACCESSOR_ENUM ON TBL_CONTACT_ACL.ACCESSORID = TBL_USER_ACCESSOR_ENUM.ACCESSORID " & _
                        "WHERE (TBL_CONTACT.COMPANYID IS NULL) AND (TBL_USER_ACCESSOR_ENUM.USERID=@UserID)"

                    ' A SqlDataAdapter built from a connection string creates its own connection.
                    ' Fill opens that connection and closes it again, so no connection is held
                    ' afterwards.
                    Dim cmd As New SqlDataAdapter(sql, AM.GetConnectionString)
                    ' The user ID is bound as a parameter instead of being concatenated into the
                    ' SQL text.
                    cmd.SelectCommand.Parameters.AddWithValue("@UserID", AM.AppFramework.CurrentUser.ID)
                    cmd.Fill(Table)

                    For Each row In Table.Rows
                        IDList.Add(row.Item(0))
                    Next

                    ShowContacts(AM.GetContactsByID(IDList))

                ' Uses the grid's current row (Grid.Row), not the selection, so only the
                ' opportunities of that one contact are listed, read from the contact-opportunity
                ' link table.
                Case "ListViewExtension.ContactList.ContactsOpportunities"

                    Dim Table As New DataTable("IDs")

                    Dim sql As String = "SELECT OPPORTUNITYID FROM TBL_CONTACT_OPPORTUNITY WHERE CONTACTID=@ID"

                    Dim cmd As New SqlDataAdapter(sql, AM.GetConnectionString)
                    cmd.SelectCommand.Parameters.AddWithValue("@ID", Grid.Rows(Grid.Row).DataSource.ID)
                    cmd.Fill(Table)

                    For Each row In Table.Rows
                        IDList.Add(row.Item(0))
                    Next

                    ShowOpps(AM.GetOpportunitiesByID(IDList))

                ' With the LEFT OUTER JOIN, a company with no contact gets a NULL CONTACTID, and
                ' only those rows are kept. No parameter is bound, so the query runs over every
                ' row of TBL_COMPANY.
                Case "ListViewExtension.CompanyList.CompaniesWithoutContacts"

                    Dim Table As New DataTable("IDs")

                    Dim sql As String = "SELECT TBL_COMPANY.COMPANYID FROM TBL_COMPANY LEFT OUTER JOIN TBL_CONTACT ON TBL_COMPANY.COMPANYID = TBL_CONTACT.COMPANYID WHERE (TBL_CONTACT.CONTACTID IS NULL)"

                    Dim cmd As New SqlDataAdapter(sql, AM.GetConnectionString)
                    cmd.Fill(Table)

                    For Each row In Table.Rows
                        IDList.Add(row.Item(0))
                    Next

                    ShowCompanies(AM.GetCompaniesByID(IDList))

                ' Same pattern as the contact case: the current row's ID is looked up in the
                ' company-opportunity link table.
                Case "ListViewExtension.CompanyList.ShowOpportunities"

                    Dim Table As New DataTable("IDs")

                    Dim sql As String = "SELECT OPPORTUNITYID FROM TBL_COMPANY_OPPORTUNITY WHERE COMPANYID=@ID"

                    Dim cmd As New SqlDataAdapter(sql, AM.GetConnectionString)
                    cmd.SelectCommand.Parameters.AddWithValue("@ID", Grid.Rows(Grid.Row).DataSource.ID)
                    cmd.Fill(Table)

                    For Each row In Table.Rows
                        IDList.Add(row.Item(0))
                    Next

                    ShowOpps(AM.GetOpportunitiesByID(IDList))

                ' Same pattern for groups, using the group-opportunity link table and the current
                ' row's ID.
                Case "ListViewExtension.GroupList.ShowOpportunities"

                    Dim Table As New DataTable("IDs")

                    Dim sql As String = "SELECT OPPORTUNITYID FROM TBL_GROUP_OPPORTUNITY WHERE GROUPID=@ID"

                    Dim cmd As New SqlDataAdapter(sql, AM.GetConnectionString)
                    cmd.SelectCommand.Parameters.AddWithValue("@ID", Grid.Rows(Grid.Row).DataSource.ID)
                    cmd.Fill(Table)

                    For Each row In Table.Rows
                        IDList.Add(row.Item(0))
                    Next

                    ShowOpps(AM.GetOpportunitiesByID(IDList))

                Case "ListViewExtension.ContactList.ContactsWithoutStaticGroups"
                    AM.Log("Start")

                    Dim Table As New DataTable("IDs")

                    ' A contact qualifies only if it has no TBL_GROUP_CONTACT row and is
                    ' accessible to the current user.
                    Dim sql As String = "SELECT DISTINCT TBL_CONTACT.CONTACTID FROM TBL_CONTACT INNER JOIN " & _
                        "TBL_CONTACT_ACL ON TBL_CONTACT.CONTACTID = TBL_CONTACT_ACL.CONTACTID INNER JOIN " & _
                        "TBL_USER_ACCESSOR_ENUM ON TBL_CONTACT_ACL.ACCESSORID = TBL_USER_ACCESSOR_ENUM.ACCESSORID LEFT OUTER JOIN " & _
                        "TBL_GROUP_CONTACT ON TBL_CONTACT.CONTACTID = TBL_GROUP_CONTACT.CONTACTID WHERE (TBL_USER_ACCESSOR_ENUM.USERID = " & _
                        "@UserID) AND  (TBL_GROUP_CONTACT.GROUPID IS NULL)"

                    Dim cmd As New SqlDataAdapter(sql, AM.GetConnectionString)
                    cmd.SelectCommand.Parameters.AddWithValue("@UserID", AM.AppFramework.CurrentUser.ID)

                    ' The user filter and the group filter are both applied in SQL. An empty
                    ' result leaves IDList empty, and that empty list is still passed on to
                    ' GetContactsByID.
                    cmd.Fill(Table)

                    For Each row In Table.Rows
                        IDList.Add(row.Item(0))
                    Next

                    ShowContacts(AM.GetContactsByID(IDList))

                ' Collects the rows that are not selected and shows only those companies, so the
                ' selected companies drop out of the list.
                Case "ListViewExtension.CompanyList.SearchExclude"

                    Dim i As Integer

                    For i = 1 To Grid.Rows.Count - 1
                        If Grid.Rows(i).Selected = False Then
                            IDList.Add(Grid.Rows(i).DataSource.ID)
                        End If
                    Next

                    ShowCompanies(AM.GetCompaniesByID(IDList))

                ' The reverse of SearchExclude: only the selected companies' IDs are kept, and
                ' they replace the current list.
                Case "ListViewExtension.CompanyList.SearchInclude"

                    Dim i As Integer

                    For i = 0 To Grid.Rows.Selected.Count - 1
                        IDList.Add(Grid.Rows.Selected(i).DataSource.ID)
                    Next

                    ShowCompanies(AM.GetCompaniesByID(IDList))

                ' CheckAll and DeCheckAll only change each row's Selected flag in the grid. They
                ' load nothing and leave the current list unchanged.
                Case "ListViewExtension.CompanyList.CheckAll"

                    Dim i As Integer

                    For i = 1 To Grid.Rows.Count - 1
                        Grid.Rows(i).Selected = True
                    Next

                Case "ListViewExtension.CompanyList.DeCheckAll"

                    Dim i As Integer

                    For i = 1 To Grid.Rows.Count - 1
                        Grid.Rows(i).Selected = False
                    Next

                Case "ListViewExtension.CompanyList.ShowAll"

                    AM.App.UILookupManager.LookupAllCompanies()

                ' Each selected row is cast to Company and its linked contacts are added, so
                ' contacts tied to several selected companies are added once per company.
                Case "ListViewExtension.CompanyList.ShowContacts"

                    Dim i As Integer

                    For i = 0 To Grid.Rows.Selected.Count - 1
                        Cmp = DirectCast(Grid.Rows.Selected(i).DataSource, Act.Framework.Companies.Company)

                        For Each Cnt In Cmp.GetLinkedContacts(Nothing)
                            IDList.Add(Cnt.ID)
                        Next

                    Next

                    ShowContacts(AM.GetContactsByID(IDList))

                Case "ListViewExtension.GroupList.SearchExclude"

                    Dim i As Integer

                    For i = 1 To Grid.Rows.Count - 1
                        If Grid.Rows(i).Selected = False Then
                            IDList.Add(Grid.Rows(i).DataSource.ID)
                        End If
                    Next

                    ShowGroups(AM.GetGroupsByID(IDList))

                Case "ListViewExtension.GroupList.SearchInclude"

                    Dim i As Integer

                    For i = 0 To Grid.Rows.Selected.Count - 1
                        IDList.Add(Grid.Rows.Selected(i).DataSource.ID)
                    Next

                    ShowGroups(AM.GetGroupsByID(IDList))

                Case "ListViewExtension.GroupList.CheckAll"

                    Dim i As Integer

                    For i = 1 To Grid.Rows.Count - 1
                        Grid.Rows(i).Selected = True
                    Next

                Case "ListViewExtension.GroupList.DeCheckAll"

                    Dim i As Integer

                    For i = 1 To Grid.Rows.Count - 1
                        Grid.Rows(i).Selected = False
                    Next

                Case "ListViewExtension.GroupList.ShowAll"

                    AM.App.UILookupManager.LookupAllGroups()

                ' Uses GetContacts on each selected group, not GetStaticContacts, so every contact
                ' GetContacts returns for the group is included, not only static members.
                Case "ListViewExtension.GroupList.ShowContacts"

                    Dim i As Integer

                    For i = 0 To Grid.Rows.Selected.Count - 1
                        Grp = DirectCast(Grid.Rows.Selected(i).DataSource, Act.Framework.Groups.Group)

                        For Each Cnt In Grp.GetContacts(Nothing)
                            IDList.Add(Cnt.ID)
                        Next

                    Next

                    ShowContacts(AM.GetContactsByID(IDList))

                Case "ListViewExtension.OppList.ShowAll"

                    AM.App.UILookupManager.LookupAllOpportunities()

                Case "ListViewExtension.OppList.CheckAll"

                    Dim i As Integer

                    For i = 1 To Grid.Rows.Count - 1
                        Grid.Rows(i).Selected = True
                    Next

                Case "ListViewExtension.OppList.DeCheckAll"

                    Dim i As Integer

                    For i = 1 To Grid.Rows.Count - 1
                        Grid.Rows(i).Selected = False
                    Next

                ' For each selected opportunity, AM.ActVersion 12 or higher lists every contact
                ' through GetContacts. Older versions get a single contact from GetContact with
                ' the framework's contact manager, and a Nothing result is skipped.
                Case "ListViewExtension.OppList.ShowContacts"

                    Dim i As Integer
                    Dim CurrentDataSource As Object

                    For i = 0 To Grid.Rows.Selected.Count - 1
                        CurrentDataSource = Grid.Rows.Selected(i).DataSource
                        If AM.ActVersion >= 12 Then
                            For Each Cnt In CurrentDataSource.GetContacts(Nothing)
                                IDList.Add(Cnt.ID)
                            Next
                        Else
                            Cnt = CurrentDataSource.GetContact(AM.AppFramework.Contacts)
                            If Cnt Is Nothing = False Then
                                IDList.Add(Cnt.ID)
                            End If
                        End If
                    Next

                    ShowContacts(AM.GetContactsByID(IDList))

                ' The groups of each selected opportunity come from GetGroups when AM.ActVersion
                ' is 12 or higher, and from GetAssociatedGroups with the framework's group manager
                ' otherwise.
                Case "ListViewExtension.OppList.ShowGroups"

                    Dim i As Integer
                    Dim CurrentDataSource As Object

                    For i = 0 To Grid.Rows.Selected.Count - 1
                        CurrentDataSource = Grid.Rows.Selected(i).DataSource
                        If AM.ActVersion >= 12 Then
                            For Each Grp In CurrentDataSource.GetGroups(Nothing)
                                IDList.Add(Grp.ID)
                            Next
                        Else
                            For Each Grp In CurrentDataSource.GetAssociatedGroups(AM.AppFramework.Groups)
                                IDList.Add(Grp.ID)
                            Next
                        End If
                    Next

                    ShowGroups(AM.GetGroupsByID(IDList))

                ' The companies of each selected opportunity come from GetCompanies when
                ' AM.ActVersion is 12 or higher, and from GetAssociatedCompanies with the
                ' framework's company manager otherwise.
                Case "ListViewExtension.OppList.ShowCompanies"

                    Dim i As Integer
                    Dim CurrentDataSource As Object

                    For i = 0 To Grid.Rows.Selected.Count - 1
                        CurrentDataSource = Grid.Rows.Selected(i).DataSource
                        If AM.ActVersion >= 12 Then
                            For Each Cmp In CurrentDataSource.GetCompanies(Nothing)
                                IDList.Add(Cmp.ID)
                            Next
                        Else
                            For Each Cmp In CurrentDataSource.GetAssociatedCompanies(AM.AppFramework.Companies)
                                IDList.Add(Cmp.ID)
                            Next
                        End If
                    Next

                    ShowCompanies(AM.GetCompaniesByID(IDList))

            End Select

        Catch ex As Exception
            AM.Log("###3 -> " & ex.Message)
        End Try

    End Sub

End Class
