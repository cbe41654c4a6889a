''' <summary>
''' Declares a two-member enum visible only inside its assembly; Ascendiente is zero and so the
''' default.
''' </summary>
Friend Enum xxxxxxxxxxxxxe
    Ascendiente
    Descendiente
End Enum
