' The library's web pieces as a back end wires them (examples/WebExample), through ASP.NET Core's own
' pipeline on a TestServer. The web session signs in against the API stand-in (stubs/Server), which
' test.sh starts and reaches through its proxy (HTTPS_PROXY, SSL_CERT_FILE).

''' <summary>The API stand-in's key (stubs/Server/data/api.belvevan.example/claves.json) and the apps the tests run.</summary>
Public Module Web
    Public Const EndPoint = "https://api.belvevan.example/v2/"
    ''' <summary>
    ''' Each client is built with Guid.Parse(ApiKey), so this must stay a valid GUID string; Secret
    ''' is the value the server accepts for this key.
    ''' </summary>
    Public Const ApiKey = "36f675cc-81e7-4ef5-a8e2-5d940ed90475"
    Public Const Secret = "oficina-secreto-5R8w"

    ''' <summary>An app on a TestServer with the user's web session registered as the example registers it, around <paramref name="client"/>.</summary>
    Public Function SessionApp(client As BelvevanClientC, browser As Navegador) As WebApplication
        ' Services are registered as a back end would register them: one client shared by every
        ' request, and the cookie helper and the user's web session created for each request
        ' scope.
        Dim builder = WebApplication.CreateBuilder()
        builder.WebHost.UseTestServer()
        builder.Services.AddHttpContextAccessor()
        builder.Services.AddSingleton(client)
        ' Navegador is registered as the JS runtime, so every cookie the Cookie service writes
        ' ends up in its lists.
        builder.Services.AddSingleton(Of IJSRuntime)(browser)
        builder.Services.AddScoped(Of ICookie, Cookie)()
        builder.Services.AddScoped(Of BelvevanUserWebSession)()
        Dim app = builder.Build()
        ' The middleware is added before any handler the test adds with Run, so it sees each
        ' request first and can answer without reaching the handler.
        app.UseMiddleware(Of BelvevanWebMiddleware)()
        Return app
    End Function

    ''' <summary>
    ''' The app has to be started before GetTestClient; the client sends its requests in memory to
    ''' the TestServer.
    ''' </summary>
    Public Async Function StartAsync(app As WebApplication) As Task(Of HttpClient)
        Await app.StartAsync()
        Return app.GetTestClient()
    End Function
End Module

