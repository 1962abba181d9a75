''' <summary>
''' Act Version Enumeration
''' </summary>
Public Enum enumActVersion
    ''' <summary>
    ''' Values count from German as 0 in declaration order, so reordering changes them.
    ''' </summary>
    German
    US
    Dutch
    French
    Spanish
End Enum
