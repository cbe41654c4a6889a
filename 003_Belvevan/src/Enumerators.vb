' Declares the enumerations shared across the program: field formats and roles, validation
' criteria, filter and sort options, months, environments, languages, license levels, image sizes,
' and the dedicated jobs a field can do in transactions and quotations. Most members carry a
' DescriptionAttribute holding a Spanish label that can be read through reflection, which is why
' System.ComponentModel is imported. Where values are written explicitly, the number identifies a
' member and declaration order does not, so existing numbers must stay as they are. Where values
' are implicit, inserting a member shifts the value of every member after it.
Imports System.ComponentModel

''' <summary>
''' The labels describe ranges relative to zero. By its label, PositivosO0 covers 0 and 5 but not
''' -1, and DiferenteDe0 covers -1 and 5 but not 0. An unassigned variable of this type holds 0,
''' which is CualquierValorNumerico.
''' </summary>
Public Enum EnumCriterioValidacionCampoEE
    <Description("Cualquier valor numérico")> CualquierValorNumerico = 0
    <Description("Mayores que 0")> MayoresQue0 = 1
    <Description("Menores que 0")> MenoresQue0 = 2
    <Description("Positivos o 0")> PositivosO0 = 3
    <Description("Negativos o 0")> NegativosO0 = 4
    <Description("Diferente de 0")> DiferenteDe0 = 5
End Enum

''' <summary>
''' Values follow calendar numbering, so a month number from 1 to 12 converts directly: CType(3,
''' EnumMesE) is Marzo. The value 0 is Indefinido, which is also what an unassigned variable of this
''' type holds.
''' </summary>
Public Enum EnumMesE
    <Description("Indefinido")> Indefinido = 0
    <Description("Enero")> [Enero] = 1
    <Description("Febrero")> Febrero = 2
    <Description("Marzo")> Marzo = 3
    <Description("Abril")> Abril = 4
    <Description("Mayo")> Mayo = 5
    <Description("Junio")> Junio = 6
    <Description("Julio")> Julio = 7
    <Description("Agosto")> Agosto = 8
    <Description("Septiembre")> Septiembre = 9
    <Description("Octubre")> Octubre = 10
    <Description("Noviembre")> Noviembre = 11
    <Description("Diciembre")> Diciembre = 12
End Enum

#Region "-------------------------- FIELDS -----------------------------"


#Region "----------- Fields"

''' <summary>
''' The numbers and labels match FieldFormatE member for member, so a value converts between the two
''' enums by casting its integer. For example, 9 is Relacion here and Guid there. Adding a format to
''' only one of the two breaks this correspondence.
''' </summary>
Public Enum EnumFormatoE
    <Description("Indefinido")> Indefinido = 0
    <Description("Sí/No")> SiNo = 1
    <Description("Entero")> Entero = 2
    <Description("Decimal")> NumericoDecimal = 3
    ''' <summary>
    ''' The value 4 has no member here or in FieldFormatE. Casting 4 to either type gives an unnamed
    ''' value, and Enum.IsDefined reports it as undefined.
    ''' </summary>
    <Description("Texto")> Texto = 5
    <Description("Fecha Y Hora")> FechaYHora = 6
    <Description("Fecha")> Fecha = 7
    <Description("Hora")> Hora = 8
    <Description("Relación")> Relacion = 9
    <Description("Imagen")> Imagen = 10
    <Description("Especial")> Especial = 11
End Enum

''' <summary>
''' No values are given, so Production is 0 and is what an unassigned variable holds. Reordering the
''' members changes which environment that default selects.
''' </summary>
Public Enum [Env]
    Production
    Staging
    Dev
End Enum

''' <summary>
''' Esto define el tipo de dato nativo del field y también cómo se guardará en la BBDD y en el fichero de preferencias.-
''' Los Enumeradores del tipo de dato.
''' </summary>
Public Enum FieldFormatE
    <Description("Indefinido")> Undefined = 0
    <Description("Sí/No")> BOOL = 1
    <Description("Entero")> INT = 2
    <Description("Decimal")> DEC = 3
    <Description("Texto")> STR = 5
    <Description("Fecha Y Hora")> DateAndTime = 6
    ''' <summary>
    ''' The brackets are needed because Date is a Visual Basic keyword.
    ''' </summary>
    <Description("Fecha")> [DATE] = 7
    <Description("Hora")> TIME = 8
    <Description("Relación")> [Guid] = 9
    ''' <summary>
    ''' The value 10 keeps its number and its Imagen label, so an integer 10 still converts to a
    ''' named member.
    ''' </summary>
    <Description("Imagen")> obsolete = 10
    <Description("Especial")> [virtual] = 11
