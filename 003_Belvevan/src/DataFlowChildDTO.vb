Imports System.Text.Json

''' <summary>
''' Clase que almacena la informacion de destinador y para ver el grado de consumo que posee su registro padre en los registros hijos.
''' </summary>
Public Class DataFlowChildDTO

    ''' <summary>
    ''' Indica el Status (Overflow, Incompleted, Completed) del destinador para el registro padre
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property Status() As DataFlowChildStatusE
        Get
            '' Evitar que se malinterprete la información
            Dim _saldo As Decimal = OwnAmount
            Dim _consumido As Decimal = ExternalAmount
            ' When the parent amount is negative, both values are negated so the checks below
            ' still compare used against available. Example: own -100 and used -120 become 100 and
            ' 120, which is Overflow.
            If OwnAmount < 0 Then
                _saldo = _saldo * -1
                _consumido = _consumido * -1
            End If
            ' Order matters. Overflow is checked first, and Empty is checked before Completed,
            ' because 0 and 0 would otherwise count as Completed. With own 0 and used -5, no
            ' earlier branch matches, so the result is UnCompleted.
            If _consumido > _saldo Then Return DataFlowChildStatusE.Overflow
            If (_saldo = 0 And _consumido = 0) = True Then Return DataFlowChildStatusE.Empty
            If _saldo = _consumido Then Return DataFlowChildStatusE.Completed
            Return DataFlowChildStatusE.UnCompleted
        End Get
    End Property

    Private _DataFlow As DataFlowConfigDTO
    ''' <summary>
    ''' Configuracion del destinador correspondiente al registro padre, con este podra tener informacion del plural y singular del destinador, entre otros.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property DataFlow() As DataFlowConfigDTO
        Get
            Return _DataFlow
        End Get
    End Property

    Private _Section As BelvevanSectionDTO
    ''' <summary>
    ''' Configuraro de seccion (destinatario) al cual pertenezcan los registros hijos, a traves de esta variable se podra tener acceso al configurador del hijo.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property Section() As BelvevanSectionDTO
        Get
            Return _Section
        End Get
    End Property

    Private _SingleRelacion As String
    ''' <summary>
    ''' Nombre relacion configurada
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property SingleRelacion() As String
        Get
            Return _SingleRelacion
        End Get
    End Property

    Private _Order As Int32
    Public ReadOnly Property Order() As Int32
        Get
            Return _Order
        End Get
    End Property

    ''' <summary>
    ''' Indica si a nivel de configuracion de la tarjeta del campo relacion esta permitido para la adicion de registros hijos 
    ''' </summary>
    ''' <returns></returns>
    Private _CanAdd As Boolean
    Public ReadOnly Property CanAdd() As Boolean
        Get
            Return _CanAdd
        End Get
    End Property

    Private _RelationCountCount As Int32
    Public ReadOnly Property RelationCountCount() As Int32
        Get
            Return _RelationCountCount
        End Get
    End Property

    'Este campo indica la cantidad del destinador que esta guardado en el registro padre
    'Example: Si tiene un total de 100 USD este le indicara al DataFlow que esta a nivel de datos que su cantidad es de 100 USD
    Private _OwnAmount As Decimal
    ''' <summary>
    ''' Este campo indica la cantidad dispuesta del destinador que posea el registro padre
    ''' </summary>
    ''' <returns>Example: Si tiene un total de 100 USD este le indicara al DataFlow que esta a nivel de datos que su cantidad es de 100 USD</returns>
    Public ReadOnly Property OwnAmount() As Decimal
        Get
            Return _OwnAmount
        End Get
    End Property

    'Este campo indica que porcentaje del padre se ha consumido siempre va a ser entre 0 y 100
    'Example: Si tiene un total de 100 USD y posee registros hijos que poseen un total de 100USD este valor de su campo es 100
    Private _CompletionPercentage As Decimal
    ''' <summary>
    ''' Representa el porcentaje utilizado del DataFlow por parte sus registros hijos 
    ''' </summary>
    ''' <returns>Este campo indica que porcentaje del padre se ha consumido siempre va a ser entre 0 y 100Example: Si tiene un total de 100 USD y posee registros hijos que poseen un total de 100USD este valor de su campo es 100</returns>
    Public ReadOnly Property CompletionPercentage() As Decimal
        Get
            Return _CompletionPercentage
        End Get
    End Property

    'Este campo indica que cuanto del padre se ha consumido
    'Example: Si tiene un total de 100 USD y posee registros hijos que poseen un total de 100 USD este valor de su campo es 100
    Private _ExternalAmount As Decimal
    ''' <summary>
    ''' Indica la porcion del DataFlow en uso por parte de los campos hijos respectivamente.
    ''' </summary>
    ''' <returns>Este campo indica que cuanto del padre se ha consumido Example: Si tiene un total de 100 USD y posee registros hijos que poseen un total de 100 USD este valor de su campo es 100</returns>
    Public ReadOnly Property ExternalAmount() As Decimal
        Get
            Return _ExternalAmount
        End Get
    End Property

    Private _IconUrl As String
    ''' <summary>
    ''' URL del icono del DataFlow (No aplica para la generación de estas)
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property IconUrl() As String
        Get
            Return _IconUrl
        End Get
    End Property

    ''' <summary>
    ''' Url del icono
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property IconoURLSVG As String
        Get
            ' The icon is chosen from keywords in the DataFlow name, ignoring case. The first
            ' matching keyword wins, so a name containing both "pago" and "venta" gets the payment
            ' icon. Without a DataFlow or a matching keyword, the result is an empty string.
            Dim _datoflow = Me.DataFlow
            If _datoflow.IsNotNull Then
                If _datoflow.Name.ContainsIgnoreCase("cobro") Then Return "https://cdn.example/public/destinadorcobro2.svg"
                If _datoflow.Name.ContainsIgnoreCase("pago") Then Return "https://cdn.example/public/destinadorcobro2.svg"
                If _datoflow.Name.ContainsIgnoreCase("entrada") Then Return "https://cdn.example/public/destinadorentradadeinventario.svg"
                If _datoflow.Name.ContainsIgnoreCase("salida") Then Return "https://cdn.example/public/destinadorsalidadeinventario.svg"
                If _datoflow.Name.ContainsIgnoreCase("rectifica") Then Return "https://cdn.example/public/destinadordevolucion.svg"
                If _datoflow.Name.ContainsIgnoreCase("venta") Then Return "https://cdn.example/public/destinadordevolucion.svg"
                If _datoflow.Name.ContainsIgnoreCase("compra") Then Return "https://cdn.example/public/destinadordevolucion.svg"
                If _datoflow.Name.ContainsIgnoreCase("factura") Then Return "https://cdn.example/public/destinadordevolucion.svg"
            End If
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Hace referencia a si tiene algun porcentaje asignado a sus hijos
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property Visible() As Boolean
        Get
            ' True when either amount is nonzero, so a parent with nothing stored and nothing used
            ' is hidden.
            Return Me.ExternalAmount <> 0 OrElse Me.OwnAmount <> 0
        End Get
    End Property

    ' Para comodidad a nivel de UX
    Public ReadOnly Property PendienteVisible() As Decimal
        Get
            ' Remaining amount. Example: own 100 and used 30 give 70. When used exceeds own the
            ' result is negative, for example 100 and 120 give -20.
            Return Me.OwnAmount - Me.ExternalAmount
        End Get
    End Property

    ' Para compatibilidad
    Public ReadOnly Property Porcentaje() As Double
        Get
            ' Both zero checks return 0, and the OwnAmount check avoids a division by zero.
            ' Example: 25 used of 100 gives 25. The result is not limited to 100: 120 used of 100
            ' gives 120.
            If Me.ExternalAmount = 0 Then Return 0
            If Me.OwnAmount = 0 Then Return 0
            Return CDbl((Me.ExternalAmount / Me.OwnAmount) * 100)
        End Get
    End Property

    Private _AddPermission As Boolean
    ''' <summary>
    ''' Hace referencia a si permite agregar registros a traves del sistema de DataFlow
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property AddPermission() As Boolean
        Get
            Return _AddPermission
        End Get
    End Property

    Private _ViewPermission As Boolean
    ''' <summary>
    ''' Hace referencia a si esta configurado para ver los registros hijos a traves del DataFlow
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property ViewPermission() As Boolean
        Get
            Return _ViewPermission
        End Get
    End Property

    Private _AddActive As Boolean
    ''' <summary>
    ''' Es la pieza que se deberia de utilizar para saber si habilitar el agregar a nivel de botones
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property AddActive() As Boolean
        Get
            Return _AddActive
        End Get
    End Property

    Private _ViewActive As Boolean
    ''' <summary>
    ''' No implementado para la segunda version de DataFlow
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property ViewActive() As Boolean
        Get
            Return _ViewActive
        End Get
    End Property

    Public Property AddDic() As Dictionary(Of String, String)

    ''' <summary>
    ''' Created together with the object, so the constructor can add to it directly. It is only
    ''' Nothing after Dispose or after a caller sets it.
    ''' </summary>
    Private _ListStatus As List(Of DataFlowListStatus) = New List(Of DataFlowListStatus)
    Public Property ListStatus() As List(Of DataFlowListStatus)
        Get
            Return _ListStatus
        End Get
        Set(ByVal value As List(Of DataFlowListStatus))
            _ListStatus = value
        End Set
    End Property

    ''' <summary>
    ''' After this call, ListStatus and AddDic are Nothing, so adding to them would fail.
    ''' </summary>
    Friend Sub Dispose()
        Me.ListStatus?.Clear()
        Me.ListStatus = Nothing
        Me.AddDic?.Clear()
        Me.AddDic = Nothing

    End Sub

    ''' <summary>
    ''' DataFlow and Section stay Nothing when their JSON keys are absent or null. Missing amounts
    ''' and flags take the defaults given by the Read helpers.
    ''' </summary>
    Public Sub New(JObject As JsonElement)

        Dim dataFlowJson = JObject.ReadProperty("dataflow")
        Dim _listastatus = JObject.ReadProperty("listaestado")
        Dim _seccion = JObject.ReadProperty("secciondestino")

        If _seccion.IsNotNull Then
            Me._Section = New BelvevanSectionDTO(_seccion)
        End If
        If dataFlowJson.IsNotNull Then
            Me._DataFlow = New DataFlowConfigDTO(dataFlowJson)
        End If
        ' A missing, null or empty "listaestado" array leaves ListStatus empty.
        If _listastatus.IsNotNull AndAlso _listastatus.GetArrayLength > 0 Then
            For Each statusJson In _listastatus.EnumerateArray
                Me.ListStatus.Add(New DataFlowListStatus(statusJson))
            Next
        End If

        ' Interning lets the many DTOs that carry the same text share one string instance.
        Me._SingleRelacion = String.Intern(JObject.ReadSTR("unarelacion", ""))
        Me._Order = JObject.ReadINT("orden", 0)
        Me._CanAdd = JObject.ReadBool("puedeagregar")
        Me._RelationCountCount = JObject.ReadINT("cuentarelaciones", 0)
        Me._OwnAmount = JObject.ReadDec("cantidadpropia")
        Me._CompletionPercentage = JObject.ReadDec("porcentajecompletado")
        Me._ExternalAmount = JObject.ReadDec("cantidadexterna")
        Me._IconUrl = String.Intern(JObject.ReadSTR("iconourl", ""))
        Me._AddPermission = JObject.ReadBool("permisoagregar")
        Me._ViewPermission = JObject.ReadBool("permisover")
        Me._AddActive = JObject.ReadBool("agregaractivo")
        Me._ViewActive = JObject.ReadBool("veractivo")

        Me.AddDic = JObject.ReadDic_StrStr("agregadorellenado")
    End Sub
    Public Class DataFlowListStatus

        Public Legible As String
        Public ListadorId As String  'Clave que se necesita en caso de panel filtro
        Public ListaId As String
        Public Destinables As Decimal
        Public Destinados As Decimal

        Public Sub New(JObject As JsonElement)
            Legible = JObject.ReadSTR("title", "")
            ListadorId = JObject.ReadSTR("listadorid", "")
            ListaId = JObject.ReadSTR("listaid", "")
            ListaId = JObject.ReadSTR("listaid", "")
            Destinables = JObject.ReadDec("destinables")
            Destinados = JObject.ReadDec("destinados")
        End Sub

    End Class
End Class
