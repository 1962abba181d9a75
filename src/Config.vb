' Holds three on/off options kept in an INI file and accessed through the Windows ANSI
' profile-string API. ReadConfig first calls ReMap, which picks a per-database copy of the file if
' one exists and otherwise the base file. WriteConfig then writes to whichever file was chosen
' last, or to the base file if nothing has been read yet. The two public helpers read and write
' any key in any named file, apart from that choice.
Imports Act.ACt
Imports System.Runtime.InteropServices

Public Class Config

    ''' <summary>
    ''' Used only to get the current database name when choosing the file.
    ''' </summary>
    Private AM As Act.ACt.ActManager

    Private INIFile As String
    Private BaseINIFile As String

    Sub New(ActManager As Act.Act.ActManager, IniFileName As String)
        AM = ActManager
        INIFile = IniFileName
        BaseINIFile = IniFileName
    End Sub

    Private Sub ReMap()
        Try
            ' Resetting first means a failure below leaves the base file in use, not an older
            ' per-database one.
            INIFile = BaseINIFile
            ' Drops the last four characters, such as ".ini". For example, "cfg.ini" with database
            ' "Sales" becomes "cfg_Sales.ini". A name shorter than four characters throws, and the
            ' base file is kept.
            Dim ms As String = BaseINIFile.Substring(0, BaseINIFile.Length - 4)
            ms = ms & "_" & AM.AppFramework.CurrentDatabase & ".ini"
            If System.IO.File.Exists(ms) Then
                INIFile = ms
            End If
        Catch ex As Exception
        End Try
    End Sub


    Public WithLog As Boolean
    Public ShowCompanyCount As Boolean
    Public ShowGroupCount As Boolean


    Public Sub ReadConfig()
        ReMap()
        ' Only an exact "1" means on. Log defaults to off, and the two counts default to on.
        WithLog = IIf(INIRead("Config", "Log", "0") = "1", True, False)
        ShowCompanyCount = IIf(INIRead("Config", "ShowCompanyCount", "1") = "1", True, False)
        ShowGroupCount = IIf(INIRead("Config", "ShowGroupCount", "1") = "1", True, False)
    End Sub

    Public Sub WriteConfig()
        ' Writes to the file that ReadConfig read, "1" for an option that is on.
        INIWrite("Config", "Log", IIf(WithLog, "1", "0"))
        INIWrite("Config", "ShowCompanyCount", IIf(ShowCompanyCount, "1", "0"))
        INIWrite("Config", "ShowGroupCount", IIf(ShowGroupCount, "1", "0"))
    End Sub


    Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" _
(ByVal lpApplicationName As String, ByVal lpKeyName As String, _
ByVal lpString As String, ByVal lpFileName As String) As Integer
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" _
(ByVal lpApplicationName As String, ByVal lpKeyName As String, _
ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, _
ByVal lpFileName As String) As Integer

    Private Function INIRead(ByVal Section As String, ByVal Title As String, ByVal Standard As String) As String
        Dim StrLen As Integer
        Dim Ret As String
        Ret = Strings.Space(1024)
        ' The API returns the number of characters copied, so values longer than 1023 characters
        ' are cut short. A missing key yields the default.
        StrLen = GetPrivateProfileString(Section, Title, Standard, Ret, 1024, INIFile)
        INIRead = Ret.Substring(0, StrLen)
    End Function

    Private Sub INIWrite(ByVal Section As String, ByVal Title As String, ByVal Value As String)
        WritePrivateProfileString(Section, Title, Value, INIFile)
    End Sub

    Function IniReadString(ByVal Sektion As String, Titel As String, Vorgabe As String, Laenge As Short, Datei As String) As String
        Dim Ret As String
        Dim StrLen As Integer
        Ret = Strings.Space(Laenge + 1)
        ' Der Puffer muss vorher aufgeordert werden, da sonst Unsinn gelesen wird,
        ' Dann steht an Ret ein Strig maximal ohne Terminierung drann
        StrLen = GetPrivateProfileString(Sektion, Titel, Vorgabe, Ret, Laenge, Datei)
        ' Die Rückgabe von StrLen ist die Anzahl der zurueckgelieferten Zeichen

        IniReadString = Ret.Substring(0, StrLen)

    End Function
    Function IniWriteString(ByVal Sektion As String, Titel As String, Inhalt As String, Datei As String) As Integer
        ' Passes on the API result, which is nonzero on success.
        IniWriteString = WritePrivateProfileString(Sektion, Titel, Inhalt, Datei)
    End Function


End Class
