''' <summary>
''' Data structure for Licence Key data
''' </summary>
Public Structure LicKeyData

    ''' <summary>
    ''' Dim fields in a Structure are Public; unset strings stay Nothing and integers zero.
    ''' </summary>
    Dim Name1 As String
    Dim Name2 As String
    Dim Name3 As String
    Dim OrgName3 As String
    Dim Key As String
    Dim ProductID As Integer
    Dim Licenses As Integer
    Dim Serial As Integer
    Dim VersionMajor As Integer
    Dim VersionMinor As Integer

End Structure
