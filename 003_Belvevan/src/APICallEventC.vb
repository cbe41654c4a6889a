''' <summary>
''' Logs the outcome of API calls and passes it on to in-process subscribers. Each Report overload
''' copies one kind of response into a new APICallEventC, calls SaveSeriLog to write a log entry,
''' and then raises the shared OnApiCalled event, so the entry is written before any subscriber
''' runs. The log entry masks credentials, and its level is chosen by status code. A handler
''' declared here listens to that event and keeps shared counters of successful calls and of failed
''' calls in one-second windows. A separate shared event, WriteOperationExecuted, hands
''' insert/update batches given to TriggerWriteOperationExecuted to its subscribers.
''' </summary>
Public Class BelvevanApiCallLogger

    ''' <summary>
    ''' argumento.
    ''' </summary>
    ''' <param name="data">argumento.</param>
    Public Delegate Sub OnApiCalledEventHandler(data As APICallEventC)

    ''' <summary>
    ''' One call's outcome, filled by a Report overload. DateEvent, SizeResponse, Duration and Type
    ''' are not part of the logged object, so only OnApiCalled subscribers see them.
    ''' </summary>
    Public Class APICallEventC
        Public Property StatusCode As Integer
        ''' <summary>
        ''' amigable
        ''' </summary>
        ''' <returns></returns>
        Public Property Ok As Boolean
        ''' <summary>
        ''' amigable error
        ''' </summary>
        ''' <returns></returns>
        Public Property Description As String

        Public Property DateEvent As Date
        Public Property SizeResponse As Long
        Public Property Duration As Integer

        Public Property Type As String

        Public Property APIEndPoint As String
        Public Property APIFunction As String
        Public Property APISendValues As New Dictionary(Of String, String)

        ' Optional: track the caller
        Public Property UserEmail As String
        Public Property UserName As String
        Public Property UserID As String
        Public Property UserAgent As String
        Public Property UserIP As String
        Public Property CorrelationIDLog As String

        ''' <summary>
        ''' The correlation id is the only value set here. Every other property is assigned by the
        ''' caller after construction.
        ''' </summary>
        Public Sub New(_correlationIDLog As String)
            CorrelationIDLog = _correlationIDLog
        End Sub

        Public Sub SaveSeriLog()


            Using Logs.BeginMeasure("SaveSeriLog")


                ' Masking works on this copy, so the APISendValues that subscribers later receive
                ' keeps its unmasked values.
                Dim loggedValues = New Dictionary(Of String, String)
                ' APISendValues can be replaced by assignment, and the HttpResponseGeneric
                ' overload sets it to r.APIParams. If it is Nothing, the logged dictionary is
                ' simply empty.
                If APISendValues IsNot Nothing Then
                    For Each kv In APISendValues
                        ' The key test is a case-insensitive substring match, so keys such as
                        ' "UserPassword" or "X_BELVEVAN_APIKEY" are masked too. Values are
                        ' never inspected.
                        If kv.Key.Contains("belvevan_apikey", StringComparison.OrdinalIgnoreCase) Then
                            loggedValues.Add(kv.Key, "*****")
                        ElseIf kv.Key.Contains("pass", StringComparison.OrdinalIgnoreCase) OrElse kv.Key.Contains("contraseña", StringComparison.OrdinalIgnoreCase) OrElse kv.Key.Contains("contrasena", StringComparison.OrdinalIgnoreCase) Then
                            loggedValues.Add(kv.Key, "*****")
                        Else
                            loggedValues.Add(kv.Key, kv.Value)
                        End If
                    Next
                End If

                ' Anonymous object passed to the logger. It holds only the endpoint, the function,
                ' the masked parameters, the user data and the status.
                Dim reporte = New With {
                    .APIInfo = New With {.APIEndPoint = APIEndPoint, .APIFunction = APIFunction, .APISendValues = loggedValues},
                    .UserInfo = New With {.UserEmail = UserEmail, .UserName = UserName, .UserID = UserID, .UserAgent = UserAgent, .UserIP = UserIP},
                    .StatusCode = StatusCode,
                    .StatusDescription = Description}

                ' Level by status range: 204 is logged as Debug, 404 and 503 as Error, and 302 or
                ' an unset 0 as Warning.
                Select Case StatusCode
                    Case 200 To 299
                        ' Successful calls
                        Logs.Debug($"API Call Successful: {APIFunction}", reporte)
                    Case 400 To 499
                        ' Client errors
                        Logs.[Error]($"Client Error in API Call: {APIFunction}", reporte)
                    Case 500 To 599
                        ' Server errors
                        Logs.[Error]($"Server Error in API Call: {APIFunction}", reporte)
                    Case Else
                        ' This case should not exist.
                        Logs.Warning($"Unexpected Status Code in API Call: {APIFunction}", reporte)
                End Select

            End Using
        End Sub
    End Class

    ''' <summary>
    ''' Signature for insert/update notifications: the section id and the operations applied to it.
    ''' </summary>
    Public Delegate Sub WriteOperationExecutedEventHandler(sectionId As Guid, ops As IEnumerable(Of WriteOperation))

    ''' <summary>
    ''' el api manda la alerta de los insert/updates que pasaron
    ''' </summary>
    Public Shared Event WriteOperationExecuted As WriteOperationExecutedEventHandler

    ''' <summary>
    ''' invocado desde base, apicall, cuando se manda dicha alerta
    ''' </summary>
    ''' <param name="sectionId"></param>
    ''' <param name="ops"></param>
    Public Shared Sub TriggerWriteOperationExecuted(sectionId As Guid, ops As IEnumerable(Of WriteOperation))
        ' With no subscribers attached, RaiseEvent does nothing.
        RaiseEvent WriteOperationExecuted(sectionId, ops)
    End Sub
    ' Declare event
    Public Shared Event OnApiCalled As OnApiCalledEventHandler

    ''' <summary>
    ''' Cuando el cliente desea apagar el loguin de errores
    ''' </summary>
    Public Shared WebHookLogErrors As String

    ''' <summary>
    ''' Shared counters for the OnApiCalled handler below. ultimoReset starts at Date.MinValue, so
    ''' the first failure always opens a new window.
    ''' </summary>
    Private Shared cantidadOks As Decimal
    Private Shared cantidadErrores As Decimal
    Private Shared ultimoReset As Date

    ''' <summary>
    ''' Runs on every OnApiCalled raise, so once after each Report call. It only updates the shared
    ''' counters.
    ''' </summary>
    Private Shared Sub JalvitoLog_OnApiCalled(data As APICallEventC) Handles Me.OnApiCalled
        If Not data.Ok Then
            ' A new window starts when the last reset is more than one second old. Example:
            ' failures at 0.0, 0.2, 0.4 and 0.6 s count 1 to 4, a fifth at 0.8 s exits early, and
            ' one at 1.1 s resets the count and then counts 1.
            If ultimoReset < Date.UtcNow.AddSeconds(-1) Then


                cantidadErrores = 0
                ultimoReset = Date.UtcNow
            End If

            If cantidadErrores < 4 Then
                cantidadErrores = cantidadErrores + 1
            Else
                Exit Sub 'MaxEventosPorSegundo. TOO_MANY_REQUESTS
            End If
        Else
            cantidadOks = cantidadOks + 1
        End If

    End Sub

    ''' <summary>
    ''' invocado de BelvevanService_APICallLogger
    ''' invocado de BelvevanBase enviando operaciones insert/update
    ''' </summary>
    ''' <param name="r"></param>
    Friend Shared Sub Report(r As WriteOperationResponse)

        ' Endpoint, function, parameters and size are not set on this path, so they are empty in
        ' the log entry. The status code comes from the nested httpResponseGeneric.
        Dim reporte As New APICallEventC(r.CorrelationIDLog) With {
            .Ok = r.Ok,
            .Description = r.Description,
            .DateEvent = DateTime.UtcNow,
            .Duration = r.TiempoTotal,
            .Type = "WriteOperationResponse",
            .StatusCode = r.httpResponseGeneric.ResponseCode
        }

        ' User fields are filled only when a session is attached. UserID also needs
        ' UserSession.User and takes its Item1.
        If r.Session IsNot Nothing Then
            reporte.UserEmail = r.Session.Email.STR()
            reporte.UserName = r.Session.Nombre.STR()
            If r.UserSession.User IsNot Nothing Then
                reporte.UserID = r.UserSession.User.Item1.STR()
            End If
            reporte.UserAgent = r.UserSession.SessionUserAgent
            reporte.UserIP = r.UserSession.SessionIP.STR()
        End If

        reporte.SaveSeriLog()
        ' Raise!
        RaiseEvent OnApiCalled(reporte)
    End Sub

    ''' <summary>
    ''' invocado manualmente, no desde httpresponse mismo
    ''' </summary>
    ''' <param name="r"></param>
    Friend Shared Sub Report(r As HttpResponseGeneric)

        ' This overload copies the most request detail, including endpoint, function, parameters
        ' and response size.
        Dim reporte As New APICallEventC(r.CorrelationIDLog) With {
            .Ok = r.Ok,
            .Description = r.Description,
            .DateEvent = DateTime.UtcNow,
            .Duration = r.Duracion,
            .SizeResponse = r.ResponseSize,
            .Type = "HttpResponseGeneric",
            .APIFunction = r.APIFunction,
            .APISendValues = r.APIParams,
            .StatusCode = r.ResponseCode,
            .APIEndPoint = r.APIEndPoint
        }

        If r.Session IsNot Nothing Then
            reporte.UserEmail = r.Session.Email.STR()
            reporte.UserName = r.Session.Nombre.STR()
            reporte.UserID = r.Session.UserId.STR()
            reporte.UserAgent = r.Session.UserAgent.STR()
            reporte.UserIP = r.Session.IP.STR()
        End If

        reporte.SaveSeriLog()
        ' Raise!
        RaiseEvent OnApiCalled(reporte)
    End Sub

    ''' <summary>
    ''' //Por convención, siempre que haya un error no nulo 
    ''' invocado como base del proxy
    ''' </summary>
    ''' <param name="r"></param>
    Friend Shared Sub Report(r As HttpResponseBytes)

        ' The description is just the numeric code as text, e.g. 404 gives "404".
        Dim reporte As New APICallEventC(r.CorrelationIDLog) With {
            .Ok = r.Ok,
            .Description = r.ResponseCode.ToString(),
            .DateEvent = DateTime.UtcNow,
            .StatusCode = r.ResponseCode,
            .Duration = r.Duracion
        }

        ' Without content, SizeResponse stays 0.
        If r.Content IsNot Nothing Then
            reporte.SizeResponse = r.Content.Length
        End If

        reporte.Type = "HttpResponseBytes"

        reporte.SaveSeriLog()
        ' Raise!
        RaiseEvent OnApiCalled(reporte)
    End Sub
End Class
