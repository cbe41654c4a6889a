''' <summary>
''' Lists row kinds, each with a description attribute. Indefinido is zero with an empty
''' description, and the others count up from one.
''' </summary>
Public Enum TipoFilaCotizacionE

    <ComponentModel.Description("")>
    Indefinido = 0

    <ComponentModel.Description("Ordinario")>
    Ordinario = 1

    <ComponentModel.Description("Suplido")>
    Suplido

    <ComponentModel.Description("Descuento")>
    Descuento

    <ComponentModel.Description("Saldo")>
    DtoSaldo

    <ComponentModel.Description("Cupón")>
    Cupon

End Enum
