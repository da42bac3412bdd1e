''' <summary>
''' Declares two enumerations with explicit consecutive numeric values starting at zero, fixing each
''' member's code.
''' </summary>
Public Enum AttachDBOptions
    EnableBroker = 0
    NewBroker = 1
    ErrorBrokerConversations = 2
    None = 3
    RebuildLog = 4
End Enum

Public Enum RecoverMode
    FullRecover = 0
    LogRecover = 1
    Simple = 2
    NONERecover = 3
End Enum
