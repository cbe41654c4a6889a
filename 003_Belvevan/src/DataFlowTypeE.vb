''' <summary>
''' Kinds of data flow, each carrying a Spanish display description attribute; Undefined is zero and
''' value 2 is unused.
''' </summary>
Public Enum DataFlowTypeE

    <ComponentModel.Description("No identificado")>
    Undefined = 0

    <ComponentModel.Description("Tipo a Tipo")>
    ListadorAListador = 1

    <ComponentModel.Description("Lista a Tipo")>
    ListaAListador = 3

    <ComponentModel.Description("Lista a Lista")>
    ListaALista = 4

End Enum