End Enum

''' <summary>
''' The role a field plays on top of its format, as the API sends it ("rol", "rolcampo", "iconorol").
''' 0 is a field with no role; 21 marks times shown with seconds and 140 multiline text edited as
''' HTML, as the field definitions carry them. The unit roles pick the readable form of a number.
''' </summary>
Public Enum RoleFieldE
    Ninguno = 0
    Horas = 1
    Minutos = 2
    Segundos = 3
    Milisegundos = 4
    Byesx = 5
    Megabytesx = 6
    Gigabytex = 7
    ConSegundos = 21
    HTML_Editor = 140
End Enum

#End Region


#Region "---------  Enumeradores para Filters"


''' <summary>
''' Implicit values run in declaration order from Equals = 0 to IsNotEmpty = 11. Appending a new
''' function keeps the existing numbers, but inserting one in the middle renumbers everything after
''' it.
''' </summary>
Public Enum FilterFunctionE
    Equals
    NotEquals
    LessThan
    LessThanOrEqualTo
    GreaterThan
    GreaterThanOrEqualTo
    Contains
    StartsWith
    EndsWith
    DoesNotContain
    IsEmpty
    IsNotEmpty
End Enum

''' <summary>
''' The brackets are needed because And and Or are keywords. And is 0, so an unassigned operator
''' means And.
''' </summary>
Public Enum LogicalOperatorE
    [And]
    [Or]
End Enum

''' <summary>
''' Ascendiente is 0, so it is the sort direction an unassigned variable holds.
''' </summary>
Public Enum OrderModeE
    Ascendiente
    Descendiente
End Enum

#End Region


#End Region

''' <summary>
''' Spanish is 0, so it is the language an unassigned variable holds.
''' </summary>
Public Enum LenguajeE
    Spanish
    English
End Enum

#Region "------ Enumeradores del sistema"

Public Enum EnumLicenciaUsuarioE
    <Description("")> Indefinido = 0
    <Description("Lectura")> Lectura = 1
    <Description("Basico")> Basico = 2
    <Description("Estandar")> Estandar = 3
    <Description("Administrador")> Administrador = 4
End Enum

''' <summary>
''' Implicit values follow declaration order, not pixel height: H300px is 3, H32px is 4 and H1080px
''' is 5. Comparing these values therefore does not order the sizes.
''' </summary>
Public Enum ImageSizeE
    undefinded
    Original
    H100px
    H300px
    H32px
    H1080px
    H720px
End Enum

#End Region


