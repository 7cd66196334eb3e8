''' <summary>
'''    Kinds of registry changes to be notified about
''' </summary>
<Flags()> _
Public Enum RegChangeNotifyFilter As Integer
    ''' <summary>
    ''' Each value is a separate bit, so filters combine with Or. Key Or Value gives 5.
    ''' </summary>
    Key = 1
    Attribute = 2
    Value = 4
    Security = 8
End Enum
