''' <summary>
''' Path Enumeration
''' </summary>
Public Enum enumPath
    ''' <summary>
    ''' Attachments is 0 and InstallPath 7; reordering shifts every later value.
    ''' </summary>
    Attachments
    Backup
    Layouts
    Queries
    Reports
    Templates
    PAD
    InstallPath
End Enum
