Imports System.Collections.Concurrent
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports Belvevan.Models

''' <summary>
''' The client of the Belvevan API. Every call is a POST to the endpoint plus the function's relative
''' path ("report/get", "rows/get", "dynamicdocuments/execute", "session/signin",
''' "session/getdetails") with a JSON body of the request's parameters under their own names, and
''' the headers belvevan_apikey, belvevan_secretkey, dup-user (the email the calls act for, when
''' there is one) and X-Correlation-Id; the default headers are added last and win over these.
''' The reply ({estado, respuesta}) is read by HttpResponseGeneric and the call's response class: an
''' API error is a status other than 200 with the error in estado, and a server that cannot be
''' reached is a local failure (status 400), so neither is thrown. Every call goes to the API call
''' log.
''' </summary>
Public Class BelvevanClientC

    ''' <summary>How long a session read from the API is answered from the cache.</summary>
    Private Shared ReadOnly SessionCacheTime As TimeSpan = TimeSpan.FromMinutes(1)

    Private _endPoint As Uri
    Private _apiKey, _secretKey, _email As String
    Private _defaultHeaders As New Dictionary(Of String, String)
    Private ReadOnly _httpClient As HttpClient = HttpClientFactory.Create()
    Private ReadOnly _sessions As New ConcurrentDictionary(Of Guid, BelvevanUserSessionDTO)

    ''' <summary>Not connected until setPlaySession gives it an endpoint.</summary>
    Public Sub New()
    End Sub

    Public Sub New(settings As BelvevanClientSettings)
        setPlaySession(settings.EndPoint, settings.APIKey.STR, settings.SecretKey, "")
    End Sub

    ''' <summary>
    ''' The session a report runs under when it is given none. Shared: whoever sets it last
    ''' replaces the default for every client.
    ''' </summary>
    Public Shared Property DefaultSession As IUserSession

    ''' <summary>True once setPlaySession has given the client an endpoint.</summary>
    Public ReadOnly Property IsConnected As Boolean
        Get
            Return _endPoint IsNot Nothing
        End Get
    End Property

    Public Sub setDefaultHeaders(headers As Dictionary(Of String, String))
        _defaultHeaders = New Dictionary(Of String, String)(headers)
    End Sub

    ''' <summary>
    ''' Function paths resolve against <paramref name="url"/> as relative URLs, so a path the calls
    ''' must stay under ends with "/". <paramref name="email"/> is the user the calls act for; ""
    ''' leaves them to the key.
    ''' </summary>
    Public Sub setPlaySession(url As String, apiKey As String, secretKey As String, email As String)
        _endPoint = New Uri(url)
        _apiKey = apiKey
        _secretKey = secretKey
        _email = email
    End Sub

    ''' <summary>A filter the API would refuse (FilterCondition.EnsureValid) throws ArgumentException before the call.</summary>
    Public Async Function Report_GetAsync(p As ReportRequestParameters) As Task(Of ReportResponse)
        If p.Expresion IsNot Nothing Then p.Expresion.ForEach(Sub(c) c.EnsureValid(True))
        Return New ReportResponse(Await CallAsync("report/get", JsonSerializer.SerializeToNode(p).AsObject()))
    End Function

    Public Async Function RowsGetAsync(sectionId As Guid, includeList As Boolean, p As RowsRequestParameters) As Task(Of RowsGetResponse)
        If p.Expresion IsNot Nothing Then p.Expresion.ForEach(Sub(a) a.ForEach(Sub(c) c.EnsureValid(False)))
        Dim body = JsonSerializer.SerializeToNode(p).AsObject()
        body("SectionId") = sectionId.STR
        body("IncludeList") = includeList
        Return New RowsGetResponse(Await CallAsync("rows/get", body))
    End Function

    Public Async Function DynamicDocuments_ExecuteAsync(p As DynamicDocumentGetRequestParameters) As Task(Of DynamicDocumentResponse)
        Return New DynamicDocumentResponse(Await CallAsync("dynamicdocuments/execute", JsonSerializer.SerializeToNode(p).AsObject()))
    End Function

    ''' <summary>With <paramref name="cache"/> the signed-in session is kept for the session reads below.</summary>
    Public Async Function Session_SignInAsync(email As String, password As String, userAgent As String, ip As String, cache As Boolean) As Task(Of SessionSignInResponse)
        Dim body As New JsonObject From {{"Email", email}, {"Password", password}, {"UserAgent", userAgent}, {"IP", ip}}
        Dim r = New SessionSignInResponse(Await CallAsync("session/signin", body))
        If cache AndAlso r.SessionDetails IsNot Nothing Then _sessions(r.SessionDetails.SessionId) = r.SessionDetails
        Return r
    End Function

    ''' <summary>Asks the API; the answer replaces the cached session, and a refusal drops it.</summary>
    Public Async Function Session_GetDetailsAsync(sessionId As Guid, ip As String, userAgent As String) As Task(Of Session_GetDetailsResponse)
        Dim body As New JsonObject From {{"SessionId", sessionId.STR}, {"IP", ip}, {"UserAgent", userAgent}}
        Dim r = New Session_GetDetailsResponse(Await CallAsync("session/getdetails", body))
        If r.Ok AndAlso r.Details IsNot Nothing Then
            _sessions(sessionId) = r.Details
        Else
            _sessions.TryRemove(sessionId, Nothing)
        End If
        Return r
    End Function

    ''' <summary>
    ''' The session of a cookie's id: from the cache while it is younger than SessionCacheTime, else
    ''' from the API. Nothing for an id that is no GUID or a session the API refuses.
    ''' </summary>
    Public Async Function Session_GetDetailsWithCacheCompatibilityAsync(sessionId As String, ip As String, userAgent As String) As Task(Of BelvevanUserSessionDTO)
        Dim id = ToGUID(sessionId)
        If id = Guid.Empty Then Return Nothing
        Dim cached = Session_GetIfCached(id)
        If cached IsNot Nothing AndAlso DateTime.UtcNow - cached.LastActivity < SessionCacheTime Then Return cached
        Return (Await Session_GetDetailsAsync(id, ip, userAgent)).Details
    End Function

    ''' <summary>The cached session, whatever its age; Nothing when there is none.</summary>
    Public Function Session_GetIfCached(sessionId As Guid) As BelvevanUserSessionDTO
        Dim session As BelvevanUserSessionDTO = Nothing
        _sessions.TryGetValue(sessionId, session)
        Return session
    End Function

    Private Async Function CallAsync(apiFunction As String, body As JsonObject) As Task(Of HttpResponseGeneric)
        If Not IsConnected Then Throw New InvalidOperationException("The connection is not open.")
        Dim correlationId = Guid.NewGuid().ToString("N").Substring(0, 16)
        Dim headers As New Dictionary(Of String, String) From {
            {"belvevan_apikey", _apiKey}, {"belvevan_secretkey", _secretKey}, {CorrelationIdMiddleware.HeaderName, correlationId}}
        If _email <> "" Then headers("dup-user") = _email
        For Each h In _defaultHeaders
            headers(h.Key) = h.Value
        Next

        Dim clock = Stopwatch.StartNew()
        Dim r As HttpResponseGeneric
        Try
            Using request As New HttpRequestMessage(HttpMethod.Post, New Uri(_endPoint, apiFunction))
                request.Content = New StringContent(body.ToJsonString(), Encoding.UTF8, "application/json")
                For Each h In headers
                    request.Headers.TryAddWithoutValidation(h.Key, h.Value)
                Next
                Using reply = Await _httpClient.SendAsync(request)
                    r = New HttpResponseGeneric(apiFunction, Await reply.Content.ReadAsStringAsync(), reply.StatusCode, CInt(clock.ElapsedMilliseconds))
                End Using
            End Using
        Catch ex As Exception When TypeOf ex Is HttpRequestException OrElse TypeOf ex Is TaskCanceledException
            Dim reason = $"No se ha podido conectar con el API ({ex.Message})"
            r = New HttpResponseGeneric(reason) With {.APIFunction = apiFunction, .Description = reason, .Duracion = CInt(clock.ElapsedMilliseconds)}
        End Try

        r.APIEndPoint = _endPoint.ToString()
        r.CorrelationIDLog = correlationId
        r.APIParams = body.ToDictionary(Function(kv) kv.Key, Function(kv) If(kv.Value Is Nothing, "", If(kv.Value.GetValueKind() = JsonValueKind.String, kv.Value.GetValue(Of String)(), kv.Value.ToJsonString())))
        BelvevanApiCallLogger.Report(r)
        Return r
    End Function

End Class
