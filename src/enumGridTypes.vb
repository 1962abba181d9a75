''' <summary>
''' Grid Type Enumeration
''' </summary>
Public Enum enumGridTypes
    ''' <summary>
    ''' Members take implicit integer values from zero in declared order, so
    ''' enumOpportunityHistoryGrid is 0; inserting or reordering members shifts every later value.
    ''' </summary>
    enumOpportunityHistoryGrid
    enumOpportunityNotesGrid
    enumOpportunityActivityGrid
    enumContactOpportunityGrid
    enumContactHistoryGrid
    enumContactNotesGrid
    enumContactActivityGrid
    enumCompanyOpportunityGrid
    enumCompanyHistoryGrid
    enumCompanyNotesGrid
    enumCompanyActivityGrid
    enumGroupOpportunityGrid
    enumGroupHistoryGrid
    enumGroupNotesGrid
    enumGroupActivityGrid
    ''' <summary>
    ''' Fifteen members precede this one, so enumActivityGrid is 15.
    ''' </summary>
    enumActivityGrid
    enumContactListGrid
    enumCompanyListGrid
    enumGroupListGrid
    enumOpportunityListGrid
End Enum