''' <summary>
''' Numbers are explicit and are not in declaration order; the highest is 156. The values 65, 74,
''' 75, 90 to 92, 115 to 117, 121, 132 and 155 have no member. Visual Basic accepts two members with
''' the same number without error, so a new member needs a number checked as unused, such as 157.
''' </summary>
Public Enum DedicatedFunctionalityE
    ''' <summary>
    ''' Generico is 0, so a variable that was never assigned reads as Generico.
    ''' </summary>
    <Description("Ordinaria")> Generico = 0
    <Description("Destinador - Valor Final")> DestinadorValorFinal = 1 ' Y también contiene la línea como Incrustable de sección origen
    <Description("Destinador - Valor Actual")> DestinadorValorActual = 2
    <Description("Destinador - Elemento Relación")> DestinadorElementoRelacion = 3 ' Valor de las líneas que conforman la relación con el origen
    <Description("Incrustable - Registro de Origen")> IncrustableElementoOrigen = 4
    <Description("Incrustable - Sección de Origen")> IncrustableSeccionOrigen = 5
    <Description("Transacción - Importe Principal")> Transaccion_Importe = 6
    <Description("Transacción - Importe Secundario")> Transaccion_ImporteSecundario = 7
    <Description("Transacción - Método de pago")> Transaccion_MetodoDePago = 8
    <Description("Transacción - Estado de Tramitación")> Transaccion_Estado = 9
    <Description("Transacción - Fecha de tramitación")> Transaccion_FechaDeTramitacion = 10
    <Description("Transacción - Empleado tramitado")> Transaccion_EmpleadoTramitacion = 11
    <Description("Transacción - Fecha Vencimiento")> Transaccion_FechaVencimiento = 12
    <Description("Transacción - Total")> Transaccion_Total = 13
    <Description("Transacción - Cheque")> Transaccion_Cheque = 14
    <Description("Transacción - Cheque devolución")> Transaccion_ChequeSecundario = 15
    <Description("Transacción - Fecha local de tramitación")> Transaccion_FechaLocalDeTramitacion = 16
    <Description("Transacción - Entidad Relacionada (Que Cobra)")> Transaccion_EntidadRelacionada_QueCobra = 17
    <Description("Transacción - Entidad Relacionada (Que Paga)")> Transaccion_EntidadRelacionada_QuePaga = 18
    <Description("Transacción - Depósito")> Transaccion_Deposito = 19
    <Description("Transacción - Movimiento interno")> Transaccion_MovimientoInterno = 20
    <Description("Transacción - Movimiento secundario interno")> Transaccion_MovimientoSecundarioInterno = 21
    <Description("Transacción - Movimiento bancario conciliacion")> Transaccion_MovimientoBancario = 22
    <Description("API - ID Externa (Principal)")> API_IdExterna = 23
    <Description("API - Versión Externa")> API_VersionExterna = 24
    <Description("API - ID Externa (Relación)")> API_IdExternaRelacion = 25

    ' FACTURA CLIENTE LISTADOR
    <Description("Cotización - Listador - Factura Relación")> P_FacturaRelacion = 26
    <Description("Cotización - Listador - Saldo aplicado")> P_SaldoAplicado = 27
    <Description("Cotización - Listador - Aplicar recago de equivalencia")> P_AplicarRecargoDeEquivalencia = 28
    <Description("Cotización - Listador - Precios con impuestos incluidos")> P_PreciosConImpuestosIncluidos = 29
    <Description("Cotización - Listador - Descuento Cliente %")> P_DescuentoClientePorciento = 30
    <Description("Cotización - Listador - Descuento tipo de Cliente %")> P_DescuentoTipoEntidadPorciento = 31
    <Description("Cotización - Listador - Descuento V.I.P %")> P_DescuentoVIPPorciento = 32
    <Description("Cotización - Listador - Descuento General %")> P_DescuentoGeneralPorciento = 33
    <Description("Cotización - Listador - Porcentaje de emisión de saldo")> P_PorcentajeDeEmisionDeSaldo = 34
    <Description("Cotización - Listador - Retención")> P_ReferenciaRetencion = 35
    <Description("Cotización - Listador - Impuesto 1")> P_ReferenciaImpuesto1 = 36
    <Description("Cotización - Listador - Impuesto 2")> P_ReferenciaImpuesto2 = 37
    <Description("Cotización - Listador - Impuesto 3")> P_ReferenciaImpuesto3 = 38
    ''' <summary>
    ''' Sums, taxable bases and quotas come in sets numbered 1, 2 and 3 plus an exempt one,
    ''' following the same numbering as P_ReferenciaImpuesto1 to 3. The discount sums repeat that
    ''' pattern for product discounts, general discounts and promotional-balance discounts.
    ''' </summary>
    <Description("Cotización - Listador - Suma 1")> P_Suma1 = 39
    <Description("Cotización - Listador - Suma 2")> P_Suma2 = 40
    <Description("Cotización - Listador - Suma 3")> P_Suma3 = 41
    <Description("Cotización - Listador - Suma exenta")> P_SumaExenta = 42
    <Description("Cotización - Listador - Suma 1 - Descuentos de productos")> P_Suma1_DescuentosDeProductos = 43
    <Description("Cotización - Listador - Suma 2 - Descuentos de productos")> P_Suma2_DescuentosDeProductos = 44
    <Description("Cotización - Listador - Suma 3 - Descuentos de productos")> P_Suma3_DescuentosDeProductos = 45
    <Description("Cotización - Listador - Suma exenta - Descuentos de productos")> P_SumaExenta_DescuentosDeProductos = 46
    <Description("Cotización - Listador - Suma 1 - Descuentos generales")> P_Suma1_DescuentosGenerales = 47
    <Description("Cotización - Listador - Suma 2 - Descuentos generales")> P_Suma2_DescuentosGenerales = 48
    <Description("Cotización - Listador - Suma 3 - Descuentos generales")> P_Suma3_DescuentosGenerales = 49
    <Description("Cotización - Listador - Suma Exenta - Descuentos generales")> P_SumaExenta_DescuentosGenerales = 50
    <Description("Cotización - Listador - Suma 1 - Descuentos por Saldo promocional")> P_Suma1DescuentosporSaldoPromocional = 51
    <Description("Cotización - Listador - Suma 2 - Descuentos por Saldo promocional")> P_Suma2DescuentosporSaldoPromocional = 52
    <Description("Cotización - Listador - Suma 3 - Descuentos por Saldo promocional")> P_Suma3DescuentosporSaldoPromocional = 53
    <Description("Cotización - Listador - Suma Exenta - Descuentos por Saldo promocional")> P_SumaExentaDescuentosporSaldoPromocional = 54
    <Description("Cotización - Listador - Base Imponible 1")> P_BaseImponible1 = 55
    <Description("Cotización - Listador - Base Imponible 2")> P_BaseImponible2 = 56
    <Description("Cotización - Listador - Base Imponible 3")> P_BaseImponible3 = 57
    <Description("Cotización - Listador - Base Imponible Exenta")> P_BaseImponibleExenta = 58
    <Description("Cotización - Listador - Base Imponible 1 - Cuota IVA")> P_BaseImponible1_CuotaIVA = 59
    <Description("Cotización - Listador - Base Imponible 2 - Cuota IVA")> P_BaseImponible2_CuotaIVA = 60
    <Description("Cotización - Listador - Base Imponible 3 - Cuota IVA")> P_BaseImponible3_CuotaIVA = 61
    <Description("Cotización - Listador - Base Imponible 1 - Cuota RE")> P_BaseImponible1_CuotaRE = 62
    <Description("Cotización - Listador - Base Imponible 2 - Cuota RE")> P_BaseImponible2_CuotaRE = 63
    <Description("Cotización - Listador - Base Imponible 3 - Cuota RE")> P_BaseImponible3_CuotaRE = 64
    ''' <summary>
    ''' The value 66 follows 64 and leaves 65 unused. The totals declared below mostly run from 66
    ''' to 73, but P_SumaSinImpuestos, P_SumaConImpuestos and P_TotalDescuentos take 140, 141 and
    ''' 129.
    ''' </summary>
    <Description("Cotización - Listador - Suma")> P_Suma = 66
    <Description("Cotización - Listador - Suma (Sin impuestos)")> P_SumaSinImpuestos = 140
    <Description("Cotización - Listador - Suma (Con impuestos)")> P_SumaConImpuestos = 141
    <Description("Cotización - Listador - Total descuentos")> P_TotalDescuentos = 129
    <Description("Cotización - Listador - Total descuentos (Sin impuestos)")> P_TotalDescuentosSinImpuestos = 67
    <Description("Cotización - Listador - Total descuentos (Con impuestos)")> P_TotalDescuentosConImpuestos = 68
    <Description("Cotización - Listador - Total impuestos")> P_TotalImpuestos = 69
    <Description("Cotización - Listador - Subtotal")> P_Subtotal = 70
    <Description("Cotización - Listador - Total")> P_Total = 71
    <Description("Cotización - Listador - Total retención")> P_TotalRetencion = 72
    <Description("Cotización - Listador - Total saldo emitido")> P_TotalSaldoEmitido = 73
    <Description("Cotización - Listador - Proveedor")> P_Proveedor = 133
    <Description("Cotización - Listador - Tipo de Proveedor")> P_TipoProveedor = 134
    <Description("Cotización - Listador - Cliente")> P_Cliente = 105
    <Description("Cotización - Listador - Tipo de Cliente")> P_TipoDeCliente = 106
    <Description("Cotización - Listador - Suma descuentos Generales")> P_SumaDescuentosGenerales = 138
    <Description("Cotización - Listador - Suma descuentos Productos")> P_SumaDescuentosProducto = 139
    <Description("Cotización - Listador - Suma descuentos Saldo")> P_SumaDescuentoSaldo = 142

    ''' <summary>
    ''' The Sin impuestos and Con impuestos variants of the three discount sums take 118 to 120 and
    ''' 122 to 124, leaving 121 unused. The plain sums above them take 138, 139 and 142.
    ''' </summary>
    <Description("Cotización - Listador - Suma descuentos Generales (Sin impuestos)")> P_SumaDescuentosGeneralesSinImpuestos = 118
    <Description("Cotización - Listador - Suma descuentos Productos (Sin impuestos)")> P_SumaDescuentosProductoSinImpuestos = 119
    <Description("Cotización - Listador - Suma descuentos Saldo (Sin impuestos)")> P_SumaDescuentoSaldoSinImpuestos = 120

    <Description("Cotización - Listador - Suma descuentos Generales (Con impuestos)")> P_SumaDescuentosGeneralesConImpuestos = 122
    <Description("Cotización - Listador - Suma descuentos Productos (Con impuestos)")> P_SumaDescuentosProductoConImpuestos = 123
    <Description("Cotización - Listador - Suma descuentos Saldo (Con impuestos)")> P_SumaDescuentoSaldoConImpuestos = 124

    <Description("Cotización - Listador - Total Suplidos")> P_TotalSuplidos = 128

    ' FACTURA CLIENTE LINEAS

    <Description("Cotización - Lista - Producto")> L_Producto = 76
    <Description("Cotización - Lista - Recurso")> L_Recurso = 77

    ''' <summary>
    ''' Several line values come in three versions, plain, Con impuestos and Sin impuestos, each
    ''' with its own number. For the per-unit price these are 80, 93 and 97.
    ''' </summary>
    <Description("Cotización - Lista - Cantidad (Unidades)")> L_CantidadUnidades = 78
    <Description("Cotización - Lista - Impuestos")> L_ReferenciaImpuestos = 79
    <Description("Cotización - Lista - Precio (Por unidad)")> L_PrecioPorUnidad = 80
    <Description("Cotización - Lista - Descuento fijo (Por unidad)")> L_DescuentoFijoPorUnidad = 81
    <Description("Cotización - Lista - Descuento %")> L_DescuentoPorciento = 82
    <Description("Cotización - Lista - Saldo extra (Por unidad)")> L_SaldoExtraPorUnidad = 83
    <Description("Cotización - Lista - Suma")> L_Suma = 84
    <Description("Cotización - Lista - Total descuentos")> L_TotalDescuentos = 85
    <Description("Cotización - Lista - Total impuestos")> L_TotalImpuestos = 86
    <Description("Cotización - Lista - Importe descuento porcentual (Por unidad)")> L_ImporteDescuentoPorcentualPorUnidad = 87
    <Description("Cotización - Lista - Total Concepto")> L_TotalConcepto = 88
    <Description("Cotización - Lista - Total Concepto (Sin impuestos)")> L_TotalConcepto_SinImpuestos = 131
    <Description("Cotización - Lista - Total Concepto (Con impuestos)")> L_TotalConcepto_ConImpuestos = 135
    <Description("Cotización - Lista - Saldo extra emitido")> L_SaldoExtraEmitido = 89


    ''' <summary>
    ''' The members 93 to 96 are the tax-inclusive versions, and 97 to 100 the tax-exclusive
    ''' versions, of 80, 81, 87 and 84, in that order.
    ''' </summary>
    <Description("Cotización - Lista - Precio (Por unidad) (Con impuestos)")> L_PrecioPorUnidadConImpuestos = 93
    <Description("Cotización - Lista - Descuento fijo (Por unidad) (Con impuestos)")> L_DescuentoFijoPorUnidadConImpuestos = 94
    <Description("Cotización - Lista - Importe descuento porcentual (Por unidad) (Con impuestos)")> L_ImporteDescuentoPorcentualPorUnidadConImpuestos = 95
    <Description("Cotización - Lista - Suma (Con impuestos)")> L_SumaConImpuestos = 96

    <Description("Cotización - Lista - Precio (Por unidad) (Sin impuestos)")> L_PrecioPorUnidadSinImpuestos = 97
    <Description("Cotización - Lista - Descuento fijo (Por unidad) (Sin impuestos)")> L_DescuentoFijoPorUnidadSinImpuestos = 98
    <Description("Cotización - Lista - Importe descuento porcentual (Por unidad) (Sin impuestos)")> L_ImporteDescuentoporcentualPorUnidadSinImpuestos = 99
    <Description("Cotización - Lista - Suma (Sin impuestos)")> L_SumaSinImpuestos = 100

    <Description("Cotización - Lista - Suma descuentos de producto")> L_SumaDescuentosDeProducto = 125
    <Description("Cotización - Lista - Suma descuentos generales")> L_SumaDescuentosGenerales = 126

    <Description("Cotización - Lista - Suma descuentos de producto (Con impuestos)")> L_SumaDescuentosDeProductoConImpuestos = 101
    <Description("Cotización - Lista - Suma descuentos generales (Con impuestos)")> L_SumaDescuentosGeneralesConImpuestos = 102
    <Description("Cotización - Lista - Suma descuentos de producto (Sin impuestos)")> L_SumaDescuentosdeProductoSinImpuestos = 103
    <Description("Cotización - Lista - Suma descuentos generales (Sin impuestos)")> L_SumaDescuentosGeneralesSinImpuestos = 104

    <Description("Cotización - Lista - Total descuentos (Sin impuestos)")> L_TotalDescuentosSinImpuestos = 136
    <Description("Cotización - Lista - Total descuentos (Con impuestos)")> L_TotalDescuentosConImpuestos = 127


    ''' <summary>
    ''' L_Cantidad (107) is a separate member from L_CantidadUnidades (78). The measure members 108
    ''' to 111 relate a quantity in a chosen unit of measure to its base unit, as their labels
    ''' state.
    ''' </summary>
    <Description("Cotización - Lista - Cantidad")> L_Cantidad = 107
    <Description("Cotización - Lista - Medida")> L_ReferenciaMedida = 108
    <Description("Cotización - Lista - Medida (Base)")> L_ReferenciaMedidaBase = 109
    <Description("Cotización - Lista - Cantidad (Medida Base)")> L_CantidadUnidadMedidaBAse = 110
    <Description("Cotización - Lista - Cantidad (Medida Base por unidad)")> L_CantidadMedidaBasePorUnd = 111

    <Description("Cotización - Lista - Precio con impuestos incluidos")> L_PrecioConImpuestosIncluidos = 112
    <Description("Cotización - Lista - Enum tipo fila")> L_TipoFila = 113

    <Description("Cotización - Lista - Descuentos Generales Porciento")> L_DescuentosGeneralesPorCiento = 114
    <Description("Cotización - Lista - Suma descuentos Porciento")> L_SumaDescuentosPorciento = 130

    <Description("Cotización - Lista - Aplica R.E")> L_AplicarRecargoDeEquivalencia = 137


    <Description("Cotización - Lista - Peso por unidad")> L_PesoPorUnidad = 143 ' El peso de 1 und de producto

    <Description("Cotización - Listador - Peso total")> P_PesoTotal = 144 ' el peso absoluto de todos los productos del listador.
    <Description("Cotización - Listador - Moneda extranjera")> P_MonedaExtranjera = 145 ' La que le pone para conocer su contra valor en MonedaExtranjera
    <Description("Cotización - Listador - Cambio moneda extranjera")> P_CambioMonedaExtranjera = 146 ' El tipo de cambio de la Moneda seleccionada para hacer visible el precio en Moneda Extranjera
    <Description("Cotización - Listador - Tipo factura")> P_TipoFactura = 147
    <Description("Cotización - Listador - Total Operación")> P_TotalOperacion = 148
    <Description("Cotización - Listador - Editar manualmente BI")> P_BasesImponiblesManuales = 149

    ''' <summary>
    ''' The members 150 to 154 continue after P_BasesImponiblesManuales (149), and 155 is left
    ''' without a member before P_VersionCalculadoraDeFactura.
    ''' </summary>
    <Description("Cotización - Lista - Precio Mínimo")> L_PrecioMinimo = 150
    <Description("Cotización - Lista - Categoría de venta")> L_CategoriaVenta = 151
    <Description("Cotización - Lista - Categoría de compra")> L_CategoriaCompra = 152
    <Description("Cotización - Lista - Porcentaje deducible IVA")> L_PorcentajeDeducibleIVA = 153
    <Description("Cotización - Lista - Porcentaje deducible IRPF")> L_PorcentajeDeducibleIRP = 154


    <Description("Cotización - Listador - Version calculadora")> P_VersionCalculadoraDeFactura = 156
End Enum
