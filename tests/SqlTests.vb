Imports System.IO
Imports Xunit

''' <summary>
''' The entries that run SQL through the SQL Server stand-in on the host's database.
''' </summary>
Public Class SqlTests

    ''' <summary>
    ''' Two users click the same entry; the expected lists differ only in their last name, so the
    ''' result depends on who is logged on.
    ''' </summary>
    <Theory>
    <InlineData("Chris", "Eve Evans|Finn Fox|Hugo Hill")>
    <InlineData("Pat", "Eve Evans|Finn Fox|Gina Gray")>
    Public Sub ContactsWithoutCompaniesAreThoseTheUserMayAccess(ByVal User As String, ByVal Expected As String)
        Using S As New Session(User:=User)
            S.Click("ListViewExtension.ContactList.ContactsWithoutCompanies")
            ' The split array is compared in order with the grid's names, so row order counts as
            ' well as membership.
            Assert.Equal(Expected.Split("|"c), S.Names())
        End Using
    End Sub

    <Fact>
    Public Sub ContactsWithoutStaticGroupsLeaveOutGroupMembers()
        Using S As New Session
            S.Click("ListViewExtension.ContactList.ContactsWithoutStaticGroups")
            ' Ben Brown has a company and is only a dynamic member of a group.
            Assert.Equal({"Ben Brown", "Finn Fox", "Hugo Hill"}, S.Names())
        End Using
    End Sub

    <Fact>
    Public Sub CompaniesWithoutLinkedContactsAreShown()
        Using S As New Session
            ' Click works on the current view's grid, so the company list must be shown first.
            S.ShowList("CompanyList")
            S.Click("ListViewExtension.CompanyList.CompaniesWithoutContacts")
            Assert.Equal({"Crane GmbH"}, S.Names())
        End Using
    End Sub

    <Theory>
    <InlineData("ContactList", "ContactsOpportunities", "Dora Dean", "Service deal")>
    <InlineData("CompanyList", "ShowOpportunities", "Acme Ltd", "Widget deal")>
    <InlineData("GroupList", "ShowOpportunities", "Partners", "Service deal")>
    Public Sub OpportunitiesOfTheCurrentRowAreShown(ByVal Grid As String, ByVal Entry As String, ByVal Row As String, ByVal Expected As String)
        Using S As New Session
            S.ShowList(Grid)
            ' SetRow only moves the current row; the entry must then switch to the opportunity
            ' list, as the view name check confirms.
            S.SetRow(Row)
            S.Click("ListViewExtension." & Grid & "." & Entry)
            Assert.Equal("Act.UI.IOpportunityListView", S.App.CurrentViewName)
            Assert.Equal({Expected}, S.Names())
        End Using
    End Sub

    <Fact>
    Public Sub ADatabaseErrorIsLoggedAndTheViewStays()
        ' Session writes Log=1 into the INI's Config section and deletes any earlier log, so the
        ' file read below holds only this run.
        Using S As New Session(Ini:="Log=1")
            S.ShowList("CompanyList")
            ' Stopping the server makes the entry's query fail.
            S.App.ActFramework.SqlServer.Stop()
            S.Click("ListViewExtension.CompanyList.CompaniesWithoutContacts")
            Assert.Contains("###3 -> ", File.ReadAllText(Session.LogFile))
            ' The grid still holds its four rows, so the failed query left the view unchanged.
            Assert.Equal(4, S.Names().Length)
        End Using
    End Sub

End Class
