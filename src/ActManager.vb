Imports System.IO
Imports ListViewExtension
Imports System.Windows.Forms
Imports Act.UI
Imports Act.Framework
Imports Act.Framework.Companies
Imports Act.Framework.Contacts
Imports Act.Framework.Groups
Imports Act.Framework.Opportunities

Namespace Global.Act.ACt

    ''' <summary>
    ''' The add-on's access to the host: its application, framework and state, the add-on's INI
    ''' settings beside the DLL, its log and its licence.
    ''' </summary>
    Public Class ActManager

        Public App As ActApplication
        Public Config As Config
        Public gLicenser As New Licenser
        Private IniFile As String

        Public Sub New(ByVal actApp As ActApplication)
            App = actApp
            IniFile = Path.ChangeExtension(GetType(ActManager).Assembly.Location, ".ini")
            Config = New Config(Me, IniFile)
        End Sub

        Public ReadOnly Property AppFramework As ActFramework
            Get
                Return App.ActFramework
            End Get
        End Property

        Public ReadOnly Property AppState As ApplicationState
            Get
                Return App.ApplicationState
            End Get
        End Property

        ''' <summary>
        ''' The host's major version, e.g. 11 or 12.
        ''' </summary>
        Public ReadOnly Property ActVersion As Integer
            Get
                Return App.Version.Major
            End Get
        End Property

        ''' <summary>
        ''' The language of the UI culture; any language without its own edition counts as US.
        ''' </summary>
        Public Function GetLanguage() As enumActVersion
            Select Case Threading.Thread.CurrentThread.CurrentUICulture.TwoLetterISOLanguageName
                Case "de"
                    Return enumActVersion.German
                Case "nl"
                    Return enumActVersion.Dutch
                Case "fr"
                    Return enumActVersion.French
                Case "es"
                    Return enumActVersion.Spanish
                Case Else
                    Return enumActVersion.US
            End Select
        End Function

        ''' <summary>
        ''' The host's name of a view or toolbar, e.g. "Act.UI.ICompanyListView".
        ''' </summary>
        Public Function ActNames(ByVal Name As enumNames) As String
            Return "Act.UI.I" & Name.ToString
        End Function

        ''' <summary>
        ''' Appends a timestamped line to the log file beside the INI, only while Log=1.
        ''' </summary>
        Public Sub Log(ByVal Text As String)
            If Config.WithLog Then
                File.AppendAllText(Path.ChangeExtension(IniFile, ".log"), Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & Text & vbCrLf)
            End If
        End Sub

        Public Function GetConnectionString() As String
            Return Config.IniReadString("Config", "ConnectionString", "", 1024, IniFile)
        End Function

        Public Function GetCompaniesByID(ByVal IDs As ArrayList) As CompanyList
            Return AppFramework.Companies.GetByID(IDs.Cast(Of Guid))
        End Function

        Public Function GetContactsByID(ByVal IDs As ArrayList) As ContactList
            Return AppFramework.Contacts.GetByID(IDs.Cast(Of Guid))
        End Function

        Public Function GetGroupsByID(ByVal IDs As ArrayList) As GroupList
            Return AppFramework.Groups.GetByID(IDs.Cast(Of Guid))
        End Function

        Public Function GetOpportunitiesByID(ByVal IDs As ArrayList) As OpportunityList
            Return AppFramework.Opportunities.GetByID(IDs.Cast(Of Guid))
        End Function

        ''' <summary>
        ''' The tab control of the current view; Nothing for a view without one.
        ''' </summary>
        Public Function GetTabControl() As TabControl
            Return CType(App.CurrentView, Control).Controls.OfType(Of TabControl).FirstOrDefault
        End Function

    End Class

End Namespace
