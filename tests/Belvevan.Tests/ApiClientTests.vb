' The Belvevan API client (BelvevanClientC) and the classes built on it, against the API's stand-in
' (stubs/Server/BelvevanApi.cs, data in stubs/Server/data/api.belvevan.example), which test.sh
' starts and reaches through its proxy (HTTPS_PROXY, SSL_CERT_FILE).
Imports Microsoft.AspNetCore.Http

''' <summary>What the stand-in's data holds that the tests use.</summary>
Public Module Api
    Public Const EndPoint = "https://api.belvevan.example/v2/"
    Public Const ApiKey = "36f675cc-81e7-4ef5-a8e2-5d940ed90475"
    Public Const Secret = "oficina-secreto-5R8w"
    ''' <summary>
    ''' These ids are keys in the server's data, and the rows, counts and messages asserted below
    ''' depend on them. Changing one therefore means changing that data too.
    ''' </summary>
    Public Const InformeFacturas = "57ee05cd-e009-42c7-bebf-f20686734721"
    Public Const SeccionFacturas = "8d116ece-1738-47d9-bd9c-172411e20b8f"
    Public Const Recordatorio = "451abd81-f1d6-4ed6-97f5-e837d70820fe"
    Public Const Factura002 = "6b4cb242-4a23-4596-a217-beaddbc496cb"
    Public Const CafeteriaSol = "a170b338-3926-4059-b28c-105d1fb17c23"
    Public Const AppId = "10a3d6b2-aa05-411a-b271-5945795e8229"
    Public Const AppToken = "myapp-oficina-7f3kQ9"

    ''' <summary>
    ''' The check on HTTPS_PROXY makes a run outside test.sh fail at once with a message that says
    ''' how to run the tests.
    ''' </summary>
    Public Function Client() As BelvevanClientC
        Assert.False(String.IsNullOrEmpty(Environment.GetEnvironmentVariable("HTTPS_PROXY")), "No stand-in server: run the tests with test.sh.")
        Return New BelvevanClientC(New BelvevanClientSettings(EndPoint, Guid.Parse(ApiKey), Secret))
    End Function
End Module

''' <summary>A row of the Facturas report, as a report class made for it holds it.</summary>
Public Class Factura
    Implements IReportRow
    Public Numero As String
    Public Cliente As String
    Public Total As Decimal
    ''' <summary>
    ''' Factura holds nothing that needs interning, so the interface method is left empty.
    ''' </summary>
    Public Sub MakeAllStringIntern() Implements IReportRow.MakeAllStringIntern
    End Sub
End Class

''' <summary>The Facturas report with its columns known by id, as a report class made for it.</summary>
Public Class InformeDeFacturas
    Inherits BelvevanReportBase(Of Factura)

    ''' <summary>
    ''' Maps property names to column ids. Pagada has no field on Factura and is used only to name a
    ''' filter column.
    ''' </summary>
    Private Shared ReadOnly Columnas As New Dictionary(Of String, String) From {
        {"Numero", "9be4bcfc-49b6-4a08-b2e6-cc3ababced20"}, {"Cliente", "5790f82e-c1d3-4cff-aa3a-f4d46b0a18e8"},
        {"Total", "6bf46c69-7d2c-4f82-aeea-cbe226e87555"}, {"Pagada", "13deef86-ab10-41d0-b646-e1f40a097c97"}}

    Public Sub New()
        ID = Guid.Parse(Api.InformeFacturas)
        RequestParams = New ReportRequestParameters(ID.STR, 0)
    End Sub

    Public Overrides ReadOnly Property SectionID As String
        Get
            Return Api.SeccionFacturas
        End Get
    End Property

    Public Overrides Function GetColIDByProperty(prop As String) As String
        ' The dictionary indexer throws KeyNotFoundException for any name other than the four
        ' listed.
        Return Columnas(prop)
    End Function

    Protected Overrides Sub SetDataResponse()
        Rows.Clear()
        For Each r In Response.DataList.GetRows()
            ' Each row is keyed by column id. Total arrives as text and is converted with DEC,
            ' while Numero and Cliente are kept as they come.
            Rows.Add(New Factura With {.Numero = r(GetColIDByProperty("Numero")), .Cliente = r(GetColIDByProperty("Cliente")), .Total = r(GetColIDByProperty("Total")).DEC})
        Next
    End Sub
