Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' Tests of the add-on's menu entries per host and culture, the time limit after logon, the log and
''' the ini options.
''' </summary>
Public Class LogonTests

    <Fact>
    Public Sub EnglishEntriesForHost12AreMarkedDemoAndIncludeOpportunities()
        Using S As New Session(12, "en-US")
            ' The entries appear only after the add-on has finished its logon work, so the test
            ' waits for any entry before reading the captions.
            Assert.True(S.Wait(Function() S.Entries().Count > 0))
            Dim Captions = S.Entries().Select(Function(M) M.Text).ToList
            Assert.Contains("Show companies of selected contacts (DEMO)", Captions)
            Assert.Contains("Show contact opportunities (DEMO)", Captions)
        End Using
    End Sub

    <Fact>
    Public Sub GermanEntriesForHost11LeaveOutOpportunities()
        Using S As New Session(11, "de-DE")
            Assert.True(S.Wait(Function() S.Entries().Count > 0))
            Assert.Contains("Kontakte ohne Firma anzeigen (DEMO)", S.Entries().Select(Function(M) M.Text))
            ' The opportunity entry is looked for by its Tag key, so the check holds whatever the
            ' German caption is.
            Assert.DoesNotContain("ListViewExtension.ContactList.ContactsOpportunities", S.Entries().Select(Function(M) CStr(M.Tag)))
            S.ShowList("OppList")
            ' A condition that never holds turns Wait into a fixed delay, giving any late entries
            ' time to appear before the menu is checked for emptiness.
            S.Wait(Function() False, 2.5)
            Assert.Empty(S.Entries())
        End Using
    End Sub

    <Fact>
    Public Sub ListGridMenuHoldsItsEntriesOnceEachDrawnByTheView()
        Using S As New Session
            S.ShowList("CompanyList")
            Assert.True(S.Wait(Function() S.Entries().Count > 0, 2.5))
            ' A second fixed delay lets the view draw again; the menu must still hold 11 entries
            ' with distinct Tags, so entries are not added again on each pass.
            S.Wait(Function() False, 2.5)
            Dim Keys = S.Entries().Select(Function(M) CStr(M.Tag)).ToList
            Assert.Equal(11, Keys.Count)
            Assert.Equal(Keys.Count, Keys.Distinct.Count)
            Assert.All(Keys, Sub(K) Assert.StartsWith("ListViewExtension.CompanyList.", K))
            ' OnMeasureItem is not public, so it is called through reflection; separators ("-")
            ' must measure 8 pixels high and every other entry taller.
            Dim Measure = GetType(MenuItem).GetMethod("OnMeasureItem", BindingFlags.NonPublic Or BindingFlags.Instance)
            For Each Item In S.Entries()
                Dim Args As New MeasureItemEventArgs(S.Grid.CreateGraphics(), Item.Index)
                Measure.Invoke(Item, {Args})
                If Item.Text = "-" Then Assert.Equal(8, Args.ItemHeight) Else Assert.True(Args.ItemHeight > 8)
            Next
        End Using
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub AnOpportunityGridWithAnotherNameIsFoundByItsType(ByVal InPanelBeforePanelMain As Boolean)
        Using S As New Session
            S.ShowList("OppList")
            Dim Grid = S.Grid
            ' The new name keeps the grid from being found by name; with True it is also moved,
            ' next to a label, into a panel put at child index 0 ahead of the view's other
            ' controls, so the search has to go through nested controls and match by type.
            Grid.Name = "flexGrid"
            If InPanelBeforePanelMain Then
                Dim Panel As New Panel
                Panel.Controls.AddRange({New Label, Grid})
                S.App.CurrentView.Controls.Add(Panel)
                S.App.CurrentView.Controls.SetChildIndex(Panel, 0)
            End If
            Assert.True(S.Wait(Function() S.Entries().Count > 0, 2.5))
        End Using
    End Sub

    <Fact>
    Public Sub WithoutTheViewsMenuImageTheEntriesStillShowAndWork()
        Using S As New Session
            ' The view's private menuImage field is cleared by reflection; the entry must still be
            ' shown and give the one company of the one selected contact.
            GetType(Act.UI.View).GetField("menuImage", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(S.App.CurrentView, Nothing)
            S.SelectRows("Anna Adams")
            S.Click("ListViewExtension.ContactList.ShowCompanies")
            Assert.Equal({"Acme Ltd"}, S.Names())
        End Using
    End Sub

    <Fact>
    Public Sub TenMinutesAfterLogonAClickOnlyShowsTheDemoMessage()
        Using S As New Session
            ' StartDate set 11 minutes back lies past the ten-minute limit, so the click must only
            ' show the message and change nothing.
            S.Field("StartDate").SetValue(S.Plugin, Now.AddMinutes(-11))
            Dim Caption As String = Nothing
            ' This Windows Forms timer ticks on the UI thread while the modal message box runs its
            ' loop; it records the box's caption and closes it so Click can return.
            Dim T As New Timer With {.Interval = 100, .Enabled = True}
            AddHandler T.Tick, Sub()
                                   For Each F As Form In Application.OpenForms
                                       If F.Text = "ListViewExtension AddOn" Then Caption = F.Text : F.Close()
                                   Next
                               End Sub
            S.SelectRows("Anna Adams")
            S.Click("ListViewExtension.ContactList.ShowCompanies")
            T.Stop()
            Assert.Equal("ListViewExtension AddOn", Caption)
            Assert.Equal("Act.UI.IContactListView", S.App.CurrentViewName)
            ' The view stays on contacts and the company list keeps its 4 records, so the action
            ' did not run.
            Assert.Equal(4, S.App.ApplicationState.CurrentCompanyList.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ActionsWriteTheirLinesToTheLogWithLogOn()
        ' Log=1 in the ini makes the click write a start line with the entry key and the number of
        ' selected IDs; two contacts give "IDs Count -> 2".
        Using S As New Session(Ini:="Log=1")
            S.SelectRows("Anna Adams", "Dora Dean")
            S.Click("ListViewExtension.ContactList.ShowCompanies")
            Dim Log = File.ReadAllText(Session.LogFile)
            Assert.Contains("Start-> ListViewExtension.ContactList.ShowCompanies", Log)
            Assert.Contains("IDs Count -> 2", Log)
        End Using
    End Sub

    <Fact>
    Public Sub IniStringsAreWrittenAndReadBackByName()
        ' The Config is built with Nothing for both arguments, since only its ini helpers are used
        ' here.
        Dim Config As New ListViewExtension.Config(Nothing, Nothing)
        Dim Ini = Path.Combine(Session.Folder, "written.ini")
        ' File.Delete raises no error when the file is missing, so each run starts without the
        ' file and the first write has to create it.
        File.Delete(Ini)
        Assert.NotEqual(0, Config.IniWriteString("Config", "Name", "first", Ini))
        Assert.NotEqual(0, Config.IniWriteString("Other", "Name", "other", Ini))
        Config.IniWriteString("Config", "Name", "second", Ini)
        ' Writing the same key again replaces the value, and section and key are found regardless
        ' of case.
        Assert.Equal("second", Config.IniReadString("config", "NAME", "", 100, Ini))
        ' A size of 4 returns only the three characters "oth"; a missing key returns the given
        ' default.
        Assert.Equal("oth", Config.IniReadString("Other", "Name", "", 4, Ini))
        Assert.Equal("none", Config.IniReadString("Config", "Missing", "none", 100, Ini))
    End Sub

    <Fact>
    Public Sub WrittenOptionsGoToTheDatabaseIniAndAreReadBack()
        Using S As New Session(Ini:="Log=1" & vbCrLf & "ShowCompanyCount=0")
            ' The add-on's ActManager is taken from its private field AM so that its Config object
            ' can be changed directly.
            Dim AM As Act.ACt.ActManager = S.Field("AM").GetValue(S.Plugin)
            Dim BaseIni = Path.Combine(Session.Folder, "ListViewExtension.ini")
            Dim Base = File.ReadAllText(BaseIni)
            ' The three options are set to values that differ from what the session's ini holds,
            ' so reading them back shows they really were written.
            AM.Config.WithLog = False
            AM.Config.ShowCompanyCount = True
            AM.Config.ShowGroupCount = False
            AM.Config.WriteConfig()
            Dim Fresh As New ListViewExtension.Config(AM, BaseIni)
            Fresh.ReadConfig()
            Assert.False(Fresh.WithLog)
            Assert.True(Fresh.ShowCompanyCount)
            Assert.False(Fresh.ShowGroupCount)
            ' The file at BaseIni must keep its text unchanged, so WriteConfig stores the options
            ' elsewhere, and ReadConfig must read them back from there.
            Assert.Equal(Base, File.ReadAllText(BaseIni))
        End Using
    End Sub

End Class
