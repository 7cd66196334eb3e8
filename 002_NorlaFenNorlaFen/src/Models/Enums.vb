' Declares two enumerations whose members are numbered from zero in the order listed.
Namespace Models

Public Enum DiagStatus
    InProgress
    Succeeded
    Failed
End Enum

Public Enum ActionType
    None
    Auto
    AutoWithConsent
    UserAction
End Enum

End Namespace
