''' <summary>
''' Lists the states of a write operation numbered from zero, with Pending as the default.
''' </summary>
Public Enum WriteOperationStatus
    Pending
    Initialized
    Running
    Failed
    Successful
End Enum