End Class

Public Class RecordatorioDePago
    Inherits BelvevanDynamicDocumentBase

    Public Sub New()
        Id = Guid.Parse(Api.Recordatorio)
        ' The request parameters carry only the document id; variables are added later through
        ' SetVariableValue.
        RequestParameters = New DynamicDocumentGetRequestParameters(Id.STR)
    End Sub
End Class

''' <summary>Keeps what the web session writes to the browser's cookies.</summary>
Public Class CookiesDePrueba
    Implements ICookie
    Public ReadOnly Values As New Dictionary(Of String, String)
    Public Function SetValue(key As String, value As String, Optional days As Integer? = Nothing) As Task Implements ICookie.SetValue
        ' The days argument is ignored: the test only needs to see which keys the session writes.
        Values(key) = value
        Return Task.CompletedTask
    End Function
    Public Function GetValue(key As String, Optional [def] As String = "") As Task(Of String) Implements ICookie.GetValue
        Return Task.FromResult(Values.GetValueOrDefault(key, [def]))
    End Function
End Class

<Collection("API")>
Public Class ApiClientTests

    <Fact>
    Public Async Function ReadsAReportPageByPageWithAFilterAndAVariable() As Task
        Dim informe As New InformeDeFacturas()
        Dim updates = 0
        AddHandler informe.DataUpdated, Sub() updates += 1
        informe.AddVariable("desde", New DateOnly(2024, 2, 1))
        ' Filters are given by column id, which is why GetColIDByProperty is used for Pagada.
        informe.AddFilter(informe.GetColIDByProperty("Pagada"), "=", True)
        informe.AddOrder("Total", True)
        Dim session = New BelvevanUserSessionDTO("10.0.0.1", "pruebas")
        ' Page 1 with 3 rows per page: the 8 matching rows give ceiling(8 / 3) = 3 pages.
        Await informe.ExecuteQueryAsync(Api.Client(), session, 1, 3)
        Assert.Equal((8, 3, 1), (informe.TotalResults, informe.TotalPages, informe.CurrentPage))
        Dim numeros = informe.Rows.Select(Function(f) f.Numero).ToList()
        ' The next-page call returns False once the last page is loaded. The loop therefore stops
        ' on page 3, which holds 8 − 6 = 2 rows.
        While Await informe.ExecuteQuery_NextPageAsync()
            numeros.AddRange(informe.Rows.Select(Function(f) f.Numero))
        End While
        Assert.Equal({"F-2024-012", "F-2024-009", "F-2024-003", "F-2024-011", "F-2024-008", "F-2024-005", "F-2024-004", "F-2024-007"}, numeros.ToArray())
        Assert.Equal((3, 2, 3), (informe.CurrentPage, informe.Rows.Count, updates))
        Assert.Equal("Talleres Norte", informe.Rows.Last().Cliente)
        Assert.Equal(90D, informe.Rows.Last().Total)
        ' The report keeps the session object it was given, not a copy.
        Assert.Same(session, informe.Session)
    End Function

    <Fact>
    Public Sub ThereIsNoNextPageBeforeAnyQuery()
        ' Before any query there is no client and no page count, so asking for the next page
        ' returns False and sends nothing.
        Assert.False(New InformeDeFacturas().ExecuteQuery_NextPage())
    End Sub

    <Fact>
    Public Async Function PagingPastTheFirstOrTheLastPageIsNotQueried() As Task
        Dim informe As New InformeDeFacturas()
        ' With 20 rows per page, all 12 rows fit on page 1. Both page moves then fall outside the
        ' range and are not sent, so the page and the rows stay as they were.
        Await informe.ExecuteQueryAsync(Api.Client(), New BelvevanUserSessionDTO(), 1, 20)
        Await informe.ExecuteQuery_PreviousPage_Async()
        Assert.Equal((1, 12), (informe.CurrentPage, informe.Rows.Count))
        Await informe.ExecuteQuery_NextPage_Async()
        Assert.Equal((1, 12), (informe.CurrentPage, informe.Rows.Count))
    End Function

    <Fact>
    Public Async Function TheNextPageOfASearchKeepsTheSearch() As Task
        Dim informe As New InformeDeFacturas()
        ' A search for "Sol" with 2 rows per page. The next page must carry the same search, so
        ' TotalResults stays the same and every row still matches.
        Await informe.ExecuteQueryAsync(Api.Client(), New BelvevanUserSessionDTO(), 1, 2, "Sol")
        Dim total = informe.TotalResults
        Await informe.ExecuteQuery_NextPage_Async()
        Assert.Equal((2, total), (informe.CurrentPage, informe.TotalResults))
        Assert.All(informe.Rows, Sub(f) Assert.Contains("Sol", f.Cliente))
    End Function

    <Fact>
    Public Async Function LoadingTheDefaultConfigurationLeavesTheDefaultAsSaved() As Task
        Dim informe As New InformeDeFacturas()
        informe.AddFilter(informe.GetColIDByProperty("Pagada"), "=", True)
        ' The saved default holds only the Pagada filter.
        informe.SaveCurrentConfigurationAsDefault()
        informe.LoadDefaultConfiguration()
        ' This filter is added after the default was loaded, so the next load discards it.
        informe.AddFilter("cliente", "=", Guid.Parse(CafeteriaSol))
        informe.LoadDefaultConfiguration()
        Await informe.ExecuteQueryAsync(Api.Client(), New BelvevanUserSessionDTO(), 1, 20)
        ' 9 paid rows is the Pagada filter alone. The earlier test got 8 because it also set the
        ' desde variable.
        Assert.Equal(9, informe.TotalResults)
    End Function

    <Fact>
    Public Sub ADataListBuiltFromColumnsAndAnArrayGivesItsRows()
        ' The flat array is read row by row using the column count: 2 columns and 4 values give 2
        ' rows.
        Dim lista As New BelvevanReportDataDTO(New List(Of String) From {"Numero", "Cliente"}, {"F-1", "Sol", "F-2", "Norte"})
        Assert.Equal({"Sol", "Norte"}, lista.GetRows().Select(Function(r) r("Cliente")).ToArray())
        ' GetRowsOBJ returns values as objects, hence the CStr.
        Assert.Equal("F-2", CStr(lista.GetRowsOBJ().Last()("Numero")))
    End Sub

    <Fact>
    Public Async Function AnApiErrorIsTheResponsesErrorAndTheReportsAError() As Task
        Dim client = Api.Client()
        Dim missing = Guid.NewGuid().STR
        ' An unknown report id does not throw. The response is not Ok, the server's message is in
        ' Description and also in ErrorNotices, and there is no DataList.
        Dim r = Await client.Report_GetAsync(New ReportRequestParameters(missing, 10))
        Assert.False(r.Ok)
        Assert.Equal("No existe el informe " & missing, r.Description)
        Assert.Contains(r.Description, r.ErrorNotices)
        Assert.Null(r.DataList)

        Dim informe As New InformeDeFacturas()
        informe.AddVariable("moneda", "EUR")
        ' Through the report class, a failed query throws instead. The server's message is kept in
        ' AError and DataAvailable stays False.
        Dim e = Await Assert.ThrowsAsync(Of Exception)(Function() informe.ExecuteQueryAsync(client, New BelvevanUserSessionDTO(), 1))
        Assert.Contains("El informe no tiene la variable moneda", informe.AError)
        Assert.False(informe.DataAvailable)

        ' A server that cannot be reached is a failed response too.
        Dim off As New BelvevanClientC(New BelvevanClientSettings("http://127.0.0.1:1/v2/", Guid.Parse(ApiKey), Secret))
        ' Nothing listens on port 1 of loopback, and the client turns the refused connection into
        ' a failed response rather than an exception.
        Dim down = Await off.RowsGetAsync(Guid.Parse(SeccionFacturas), False, New RowsRequestParameters())
        Assert.False(down.Ok)
        Assert.StartsWith("No se ha podido conectar con el API", down.Description)
    End Function

    <Fact>
    Public Async Function ReadsTheRowsOfASectionWithTheirLines() As Task
        ' Passing True together with IncludeDetailsFields brings each row's lines and the formats
        ' of both main and line fields.
        Dim r = Await Api.Client().RowsGetAsync(Guid.Parse(SeccionFacturas), True, New RowsRequestParameters() With {.IncludeDetailsFields = True})
        Assert.True(r.Ok)
        ' The parameterless request leaves deleted rows out (F-2024-000).
        Assert.Equal(12, r.Rows.Count)
        ' Rows are keyed by the row id in string form.
        Dim factura = r.Rows(Factura002)
        Assert.Equal("F-2024-002", factura.MainRow("numero"))
        Assert.Equal("Cafetería Sol", factura.MainRow("cliente.nombre"))
        Assert.Equal({"Piezas de recambio", "Horas de taller"}, factura.ListRows.Select(Function(l) l("concepto")).ToArray())
        Assert.Equal(FieldFormatE.DEC, factura.MainRowFields("total").Format)
        Assert.Equal(FieldFormatE.INT, factura.ListRowsFields("cantidad").Format)

        ' Asking for a single row with False leaves ListRows as Nothing, not an empty list.
        Dim one = Await Api.Client().RowsGetAsync(Guid.Parse(SeccionFacturas), False, New RowsRequestParameters(Guid.Parse(Factura002)))
        Assert.Null(Assert.Single(one.Rows.Values).ListRows)
        ' A field name containing a semicolon and a space is rejected by the client with
        ' ArgumentException, not returned as a failed response.
        Await Assert.ThrowsAsync(Of ArgumentException)(Function() Api.Client().RowsGetAsync(Guid.Parse(SeccionFacturas), False, New RowsRequestParameters("total; drop", ">", 1)))
    End Function

    <Fact>
    Public Async Function ExecutesADynamicDocumentFromItsVariables() As Task
        Dim documento As New RecordatorioDePago()
        documento.SetVariableValue("factura", Guid.Parse(Factura002))
        documento.SetVariableValue("dias", 7)
        Dim r = Await documento.ExecuteAsync(Api.Client())
        ' ExecuteAsync both returns the response and stores it in Response.
        Assert.Same(r, documento.Response)
        Assert.True(r.Ok)
        Assert.Equal(DynamicDocumentResponse.DynamicDocumentResponseStatusE.OkContent, r.Status)
        Assert.Equal("recordatorio-F-2024-002.txt", r.FileName)
        Assert.Contains("Cafetería Sol", r.Document)
        Assert.Contains("por 225.00 EUR", r.Document)
        Assert.Contains("próximos 7 días", r.Document)
        Assert.Equal("Factura F-2024-002 pendiente de pago", r.Email_Asunto)
        Assert.Equal("sol@cafesol.example", r.Email_Destinatario)
        ' Variables come back in the order they were set.
        Assert.Equal({"factura", "dias"}, r.DynamicDocument.VariableList.Variables.Keys.ToArray())

        Dim sinFactura = Await New RecordatorioDePago().ExecuteAsync(Api.Client())
        Assert.False(sinFactura.Ok)
        ' With no variables set, two notices come back: first the specific missing variable, then
        ' the general one.
        Assert.Equal({"Falta la variable factura", "Faltan variables del documento"}, sinFactura.ErrorNotices.ToArray())
    End Function

    <Fact>
    Public Async Function AFilterByAListOfValuesKeepsTheRowsOfAnyOfThem() As Task
        Dim numeros As New InformeDeFacturas()
        ' AddFilterIn accepts a property name such as Numero or a column key such as cliente. A
        ' row is kept when it matches any one of the listed values.
        numeros.AddFilterIn("Numero", {"F-2024-003", "F-2024-010"})
        ' This overload runs without a session argument.
        Await numeros.ExecuteQueryAsync(Api.Client(), 1, 20)
        Assert.Equal({"F-2024-003", "F-2024-010"}, numeros.Rows.Select(Function(f) f.Numero).ToArray())

        Dim pagadas As New InformeDeFacturas()
        ' The two-client filter combines with the Pagada filter, so a row must be paid and belong
        ' to one of the two clients. The rows are sorted here because the order of the results is
        ' not part of the check.
        pagadas.AddFilterIn("cliente", {Guid.Parse(CafeteriaSol), Guid.Parse("0fd630f1-f29d-4da9-953f-48f1a09f76b5")})
        pagadas.AddFilter(pagadas.GetColIDByProperty("Pagada"), "=", True)
        Await pagadas.ExecuteQueryAsync(Api.Client(), 1, 20)
        Assert.Equal({"F-2024-003", "F-2024-005", "F-2024-008", "F-2024-009", "F-2024-011", "F-2024-012"}, pagadas.Rows.Select(Function(f) f.Numero).OrderBy(Function(n) n).ToArray())
    End Function

    <Fact>
    Public Async Function MyAppClientReportsGoWithItsAppHeaders() As Task
        Dim app = New BelvevanExternalAppSettings(Guid.Parse(AppId), AppToken)
        Dim client As New MyAppClient(app, "oficina-principal", "ana@oficina.example")
        ' Building a MyAppClient makes it BelvevanClientC.DefaultSession, which is shared static
        ' state.
        Assert.Same(client, BelvevanClientC.DefaultSession)
        Dim r = Await client.ExecuteReport(InformeFacturas, New Dictionary(Of String, String) From {{"cliente", CafeteriaSol}}, 0)
        Assert.True(r.Ok, r.Description)
        ' 4 rows of the one client with 5 rows per page.
        Assert.Equal((4, 5), (r.DataList.TotalResults, r.DataList.ResultsPerPage))
        Assert.All(r.DataList.GetRows(), Sub(f) Assert.Equal("Cafetería Sol", f("Cliente")))

        Dim wrongToken As New MyAppClient(New BelvevanExternalAppSettings(Guid.Parse(AppId), "otro-token"), "oficina-principal", "ana@oficina.example")
        ' A wrong app token is refused with 401, and the server's message is carried in
        ' Description.
        Dim refused = Await wrongToken.ExecuteReport(InformeFacturas, QuerySearch:="Sol")
        Assert.Equal((Net.HttpStatusCode.Unauthorized, "Aplicación no autorizada"), (refused.httpResponseGeneric.ResponseCode, refused.Description))
        ' A known app with an unknown user gets the server's message naming that user.
        Dim otherUser = Await New MyAppClient(app, "oficina-principal", "nadie@oficina.example").ExecuteReport(InformeFacturas)
        Assert.Equal("Usuario desconocido: nadie@oficina.example", otherUser.Description)
    End Function

    <Fact>
    Public Async Function MyAppClientTakesAGridsLoadingConfiguration() As Task
        Dim client As New MyAppClient(New BelvevanExternalAppSettings(Guid.Parse(AppId), AppToken), "oficina-principal", "ana@oficina.example")
        ' Sorted by Numero descending, the 12 rows start F-2024-012, F-2024-011, F-2024-010,
        ' F-2024-009. Skipping 2 and taking 2 leaves F-2024-010 and F-2024-009.
        Dim cfg As New LoadDataReportC With {.Top = 2, .Skip = 2, .Sorts = {New OrdenDescriptorC("Numero", OrderModeE.Descendiente)}}
        Dim r = Await client.ExecuteReport(New ReportRequestParameters(InformeFacturas, 0), cfg)
        Assert.Equal({"F-2024-010", "F-2024-009"}, r.DataList.GetRows().Select(Function(f) f("Numero")).ToArray())
    End Function

    <Fact>
    Public Async Function SignsInThroughTheWebSessionAndReadsTheSessionDetails() As Task
        Dim client = Api.Client()
        Dim cookies As New CookiesDePrueba()
        Dim web As New BelvevanUserWebSession(client, cookies, New HttpContextAccessor())
        Dim wrong As New SignInModel With {.UserEmail = "ana@oficina.example", .Password = "Oficina-2023"}
        ' A wrong password leaves the session logged out, puts one message on the model and writes
        ' no dupsid cookie.
        Await web.SignInAsync(wrong)
        Assert.False(web.IsLogged)
        Assert.Equal({"Usuario o contraseña incorrectos"}, wrong.ResponseErrorMessages.ToArray())
        Assert.Equal("", cookies.Values.GetValueOrDefault("dupsid", ""))

        Dim right As New SignInModel With {.UserEmail = "ana@oficina.example", .Password = "Oficina-2024"}
        ' On success the session id is written to the dupsid cookie in STR form, and the session
        ' details are cached on the client that signed in.
        Await web.SignInAsync(right)
        Assert.True(web.IsLogged)
        Assert.Equal("Ana Ruiz", web.UserName)
        Dim id = right.SessionDetails.SessionId
        Assert.Equal(id.STR, cookies.Values("dupsid"))
        Assert.Same(right.SessionDetails, client.Session_GetIfCached(id))

        ' A different client reads the details by id from the server, which shows the session
        ' exists there and not only in the first client's cache.
        Dim details = Await Api.Client().Session_GetDetailsAsync(id, "10.0.0.2", "otro")
        Assert.True(details.Ok)
        Assert.Equal(("ana@oficina.example", "Oficina Principal", EnumLicenciaUsuarioE.Administrador), (details.Details.Email, details.Details.Business.Item2, details.Details.UserType))
        ' An unknown session id gives Nothing here rather than a failed response.
        Dim unknown = Await client.Session_GetDetailsWithCacheCompatibilityAsync(Guid.NewGuid().STR, "", "")
        Assert.Null(unknown)
    End Function

    <Fact>
    Public Async Function TheMiddlewareAnswersMaintenanceWhileTheClientIsNotConnected() As Task
        Dim reached = False
        Dim middleware As New BelvevanWebMiddleware(Function(c)
                                                        reached = True
                                                        Return Task.CompletedTask
                                                    End Function)
        Dim context As New DefaultHttpContext()
        ' A client built without settings counts as not connected, so the middleware answers 503
        ' and never calls the next step.
        Dim offline As New BelvevanClientC()
        Await middleware.InvokeAsync(context, New BelvevanUserWebSession(offline, New CookiesDePrueba(), New HttpContextAccessor()), offline)
        Assert.Equal((503, False), (context.Response.StatusCode, reached))

        Dim client = Api.Client()
        ' DefaultSession is static and another test in this collection replaces it, so this test
        ' sets its own before the call that should pass through.
        BelvevanClientC.DefaultSession = New BelvevanUserSessionDTO()
        Await middleware.InvokeAsync(New DefaultHttpContext(), New BelvevanUserWebSession(client, New CookiesDePrueba(), New HttpContextAccessor()), client)
        Assert.True(reached)
    End Function

End Class
