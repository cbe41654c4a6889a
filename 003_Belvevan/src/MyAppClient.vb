Imports System.Collections.Generic
Imports System.Net.Http
Imports System.Net.Http.Json
Imports System.Threading.Tasks
Imports Belvevan.Models

''' <summary>
''' Client bound to one tenant keyword and one user email. Every request carries the app token and
''' these identifiers as default headers.
''' </summary>
Public Class MyAppClient
    Inherits BelvevanClientC
    Implements IUserSession

    Private _email As String
    Private _externalApp As BelvevanExternalAppSettings
    Private _authResponse As AuthResponse

    ''' <summary>
    ''' Runs no validation and sets no headers or session, so Email is Nothing until another
    ''' constructor has run.
    ''' </summary>
    Sub New()

    End Sub
    Sub New(belvevanExternalAppSettings As BelvevanExternalAppSettings, authResponse As AuthResponse)
        ' The chained constructor validates the tenant keyword and email taken from authResponse;
        ' authResponse itself must not be Nothing or this line fails before any check.
        Me.New(belvevanExternalAppSettings, authResponse.TenantConnectionKeyword, userEmail:=authResponse.UserEmail)
        ' Stored only after the chained constructor has validated and configured the session.
        _authResponse = authResponse
    End Sub
    Sub New(belvevanExternalAppSettings As BelvevanExternalAppSettings, kwCon As String, userEmail As String)

        ThrowIf_IsNull(belvevanExternalAppSettings, "belvevanExternalAppSettings")
        ThrowIf_IsEmpty(belvevanExternalAppSettings.AppId, "belvevanExternalAppSettings.id")
        ThrowIf_IsEmpty(belvevanExternalAppSettings.AppToken, "belvevanExternalAppSettings.Token")
        ThrowIf_IsEmpty(kwCon, "myAppSecret")
        ' The keyword goes into both a header and the URL path, and only lowercase is accepted.
        ThrowIf_HasUpperCase(kwCon, "myAppSecret")
        ThrowIf_IsNotEmail(userEmail, "userEmail")

        _externalApp = belvevanExternalAppSettings
        _email = userEmail

        Dim headers As New Dictionary(Of String, String)
        ' These four headers are sent with every call, so a user or tenant change needs a new
        ' client.
        headers.Add("Authorization", "Bearer " & belvevanExternalAppSettings.AppToken)
        headers.Add("dup-myappid", belvevanExternalAppSettings.AppId.STR)
        headers.Add("dup-lic", kwCon)
        headers.Add("dup-user", userEmail)


        setDefaultHeaders(headers)
        ' The trailing slash keeps relative request paths under the tenant's path segment.
        setPlaySession($"https://api.myapps.example/myapps/{kwCon}/", "x", "x", userEmail)
        ' The most recently constructed client replaces any earlier default session.
        DefaultSession = Me

    End Sub

    ''' <summary>
    ''' Always Guid.Empty; this session identifies the tenant by keyword, not by id.
    ''' </summary>
    Public ReadOnly Property LicenseId As Guid Implements IUserSession.LicenseId
        Get
            Return Guid.Empty
        End Get
    End Property


    Public ReadOnly Property UserId As Guid Implements IUserSession.UserId
        Get
            Return Guid.Empty
        End Get
    End Property

    Public ReadOnly Property Email As String Implements IUserSession.Email
        Get
            Return _email
        End Get
    End Property
    ''' <summary>
    ''' Returns the email, since no separate display name is held.
    ''' </summary>
    Public ReadOnly Property Nombre As String Implements IUserSession.Nombre
        Get
            Return _email
        End Get
    End Property

    Public ReadOnly Property IP As String Implements IUserSession.IP
        Get

            ' Constant; no client address is captured here.
            Return "1.1"
        End Get
    End Property

    Public ReadOnly Property UserAgent As String Implements IUserSession.UserAgent
        Get
            Return "Belvevan"
        End Get
    End Property

    Public ReadOnly Property TorbetecID As Guid Implements IUserSession.TorbetecID
        Get
            Return Guid.Empty
        End Get
    End Property

    ''' <summary>
    ''' Always True, even after the parameterless constructor.
    ''' </summary>
    Public ReadOnly Property IsLogged As Boolean
        Get
            Return True
        End Get
    End Property


#Region "InformesParaMiembros"

    ''' <summary>
    ''' Ejecuta un informe. Introduciendolo la clase ReportRequestParameters
    ''' </summary>
    ''' <returns>Devuelve si el resultado es el primer bloque de datos o si es el resultado total</returns>
    Public Overloads Async Function ExecuteReport(param As ReportRequestParameters, Optional filter As LoadDataReportC = Nothing) _
        As Task(Of ReportResponse)

        ' Every ExecuteReport overload ends here, so request-level behaviour belongs in
        ' Report_GetAsync.
        param.ApplyLoadingConfiguration(filter)
        Return Await Report_GetAsync(param)


    End Function

    ''' <summary>
    ''' Ejecuta un informe
    ''' </summary>
    ''' <returns>Devuelve si el resultado es el primer bloque de datos o si es el resultado total</returns>
    Public Overloads Async Function ExecuteReport(Id As String, Optional QuerySearch As String = "",
                                    Optional AdvancedFilter As List(Of FilterCondition) = Nothing,
                                    Optional ResultsPerPage As Integer = 0,
                                    Optional order As Dictionary(Of String, Boolean) = Nothing, Optional adminmode As Boolean = False) _
        As Task(Of ReportResponse)
        ' A ResultsPerPage of 0 means the page size defined on the report is used.
        Dim param As New ReportRequestParameters(Id, ResultsPerPage)
        param.QuerySearch = QuerySearch
        param.Order = order
        ' Nothing leaves the report without an advanced filter.
        param.Expresion = AdvancedFilter
        param.AdminMode = adminmode
        Return Await ExecuteReport(param)

    End Function

    ''' <summary>
    ''' Ejecuta un informe
    ''' </summary>
    ''' <returns>Devuelve si el resultado es el primer bloque de datos o si es el resultado total</returns>
    Public Overloads Async Function ExecuteReport(Id As String,
                                                   ByVal var As Dictionary(Of String, String),
                                    Optional ResultsPerPage As Integer = 0, Optional adminmode As Boolean = False) _
       As Task(Of ReportResponse)
        Dim param As New ReportRequestParameters(Id, ResultsPerPage)
        ' Keys are variable names in the report query and values are what is assigned to them.
        param.Variables = var
        param.AdminMode = adminmode

        Return Await ExecuteReport(param)


    End Function

    ''' <summary>
    ''' Ejecuta un informe 
    ''' </summary>
    Public Overloads Async Function ExecuteReport(Id As String,
                                                   ByVal var As Dictionary(Of String, String),
                                                   Optional QuerySearch As String = "",
                                                   Optional AdvancedFilter As List(Of FilterCondition) = Nothing,
                                                   Optional ResultsPerPage As Integer = 0,
                                                   Optional order As Dictionary(Of String, Boolean) = Nothing,
                                                   Optional adminmode As Boolean = False) _
      As Task(Of ReportResponse)
        Dim param As New ReportRequestParameters(Id, ResultsPerPage)
        param.Variables = var
        param.QuerySearch = QuerySearch
        param.Order = order
        param.Expresion = AdvancedFilter
        param.AdminMode = adminmode

        Return Await ExecuteReport(param)

    End Function


    ''' <summary>
    ''' Ejecuta un informe. 
    ''' </summary>
    ''' <param name="Id">Identificador del informe que se quiere ejecutar</param>
    ''' <param name="var">Variables. 
    '''                      La clave es el nombre de la variable en la consulta. 
    '''                      El valor es el valor que se asignara a dicha consulta
    ''' </param>
    ''' <param name="filter">Configuración que se aplicará a la lista de registros</param>
    ''' <param name="AdvancedFilter">Filtros avanzados que se aplicarán a la consulta. </param>
    ''' <param name="ResultsPerPage">Número de elementos que se devolvera. 
    ''' <remarks>Si se especifica 0 el valor se tomara del valor definido del informe</remarks></param>
    ''' <param name="order">Define el order de la consulta
    ''' <remarks>El key es el nombre del campo del order. El valor indicará si el orden es Ascendente(true) o Descendente(false)</remarks>
    ''' </param>
    ''' <param name="adminmode">Indica que el informe se ejecuta en modo administrador</param>
    Public Overloads Async Function ExecuteReport(Id As String,
                                                   ByVal var As Dictionary(Of String, String),
                                                   ByVal QuerySearch As String,
                                                   ByVal filter As LoadDataReportC,
                                                    ByVal AdvancedFilter As List(Of FilterCondition),
                                                   Optional ResultsPerPage As Integer = 0,
                                                   Optional order As Dictionary(Of String, Boolean) = Nothing, Optional adminmode As Boolean = False) _
              As Task(Of ReportResponse)

        ' ToList builds a new list, so later changes to the caller's list do not reach the
        ' request.
        If (AdvancedFilter IsNot Nothing) Then AdvancedFilter = AdvancedFilter.ToList

        Dim param As New ReportRequestParameters(Id, ResultsPerPage)
        param.Variables = var
        param.QuerySearch = QuerySearch
        param.Order = order
        param.Expresion = AdvancedFilter
        param.AdminMode = adminmode
        ' Applied last, so if the loading configuration sets any of the fields above, its values
        ' are the ones sent.
        param.ApplyLoadingConfiguration(filter)


        Return Await ExecuteReport(param)

    End Function

    ''' <summary>
    ''' Ejecuta un informe. 
    ''' </summary>
    ''' <param name="Id">Identificador del informe que se quiere ejecutar</param>
    ''' <param name="var">Variables. 
    '''                      La clave es el nombre de la variable en la consulta. 
    '''                      El valor es el valor que se asignara a dicha consulta
    ''' </param>
    ''' <param name="filter">Configuración que se aplicará a la lista de registros</param>
    ''' <param name="AdvancedFilter">Filtros avanzados que se aplicarán a la consulta. </param>
    ''' <param name="ResultsPerPage">Número de elementos que se devolvera. 
    ''' <remarks>Si se especifica 0 el valor se tomara del valor definido del informe</remarks></param>
    ''' <param name="order">Define el order de la consulta
    ''' <remarks>El key es el nombre del campo del order. El valor indicará si el orden es Ascendente(true) o Descendente(false)</remarks>
    ''' </param>
    ''' <param name="adminmode">Indica que el informe se ejecuta en modo administrador</param>
    Public Overloads Async Function ExecuteReport(Id As String,
                                                   ByVal var As Dictionary(Of String, String),
                                                   ByVal filter As LoadDataReportC,
                                                    Optional ByVal AdvancedFilter As List(Of FilterCondition) = Nothing,
                                                   Optional ResultsPerPage As Integer = 0,
                                                   Optional order As Dictionary(Of String, Boolean) = Nothing, Optional adminmode As Boolean = False) _
              As Task(Of ReportResponse)


        Dim param As New ReportRequestParameters(Id, ResultsPerPage)
        param.Variables = var
        param.Order = order
        param.Expresion = AdvancedFilter
        param.AdminMode = adminmode
        ' Applied after the other fields for the same reason as the overload above.
        param.ApplyLoadingConfiguration(filter)

        Return Await ExecuteReport(param)

    End Function


#End Region


End Class
