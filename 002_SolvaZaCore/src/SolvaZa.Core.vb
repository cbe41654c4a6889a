''' <summary>
''' Declares four enumerations of result states, each a plain named value set with default
''' sequential underlying integers.
''' </summary>
Public Enum EstadoVersion
    Encontrada
    NoReconocida
    SinRed
End Enum
Public Enum EstadoDescarga
    Completa
    Incompleta
    SinLista
    Cancelada
End Enum
Public Enum EstadoInstalacion
    YaCanonico
    Relanzado
    NoSePudo
End Enum
Public Enum EstadoArranque
    Arrancado
    Petado
    NoSePudo
End Enum
