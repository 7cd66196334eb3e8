''' <summary>
'''    Enumeration of Messages needed by the GUI
''' </summary>
Public Enum StatusType
    ''' <summary>
    ''' Each member has an explicit value, so reordering members leaves every number unchanged.
    ''' </summary>
    WaitLoading = 0
    WaitInternet = 1
    StatusOnly = 2
    ErrorMessage = 3
    InWarranty = 4
    PostWarranty = 5
End Enum
