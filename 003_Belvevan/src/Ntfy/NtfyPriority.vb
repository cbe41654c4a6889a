' Lists the ntfy message priorities, one to five. No member is zero, so an uninitialized value
' matches none.
Namespace Ntfy
Public Enum NtfyPriority
    Minimum = 1
    Low = 2
    [Default] = 3
    High = 4
    Urgent = 5
End Enum
End Namespace
