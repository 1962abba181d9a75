Imports Act.Framework.Companies
Imports Act.Framework.Contacts
Imports Act.Framework.Groups
Imports Act.Framework.Opportunities
Imports Xunit

''' <summary>
''' The entries that work through the host's API, clicked in the grid's menu on Chris's records.
''' </summary>
Public Class ActionTests

    ''' <summary>
    ''' Four contacts are selected but only two company names are expected, each once and in this
    ''' order, so a contact without a company adds no row and two contacts sharing a company add
    ''' one.
    ''' </summary>
    <Fact>
    Public Sub CompaniesOfSelectedContactsAreShownOnceEachSkippingContactsWithoutCompany()
        ' Each test builds its own Session and Using disposes it at the end, so the selection and
        ' current lists of one test never reach the next.
        Using S As New Session
            S.SelectRows("Anna Adams", "Ben Brown", "Carl Cook", "Eve Evans")
            S.Click("ListViewExtension.ContactList.ShowCompanies")
            ' The entry must first switch the host to the company list view; the names are then
            ' read from that view's grid.
            Assert.Equal("Act.UI.ICompanyListView", S.App.CurrentViewName)
            Assert.Equal({"Acme Ltd", "Acme Sales"}, S.Names())
        End Using
    End Sub

    <Fact>
    Public Sub NothingSelectedGivesAnEmptyList()
        Using S As New Session
            ' With no row selected the click still switches the view, and the result must be an
            ' empty list rather than the previous or the full one.
            S.Click("ListViewExtension.ContactList.ShowCompanies")
            Assert.Equal("Act.UI.ICompanyListView", S.App.CurrentViewName)
            Assert.Empty(S.Names())
        End Using
    End Sub

    ''' <summary>
    ''' Each count is the number of records of that kind the session's data holds: 7 contacts, 4
    ''' companies, 3 groups and 2 opportunities.
    ''' </summary>
    <Theory>
    <InlineData("ContactList", 7)>
    <InlineData("CompanyList", 4)>
    <InlineData("GroupList", 3)>
    <InlineData("OppList", 2)>
    Public Sub ShowAllBringsBackEveryRecord(ByVal Grid As String, ByVal Count As Integer)
        Using S As New Session
            ' A fresh, empty list object becomes the current list, so ShowAll has to load every
            ' record rather than keep what is already there; contact and opportunity lists are set
            ' through methods with Nothing as second argument, companies and groups through
            ' properties.
            Dim State = S.App.ApplicationState
            Select Case Grid
                Case "ContactList" : State.SetCurrentContactList(New ContactList, Nothing)
                Case "CompanyList" : State.CurrentCompanyList = New CompanyList
                Case "GroupList" : State.CurrentGroupList = New GroupList
                Case "OppList" : State.SetCurrentOpportunityList(New OpportunityList, Nothing)
            End Select
            S.ShowList(Grid)
            ' Entry keys follow the pattern "ListViewExtension." & grid & "." & action, the same
            ' keys the menu items carry in their Tag.
            S.Click("ListViewExtension." & Grid & ".ShowAll")
            Assert.Equal(Count, S.Names().Length)
        End Using
    End Sub

    <Theory>
    <InlineData("CompanyList")>
    <InlineData("GroupList")>
    <InlineData("OppList")>
    Public Sub SelectAllAndClearSelectionChangeEveryRecordRow(ByVal Grid As String)
        Using S As New Session
            S.ShowList(Grid)
            S.Click("ListViewExtension." & Grid & ".CheckAll")
            ' Rows.Count includes the fixed header row 0, which can never be selected, so every
            ' record selected means Count - 1; four companies give Rows.Count 5 and 4 selected
            ' rows.
            Assert.Equal(S.Grid.Rows.Count - 1, S.Grid.Rows.Selected.Count)
            S.Click("ListViewExtension." & Grid & ".DeCheckAll")
            ' Rows.Selected is built from the grid's selected indices, so after DeCheckAll it must
            ' hold no row at all.
            Assert.Empty(S.Grid.Rows.Selected)
        End Using
    End Sub

    ''' <summary>
    ''' Expected names are joined by "|" because InlineData takes only constants; Split turns them
    ''' back into the array the grid should show, in the original order without the excluded row.
    ''' </summary>
    <Theory>
    <InlineData("CompanyList", "Acme Ltd", "Acme Sales|Bolt Inc|Crane GmbH")>
    <InlineData("GroupList", "Customers", "Key Customers|Partners")>
    Public Sub ExcludeSelectedLeavesTheOtherRows(ByVal Grid As String, ByVal Selected As String, ByVal Expected As String)
        Using S As New Session
            S.ShowList(Grid)
            S.SelectRows(Selected)
            S.Click("ListViewExtension." & Grid & ".SearchExclude")
            Assert.Equal(Expected.Split("|"c), S.Names())
        End Using
    End Sub

    ''' <summary>
    ''' SearchInclude must leave exactly the selected rows, in the order they had in the grid.
    ''' </summary>
    <Theory>
    <InlineData("CompanyList", "Bolt Inc|Crane GmbH")>
    <InlineData("GroupList", "Key Customers|Partners")>
    Public Sub LookupSelectedKeepsOnlyTheSelectedRows(ByVal Grid As String, ByVal Selected As String)
        Using S As New Session
            S.ShowList(Grid)
            S.SelectRows(Selected.Split("|"c))
            S.Click("ListViewExtension." & Grid & ".SearchInclude")
            Assert.Equal(Selected.Split("|"c), S.Names())
        End Using
    End Sub

    <Fact>
    Public Sub LinkedContactsOfSelectedCompaniesAreShownOnHost11()
        ' The session is built for host 11; two selected companies give three contacts, each
        ' linked contact once.
        Using S As New Session(11)
            S.ShowList("CompanyList")
            S.SelectRows("Acme Ltd", "Bolt Inc")
            S.Click("ListViewExtension.CompanyList.ShowContacts")
            Assert.Equal("Act.UI.IContactListView", S.App.CurrentViewName)
            Assert.Equal({"Anna Adams", "Ben Brown", "Dora Dean"}, S.Names())
        End Using
    End Sub

    <Fact>
    Public Sub AllContactsOfSelectedGroupsAreShown()
        ' The two groups together give five contacts, each listed once even where a contact
        ' belongs to both groups.
        Using S As New Session
            S.ShowList("GroupList")
            S.SelectRows("Customers", "Partners")
            S.Click("ListViewExtension.GroupList.ShowContacts")
            Assert.Equal("Act.UI.IContactListView", S.App.CurrentViewName)
            Assert.Equal({"Anna Adams", "Ben Brown", "Carl Cook", "Dora Dean", "Eve Evans"}, S.Names())
        End Using
    End Sub

    ''' <summary>
    ''' Each case names the entry, the opportunities to select, the view the host must switch to and
    ''' the expected records; in the third case two selected opportunities give two companies.
    ''' </summary>
    <Theory>
    <InlineData("ShowContacts", "Widget deal", "Act.UI.IContactListView", "Anna Adams|Ben Brown")>
    <InlineData("ShowGroups", "Service deal", "Act.UI.IGroupListView", "Partners")>
    <InlineData("ShowCompanies", "Widget deal|Service deal", "Act.UI.ICompanyListView", "Acme Ltd|Bolt Inc")>
    Public Sub RecordsOfSelectedOpportunitiesAreShown(ByVal Entry As String, ByVal Selected As String, ByVal View As String, ByVal Expected As String)
        Using S As New Session
            S.ShowList("OppList")
            S.SelectRows(Selected.Split("|"c))
            S.Click("ListViewExtension.OppList." & Entry)
            Assert.Equal(View, S.App.CurrentViewName)
            Assert.Equal(Expected.Split("|"c), S.Names())
        End Using
    End Sub

End Class
