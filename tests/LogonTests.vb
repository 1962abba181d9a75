Imports Xunit

Public Class LogonTests

    <Fact>
    Public Sub EnglishEntriesForHost12AreMarkedDemo()
        Using S As New Session(12, "en-US")
            S.Click("ListViewExtension.ContactList.ShowAll")
            Dim Captions = S.Entries().Select(Function(M) M.Text).ToList
            Assert.Contains("Show companies of selected contacts (DEMO)", Captions)
            Assert.Contains("Show contact opportunities (DEMO)", Captions)
        End Using
    End Sub

End Class
