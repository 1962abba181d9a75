''' <summary>
''' Identifies contact, group, company and opportunity views and toolbars, plus task, calendar and
''' cockpit entries, with implicit integer values counting up from zero in declared order.
''' </summary>
Public Enum enumNames
    ContactDetailView
    ContactDetailToolBar
    ContactListView
    ContactListToolBar
    GroupDetailView
    GroupDetailToolBar
    GroupListView
    GroupListToolBar
    CompanyDetailView
    CompanyDetailToolBar
    CompanyListView
    CompanyListToolBar
    OpportunityToolBar
    OpportunityListView
    OpportunityDetailView
    TaskView
    TaskToolBar
    CalendarView
    CalendarToolBar
    CockpitToolBar
End Enum
