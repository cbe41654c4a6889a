''' <summary>
''' Values are implicit, from Empty = 0 to Overflow = 3, so reordering changes them.
''' </summary>
Public Enum DataFlowChildStatusE
    'Los estados de los pasos de un flujor de datos
    Empty
    UnCompleted
    Completed
    Overflow 'Cuando el registro ha sido procesado por un paso anterior
End Enum
