' Does the host's part for the add-on: creates the ACT! host stand-in, opens a database script
' (the demo by default), loads the plug-in, logs on and shows the main window; unloads the plug-in
' when the window closes.
' Options: --db FILE.sql, --version N (the host's major version, 12 by default), --user NAME (the
' database's first user by default), --port N (the SQL Server stand-in's, 14330 by default).
Imports System.IO
Imports System.Windows.Forms
Imports Act.UI

Module Start

    Sub Main(ByVal Args() As String)
        Dim Options As New Dictionary(Of String, String) From {{"--db", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "demo.sql")},
            {"--version", "12"}, {"--user", Nothing}, {"--port", "14330"}}
        For i = 0 To Args.Length - 2 Step 2
            If Not Options.ContainsKey(Args(i)) Then Throw New ArgumentException("Unknown option " & Args(i))
            Options(Args(i)) = Args(i + 1)
        Next
        Dim App As New ActApplication(New Version(CInt(Options("--version")), 0))
        App.ActFramework.OpenDatabase(Options("--db"), CInt(Options("--port")))
        Dim Plugin As IPlugin = New ListViewExtension.Plugin
        Plugin.OnLoad(App)
        App.LogOn(Options("--user"))
        Application.Run(App.MainWindow)
        Plugin.OnUnLoad()
    End Sub

End Module