''' <summary>The browser's side of Cookie: what its JS writes to document.cookie, by name.</summary>
Public Class Navegador
    Implements IJSRuntime
    ''' <summary>
    ''' Written keeps every cookie string in the order it was written, while Cookies keeps only the
    ''' latest value for each name.
    ''' </summary>
    Public ReadOnly Written As New List(Of String)
    Public ReadOnly Cookies As New Dictionary(Of String, String)

    Public Function InvokeAsync(Of TValue)(identifier As String, args() As Object) As ValueTask(Of TValue) Implements IJSRuntime.InvokeAsync
        ' The overload without a token forwards to the one that takes a token.
        Return InvokeAsync(Of TValue)(identifier, CancellationToken.None, args)
    End Function

    Public Function InvokeAsync(Of TValue)(identifier As String, cancellationToken As CancellationToken, args() As Object) As ValueTask(Of TValue) Implements IJSRuntime.InvokeAsync
        ' Only an eval of the form document.cookie = <JSON string> is accepted; any other call
        ' fails the test at these Asserts.
        Dim code = CStr(args(0))
        Assert.Equal("eval", identifier)
        Assert.StartsWith("document.cookie = ", code)
        ' The right-hand side is a JSON string literal, so deserializing it gives back the raw
        ' cookie text, such as "name=value; expires=...; path=/".
        Dim cookie = Text.Json.JsonSerializer.Deserialize(Of String)(code.Substring("document.cookie = ".Length))
        Written.Add(cookie)
        ' Only the part before the first ';' is the name=value pair; splitting with a count of 2
        ' keeps any '=' in the value, so "a=b=c" gives name a and value "b=c".
        Dim pair = cookie.Split(";"c)(0).Split("="c, 2)
        Cookies(pair(0)) = pair(1)
        ' The result of the eval is not used, so the default of TValue is returned.
        Return ValueTask.FromResult(Of TValue)(Nothing)
    End Function

    ' Not called by Cookie.
    Public Function InvokeConstructorAsync(identifier As String, args() As Object) As ValueTask(Of IJSObjectReference) Implements IJSRuntime.InvokeConstructorAsync
        Throw New NotSupportedException()
    End Function
    Public Function InvokeConstructorAsync(identifier As String, cancellationToken As CancellationToken, args() As Object) As ValueTask(Of IJSObjectReference) Implements IJSRuntime.InvokeConstructorAsync
        Throw New NotSupportedException()
    End Function
    Public Function GetValueAsync(Of TValue)(identifier As String) As ValueTask(Of TValue) Implements IJSRuntime.GetValueAsync
        Throw New NotSupportedException()
    End Function
    Public Function GetValueAsync(Of TValue)(identifier As String, cancellationToken As CancellationToken) As ValueTask(Of TValue) Implements IJSRuntime.GetValueAsync
        Throw New NotSupportedException()
    End Function
    Public Function SetValueAsync(Of TValue)(identifier As String, value As TValue) As ValueTask Implements IJSRuntime.SetValueAsync
        Throw New NotSupportedException()
    End Function
    Public Function SetValueAsync(Of TValue)(identifier As String, value As TValue, cancellationToken As CancellationToken) As ValueTask Implements IJSRuntime.SetValueAsync
        Throw New NotSupportedException()
    End Function
End Class

''' <summary>A slow action that runs one at a time, and one that runs at most once a minute.</summary>
<ApiController>
Public Class InformeController
    Inherits ControllerBase
    ''' <summary>
    ''' Both semaphores start at zero and are Shared, so they outlive each request's controller
    ''' instance: Running tells the test that Generar has started, and Finish holds Generar until
    ''' the test releases it.
    ''' </summary>
    Public Shared ReadOnly Running As New SemaphoreSlim(0), Finish As New SemaphoreSlim(0)

    ''' <summary>
    ''' The test shows that, with no argument, a second call made while the first is still running
    ''' gets 429, and a call after the first has ended gets 200.
    ''' </summary>
    <HttpPost("/informe"), SingleExecutionController>
    Public Async Function Generar() As Task(Of String)
        ' Running is released before the wait so the test knows the first call is inside the
        ' action before it sends the second.
        Running.Release()
        Await Finish.WaitAsync()
        Return "hecho"
    End Function

    ''' <summary>
    ''' With 60 the test shows that a second call made right after the first has finished is still
    ''' refused with 429.
    ''' </summary>
    <HttpPost("/resumen"), SingleExecutionController(60)>
    Public Function Resumir() As String
        Return "hecho"
    End Function
End Class

Public Class WebTests

    <Fact>
    Public Async Function TheCorrelationIdIsTheRequestsOrANewOneAndGoesBackOnTheResponse() As Task
        Dim builder = WebApplication.CreateBuilder()
        builder.WebHost.UseTestServer()
        Dim app = builder.Build()
        app.UseCorrelationId()
        ' The handler writes back the response header, which shows the middleware set it before
        ' the handler ran.
        app.Run(Function(c) c.Response.WriteAsync(c.Response.Headers(CorrelationIdMiddleware.HeaderName)))
        Dim http = Await StartAsync(app)

        Dim given As New HttpRequestMessage(HttpMethod.Get, "/")
        ' A given id is kept as is and returns both in the response header and in the body.
        given.Headers.Add("X-Correlation-Id", "pedido-42")
        Dim r = Await http.SendAsync(given)
        Assert.Equal("pedido-42", r.Headers.GetValues("X-Correlation-Id").Single())
        Assert.Equal("pedido-42", Await r.Content.ReadAsStringAsync())

        Dim blank As New HttpRequestMessage(HttpMethod.Get, "/")
        ' A whitespace-only header is treated like a missing one: both requests get a new id of 16
        ' lowercase hex digits, and the two ids differ.
        blank.Headers.Add("X-Correlation-Id", " ")
        Dim made = {Await http.SendAsync(blank), Await http.GetAsync("/")}.Select(Function(m) m.Headers.GetValues("X-Correlation-Id").Single()).ToArray()
        Assert.All(made, Sub(id) Assert.Matches("^[0-9a-f]{16}$", id))
        Assert.NotEqual(made(0), made(1))
    End Function

    <Fact>
    Public Async Function TheMaintenancePageWhileTheClientIsNotConnectedThenTheRequestGoesOn() As Task
        ' A client created without settings is not connected, so the middleware answers 503 with
        ' the maintenance page instead of running the handler.
        Dim client As New BelvevanClientC()
        Dim app = SessionApp(client, New Navegador())
        app.Run(Function(c) c.Response.WriteAsync("dentro"))
        Dim http = Await StartAsync(app)

        Dim down = Await http.GetAsync("/")
        Assert.Equal(Net.HttpStatusCode.ServiceUnavailable, down.StatusCode)
        Assert.Contains("<h1>Estamos en mantenimiento</h1>", Await down.Content.ReadAsStringAsync())

        ' Once the client has its session settings and a default session is set, the same running
        ' app lets the request through to the handler.
        client.setPlaySession(EndPoint, ApiKey, Secret, "")
        ' DefaultSession is Shared on BelvevanClientC, so the session tests each set a new one
        ' before they run.
        BelvevanClientC.DefaultSession = New BelvevanUserSessionDTO()
        Dim up = Await http.GetAsync("/")
        Assert.Equal(Net.HttpStatusCode.OK, up.StatusCode)
        Assert.Equal("dentro", Await up.Content.ReadAsStringAsync())
    End Function

    <Fact>
    Public Async Function TheWebSessionSignsInThroughTheBrowsersCookieAndIsReadBackFromIt() As Task
        ' This check makes the test fail with a clear message when no API server can be reached
        ' through the proxy.
        Assert.False(String.IsNullOrEmpty(Environment.GetEnvironmentVariable("HTTPS_PROXY")), "No stand-in server: run the tests with test.sh.")
        BelvevanClientC.DefaultSession = New BelvevanUserSessionDTO()
        Dim browser As New Navegador()
        Dim signIn = SessionApp(New BelvevanClientC(New BelvevanClientSettings(EndPoint, Guid.Parse(ApiKey), Secret)), browser)
        signIn.Run(Async Function(c)
                       ' The handler copies the form fields into a SignInModel and writes its
                       ' error messages joined by '|', so an empty body means the sign-in
                       ' succeeded.
                       Dim model As New SignInModel With {.UserEmail = c.Request.Form("email"), .Password = c.Request.Form("password")}
                       Await c.RequestServices.GetRequiredService(Of BelvevanUserWebSession)().SignInAsync(model)
                       Await c.Response.WriteAsync(String.Join("|", model.ResponseErrorMessages))
                   End Function)
        Dim http = Await StartAsync(signIn)
        Dim post = Function(password As String) http.PostAsync("/", New FormUrlEncodedContent(New Dictionary(Of String, String) From {{"email", "ana@oficina.example"}, {"password", password}}))

        ' With a wrong password the error message comes back and no cookie is written.
        Assert.Equal("Usuario o contraseña incorrectos", Await (Await post("Oficina-2023")).Content.ReadAsStringAsync())
        Assert.Empty(browser.Written)
        Assert.Equal("", Await (Await post("Oficina-2024")).Content.ReadAsStringAsync())
        ' The right password writes exactly one cookie: dupsid with a 36-character id, an expiry
        ' in HTTP date form and path /.
        Assert.Matches("^dupsid=[0-9a-f-]{36}; expires=\w{3}, \d\d \w{3} \d{4} [\d:]{8} GMT; path=/$", Assert.Single(browser.Written))

        ' Another back end, whose client has no session cached: the middleware reads it from the API by the cookie.
        Dim reader = SessionApp(New BelvevanClientC(New BelvevanClientSettings(EndPoint, Guid.Parse(ApiKey), Secret)), New Navegador())
        ' The handler reports what the middleware and the scoped session found: whether the user
        ' is logged in, and the user's name.
        reader.Run(Function(c)
                       Dim session = c.RequestServices.GetRequiredService(Of BelvevanUserWebSession)()
                       Return c.Response.WriteAsync($"{session.IsLogged} {session.UserName}")
                   End Function)
        Dim other = Await StartAsync(reader)
        Dim withCookie As New HttpRequestMessage(HttpMethod.Get, "/")
        ' The dupsid value that Navegador kept from the sign-in is sent by hand as a Cookie
        ' header.
        withCookie.Headers.Add("Cookie", "dupsid=" & browser.Cookies("dupsid"))
        Assert.Equal("True Ana Ruiz", Await (Await other.SendAsync(withCookie)).Content.ReadAsStringAsync())
        ' With no cookie the session is anonymous and reports the guest name.
        Assert.Equal("False Invitado", Await other.GetStringAsync("/"))
    End Function

    <Fact>
    Public Async Function ClosingTheSessionSignsTheUserOut() As Task
        Assert.False(String.IsNullOrEmpty(Environment.GetEnvironmentVariable("HTTPS_PROXY")), "No stand-in server: run the tests with test.sh.")
        BelvevanClientC.DefaultSession = New BelvevanUserSessionDTO()
        Dim app = SessionApp(New BelvevanClientC(New BelvevanClientSettings(EndPoint, Guid.Parse(ApiKey), Secret)), New Navegador())
        app.Run(Async Function(c)
                    Dim session = c.RequestServices.GetRequiredService(Of BelvevanUserWebSession)()
                    ' Signing in and closing happen in the same request, so the same scoped
                    ' session is read before and after CloseSession.
                    Await session.SignInAsync(New SignInModel With {.UserEmail = "ana@oficina.example", .Password = "Oficina-2024"})
                    Dim signedIn = session.IsLogged
                    Await session.CloseSession()
                    Await c.Response.WriteAsync($"{signedIn} {session.IsLogged}")
                End Function)
        Dim http = Await StartAsync(app)
        Assert.Equal("True False", Await http.GetStringAsync("/"))
    End Function

    <Fact>
    Public Sub AnUnknownSessionCookieHasNoTwoFactorPending()
        Dim c As New DefaultHttpContext()
        ' The dupsid cookie holds a random GUID that the server never issued.
        c.Request.Headers.Cookie = "dupsid=" & Guid.NewGuid().ToString()
        ' The session is built directly, with Nothing for the cookie helper, and reads the cookie
        ' through the accessor.
        Dim session As New BelvevanUserWebSession(New BelvevanClientC(), Nothing, New HttpContextAccessor() With {.HttpContext = c})
        Assert.False(session.TwoFactorPending)
    End Sub

    <Fact>
    Public Async Function ASecondCallOfASingleExecutionActionIsRefusedWhileTheFirstRuns() As Task
        Dim builder = WebApplication.CreateBuilder()
        builder.WebHost.UseTestServer()
        ' AddApplicationPart adds the test assembly so that InformeController is found by
        ' MapControllers.
        builder.Services.AddControllers().AddApplicationPart(GetType(InformeController).Assembly)
        Dim app = builder.Build()
        app.MapControllers()
        Dim http = Await StartAsync(app)

        ' The first POST is not awaited here; it stays inside Generar until Finish is released.
        Dim first = http.PostAsync("/informe", Nothing)
        ' Waiting on Running, for at most 10 s, makes sure the first call is inside the action
        ' before the second one is sent.
        Assert.True(Await InformeController.Running.WaitAsync(TimeSpan.FromSeconds(10)))
        Assert.Equal(429, CInt((Await http.PostAsync("/informe", Nothing)).StatusCode))
        ' Release(2): one permit lets the first call finish, and the other is left for the call
        ' after it, which must not block.
        InformeController.Finish.Release(2)
        Assert.Equal("hecho", Await (Await first).Content.ReadAsStringAsync())
        Assert.Equal(Net.HttpStatusCode.OK, (Await http.PostAsync("/informe", Nothing)).StatusCode)

        ' /resumen allows one call per 60: the first gets 200 and an immediate second gets 429.
        Assert.Equal(Net.HttpStatusCode.OK, (Await http.PostAsync("/resumen", Nothing)).StatusCode)
        Assert.Equal(429, CInt((Await http.PostAsync("/resumen", Nothing)).StatusCode))
    End Function

    <Fact>
    Public Async Function QueuedWorkRunsInOrderOneAtATimeAndAFailureIsLoggedAndPassed() As Task
        Dim queue As New BackgroundTaskQueue()
        Dim service As New QueuedHostedService(queue)
        Dim done As New List(Of String)
        Dim last As New TaskCompletionSource()
        queue.Enqueue(Async Function(ct)
                          Await Task.Delay(300, ct)
                          done.Add("cola-1")
                      End Function, "cola-1")
        ' This item fails; the run below shows the failure is logged as Error with its message and
        ' the next item still runs.
        queue.Enqueue(Function(ct) Task.FromException(New InvalidOperationException("sin datos")), "cola-2")
        queue.Enqueue(Function(ct)
                          done.Add("cola-3")
                          last.SetResult()
                          Return Task.CompletedTask
                      End Function, "cola-3")
        ' Before the service starts nothing has been taken, so each label counts 1.
        Assert.Equal(New Dictionary(Of String, Integer) From {{"cola-1", 1}, {"cola-2", 1}, {"cola-3", 1}}, queue.ResumenCola())

        Await service.StartAsync(CancellationToken.None)
        ' last completes when the third item runs; the 10 s cap stops a stuck service from hanging
        ' the test.
        Await last.Task.WaitAsync(TimeSpan.FromSeconds(10))
        Await service.StopAsync(CancellationToken.None)
        Assert.Equal({"cola-1", "cola-3"}, done.ToArray())
        Dim log As String()
        ' Log is a shared list, so it is locked while it is copied.
        SyncLock QueuedHostedService.Log
            log = QueuedHostedService.Log.ToArray()
        End SyncLock
        Assert.Equal(3, log.Length)
        ' The Ok lines end in digits after the label, while the Error line ends in the exception's
        ' message.
        Assert.Matches("^\[[\d:]{8}\] \[Ok\] \[cola-1\] - \d+$", log(0))
        Assert.Matches("^\[[\d:]{8}\] \[Error\] \[cola-2\] - sin datos$", log(1))
        Assert.Matches("^\[[\d:]{8}\] \[Ok\] \[cola-3\] - \d+$", log(2))
        ' After all three items have been handed out the queue is empty.
        Assert.Equal(0, queue.Count())
    End Function

    <Fact>
    Public Sub TheCultureComesFromAcceptLanguageOrFromTheOptions()
        Dim request = Function(acceptLanguage As String)
                          Dim c As New DefaultHttpContext()
                          c.Request.Headers.AcceptLanguage = acceptLanguage
                          Return New HttpContextAccessor() With {.HttpContext = c}
                      End Function
        ' Accept-Language weights decide: en-GB at q=0.8 beats fr at q=0.5, and money is then
        ' shown as "£1,234.50".
        Dim english As New CultureService.CultureService(request("fr;q=0.5, en-GB;q=0.8"))
        Assert.Equal(("en-GB", "GB", "£1,234.50"), (english.Culture.Name, english.CountryCode, english.ToStringMoney(1234.5D)))
        ' A neutral "pt" resolves to the specific culture pt-BR, with country BR.
        Dim neutral As New CultureService.CultureService(request("pt"))
        Assert.Equal(("pt-BR", "BR"), (neutral.Culture.Name, neutral.CountryCode))

        ' No header: the options' defaults, es-ES in Madrid's time (23:30 UTC on 4 March is the 5th there).
        Dim defaults As New CultureService.CultureService(request(""))
        ' An empty header falls back to the options' defaults for culture, country and time zone,
        ' so money takes the Spanish form "1.234,50 €".
        Assert.Equal(("es-ES", "ES", "Europe/Madrid"), (defaults.Culture.Name, defaults.CountryCode, defaults.CurrentTimeZone.Id))
        Assert.Equal("1.234,50 €", defaults.ToStringMoney(1234.5D))
        Assert.Equal("5 mar 2020", defaults.ToLocalFriendlyDate(New Date(2020, 3, 4, 23, 30, 0, DateTimeKind.Utc)))

        ' With detection turned off, the "fr" header is ignored and the culture and time zone come
        ' from these options.
        Dim fixedOptions As New CultureService.CultureServiceOptions With {.DetectCultureFromAcceptLanguage = False, .DefaultCulture = "en-US", .IanaTimeZoneId = "America/New_York"}
        Dim fixed As New CultureService.CultureService(request("fr"), fixedOptions)
        Assert.Equal(("en-US", "America/New_York", "$1,234.50"), (fixed.Culture.Name, fixed.CurrentTimeZone.Id, fixed.ToStringMoney(1234.5D)))
    End Sub

End Class
