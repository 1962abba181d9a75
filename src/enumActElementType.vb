''' <summary>
''' Act Element Type
''' </summary>
Public Enum enumActElementType
    ''' <summary>
    ''' Notes is 0 and Documents 8, following declaration order.
    ''' </summary>
    Notes
    Histories
    Activities
    Opportunities
    Contacts
    Groups
    Companies
    SecondaryContacts
    Documents
End Enum
