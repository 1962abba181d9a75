Imports Xunit

''' <summary>
''' The counts of the company and group views: in the status bar from host 12 on, in the view bar
''' label before.
''' </summary>
Public Class CountTests

    ''' <summary>
    ''' On host 12 the count goes to the centre of the status bar; it is written after the list is
    ''' shown, so the test waits for "(" before comparing the whole text.
    ''' </summary>
    <Fact>
    Public Sub CompanyListCountsTopLevelAgainstDivisions()
        Using S As New Session(12)
            S.ShowList("CompanyList")
            Assert.True(S.Wait(Function() S.App.StatusBarTextCenter.Contains("(")))
            Assert.Equal("Companies (3 Companies / 1 Division)", S.App.StatusBarTextCenter)
        End Using
    End Sub

    <Fact>
    Public Sub GroupListCountGoesToTheViewBarOnHost11()
        ' On host 11 the count goes into the view bar label instead; the label is fetched once and
        ' its text polled.
        Using S As New Session(11)
            S.ShowList("GroupList")
            Dim Label = S.App.Explorer.ViewBarLabel
            Assert.True(S.Wait(Function() Label.Text.Contains("(")))
            Assert.Equal("Groups (2 Groups / 1 Subgroup)", Label.Text)
        End Using
    End Sub

    <Fact>
    Public Sub CompanyDetailCountsLinkedAgainstAllContacts()
        Using S As New Session(12)
            S.ShowList("CompanyList")
            ' The current row must be set to the company before its detail view opens, since the
            ' detail count is taken for that record.
            S.SetRow("Acme Ltd")
            S.App.UICompanyManager.ShowDetailView()
            Assert.True(S.Wait(Function() S.App.StatusBarTextCenter.Contains("Detail (")))
            Assert.Equal("Company Detail (2 linked contacts / 3 Total)", S.App.StatusBarTextCenter)
        End Using
    End Sub

    <Fact>
    Public Sub GroupDetailCountsStaticAgainstAllContactsInGerman()
        ' With de-DE the count words are translated while the view title in front stays as the
        ' host gives it.
        Using S As New Session(11, "de-DE")
            S.ShowList("GroupList")
            S.SetRow("Key Customers")
            S.App.UIGroupManager.ShowDetailView()
            Dim Label = S.App.Explorer.ViewBarLabel
            Assert.True(S.Wait(Function() Label.Text.Contains("(")))
            Assert.Equal("Group Detail (1 statischer Kontakt / 1 Gesamt)", Label.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ShowCompanyCountOffInTheDatabasesIniLeavesOnlyGroupCounts()
        Using S As New Session(12, Ini:="ShowCompanyCount=0")
            S.ShowList("CompanyList")
            ' ShowCompanyCount=0 in the ini must keep the status bar empty for the whole 1.5
            ' seconds, while the group list still gets its count.
            Assert.False(S.Wait(Function() S.App.StatusBarTextCenter <> "", 1.5))
            S.ShowList("GroupList")
            Assert.True(S.Wait(Function() S.App.StatusBarTextCenter.Contains("(")))
        End Using
    End Sub

End Class
