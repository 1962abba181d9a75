Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Act.UI
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The host stand-in with the demo database, the plug-in loaded through IPlugin, a user logged on
''' and the main window shown, as the start program does. Options go into the database's own INI.
''' </summary>
Public Class Session
    Implements IDisposable

    Public Shared ReadOnly Folder As String = Path.GetDirectoryName(GetType(ListViewExtension.Plugin).Assembly.Location)
    Public Shared ReadOnly LogFile As String = Path.Combine(Folder, "ListViewExtension.log")
    Public ReadOnly App As ActApplication
    Public ReadOnly Plugin As New ListViewExtension.Plugin

    Public Sub New(Optional ByVal Version As Integer = 12, Optional ByVal Language As String = "en-US", Optional ByVal Ini As String = "", Optional ByVal User As String = "Chris")
        Dim Culture As New Globalization.CultureInfo(Language)
        Globalization.CultureInfo.DefaultThreadCurrentUICulture = Culture
        Threading.Thread.CurrentThread.CurrentUICulture = Culture
        File.WriteAllText(Path.Combine(Folder, "ListViewExtension_demo.ini"), "[Config]" & vbCrLf & Ini & vbCrLf)
        File.Delete(LogFile)
        App = New ActApplication(New Version(Version, 0))
        App.ActFramework.OpenDatabase(Path.Combine(Folder, "demo.sql"), 14330)
        CType(Plugin, IPlugin).OnLoad(App)
        App.LogOn(User)
        App.MainWindow.Show()
    End Sub

    Public ReadOnly Property Grid As Act.Shared.Windows.Forms.ActFlexGrid
        Get
            Return App.CurrentView.Grid
        End Get
    End Property

    ''' <summary>
    ''' Lets the host run until the condition holds or the seconds have passed.
    ''' </summary>
    Public Function Wait(ByVal Condition As Func(Of Boolean), Optional ByVal Seconds As Double = 5) As Boolean
        Dim Until = Now.AddSeconds(Seconds)
        While Not Condition() And Now < Until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Return Condition()
    End Function

    Public Function Entries() As List(Of MenuItem)
        Return Grid.ContextMenu.MenuItems.Cast(Of MenuItem).ToList
    End Function

    ''' <summary>
    ''' Selects the rows of the named records, as Ctrl-clicks do.
    ''' </summary>
    Public Sub SelectRows(ByVal ParamArray Names() As String)
        For i = 1 To Grid.Rows.Count - 1
            Grid.Rows(i).Selected = Names.Contains(Grid.Rows(i).DataSource.Name)
        Next
    End Sub

    ''' <summary>
    ''' Makes the named record the grid's current row, as a click on it does.
    ''' </summary>
    Public Sub SetRow(ByVal Name As String)
        Grid.Row = Array.IndexOf(Names(), Name) + 1
    End Sub

    ''' <summary>
    ''' Opens the list view of a grid named as in the entry keys: ContactList, CompanyList,
    ''' GroupList or OppList.
    ''' </summary>
    Public Sub ShowList(ByVal Kind As String)
        Select Case Kind
            Case "ContactList" : App.UIContactManager.ShowListView()
            Case "CompanyList" : App.UICompanyManager.ShowListView()
            Case "GroupList" : App.UIGroupManager.ShowListView()
            Case "OppList" : App.UIOpportunityManager.ShowListView()
        End Select
    End Sub

    Public Function Names() As String()
        Return Grid.Items.Cast(Of Object).Select(Function(R) CStr(R.Name)).ToArray
    End Function

    ''' <summary>
    ''' Opens the grid's context menu and clicks the entry with the key once the add-on has put it
    ''' there, as a person does.
    ''' </summary>
    Public Sub Click(ByVal Key As String)
        Dim Menu = Grid.ContextMenu
        Assert.True(Wait(Function() Entries().Any(Function(M) M.Tag = Key)), "no entry " & Key)
        ' Mono's menu loop runs posted calls but no timers; its Hide closes the menu as a click does.
        Grid.BeginInvoke(Sub()
                             GetType(ContextMenu).GetMethod("Hide", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Menu, Nothing)
                             Entries().First(Function(M) M.Tag = Key).PerformClick()
                         End Sub)
        Menu.Show(Grid, New Drawing.Point(5, 5))
        Wait(Function() False, 0.3)
    End Sub

    Public Function Field(ByVal Name As String) As FieldInfo
        Return GetType(ListViewExtension.Plugin).GetField(Name, BindingFlags.NonPublic Or BindingFlags.Instance)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        App.MainWindow.Hide()
        App.ActFramework.SqlServer.Stop()
        File.Delete(Path.Combine(Folder, "ListViewExtension_demo.ini"))
    End Sub

End Class
