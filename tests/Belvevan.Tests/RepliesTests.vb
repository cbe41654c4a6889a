' Reading the API's replies into objects, from samples shaped as the parsers read them:
' {"estado": {avisosok, avisoserror, descripcion}, "respuesta": {...}}.

Public Class RepliesTests

    ''' <summary>
    ''' Wraps a response body in the envelope the parsers expect, with empty success and error lists
    ''' and an empty description, so each test supplies only the part under "respuesta".
    ''' </summary>
    Private Shared Function Reply(respuesta As String) As String
        Return "{""estado"":{""avisosok"":[],""avisoserror"":[],""descripcion"":""""},""respuesta"":" & respuesta & "}"
    End Function

    <Fact>
    Public Sub ReadsTheStatusOfAReply()
        ' A success notice under "avisosok" is exposed as SuccessNotices, and the "respuesta"
        ' object can be read by key, with the number 1 coming back as the text "1".
        Dim ok As New HttpResponseGeneric("ping", "{""estado"":{""avisosok"":[""Guardado""]},""respuesta"":{""x"":1}}", Net.HttpStatusCode.OK, 5)
        Assert.True(ok.Ok)
        Assert.Equal({"Guardado"}, ok.SuccessNotices.ToArray())
        Assert.Equal("1", ok.Obj_Respuesta_PN.ReadSTR("x"))
        ' With a NotFound status, ErrorNotices lists the "avisoserror" entries first and then the
        ' description, so two notices are expected here.
        Dim failed As New HttpResponseGeneric("informe", "{""estado"":{""avisoserror"":[""Sin permiso""],""descripcion"":""No existe""}}", Net.HttpStatusCode.NotFound, 5)
        Assert.False(failed.Ok)
        Assert.Equal({"Sin permiso", "No existe"}, failed.ErrorNotices.ToArray())
        ' A body that does not parse still gives a reply object, whose Description falls back to a
        ' fixed message instead of throwing.
        Dim broken As New HttpResponseGeneric("informe", "{no es json", Net.HttpStatusCode.OK, 5)
        Assert.Equal("No se ha podido procesar la solicitud", broken.Description)
    End Sub

    <Fact>
    Public Sub AnOkReplyThatIsNotJsonIsAFailure()
        ' An OK HTTP status is not enough: a body that is not JSON makes Ok false, and the fixed
        ' message becomes the only error notice.
        Dim broken As New HttpResponseGeneric("informe", "<html>Error</html>", Net.HttpStatusCode.OK, 5)
        Assert.False(broken.Ok)
        Assert.Equal({"No se ha podido procesar la solicitud"}, broken.ErrorNotices.ToArray())
    End Sub

    <Fact>
    Public Sub ConfirmingARegistrationWithoutAReplyLeavesItsFieldsEmpty()
        ' Passing Nothing must not throw; the fields simply stay Nothing.
        Dim r As New SessionConfirmRegistrationResponse(Nothing)
        Assert.Null(r.userId)
    End Sub

    <Fact>
    Public Sub ReadsTheRowsOfASection()
        Dim id1 = "11111111-2222-3333-4444-555555555555"
        ' The key "registros" is written as a placeholder followed by a quote, and Replace turns
        ' it into the quoted key after Reply has wrapped the text. Rows is then keyed by each
        ' record's "id" inside "listador".
        Dim r = RowsGetResponse.FromJson(Reply("{""campos"":[{""keyword"":""Nombre"",""nombrenativo"":""nombre"",""formato"":5,""pestana"":""General"",""x"":10,""ancho"":200}," &
            "{""keyword"":""Activo"",""nombrenativo"":""pr_1"",""formato"":1,""oculta"":true,""pestana"":""General""}]," &
            "Vregistros"":[{""listador"":{""id"":""" & id1 & """,""nombre"":""Ana"",""pr_1"":""1""},""lista"":[{""pr_2"":""x""}],""listador_archivosidengaleria"":[""f1""]," &
            """listador_comentarios"":[{""id"":""" & id1 & """,""texto"":""hola""}]}]}").Replace("Vregistros", """registros"))
        Assert.True(r.Ok)
        Dim row = r.Rows(id1)
        ' MainRow is read by native column name ("nombre"), not by the field keyword.
        Assert.Equal("Ana", row.MainRow("nombre"))
        ' Each entry of "lista" becomes one ListRows dictionary, and gallery file ids and comments
        ' come from their own "listador_" arrays.
        Assert.Equal("x", Assert.Single(row.ListRows)("pr_2"))
        Assert.Equal({"f1"}, row.AnnotationsFilesIdInPublicGallery.ToArray())
        Assert.Single(row.AnnotationsComments)
        ' MainRowFields is keyed by native name, and "formato" 1 is expected to map to BOOL.
        Assert.Equal(FieldFormatE.BOOL, row.MainRowFields("pr_1").Format)
        Dim panels = row.CreateMainRowCPPU()
        ' Both fields land on the "General" tab even though the second is hidden. The width comes
        ' from the visible one only: x 10 plus ancho 200 gives 210.
        Assert.Equal(2, panels.Controls("General").Count)
        ' Only visible fields make the tab's size.
        Assert.Equal(210, panels.TabWidth("General"))
        ' An empty "registros" array gives an empty Rows collection, not Nothing.
        Assert.Empty(RowsGetResponse.FromJson(Reply("{""registros"":[]}")).Rows)
    End Sub

    ''' <summary>
    ''' "valores" is a flat pool of distinct values and "datos" holds indexes into it, four per row,
    ''' one for each entry of "columnas". The second row is 4, 5, 6 and then 3 again, so it reuses
    ''' the first row's "alta" value instead of repeating it.
    ''' </summary>
    Private Const ReportListing As String =
        "{""titulo"":""Clientes"",""seccionid"":""sec-1"",""cantidad"":2,""totalresultados"":2,""pagina"":1,""totalpaginas"":1," &
        """seccion"":{""iconoid"":""ico7""},""indiceiconos"":{},""avisos"":[""parcial""]," &
        """columnas"":[""id"",""nombre"",""estado"",""alta""]," &
        """campos"":{""id"":{""keyword"":""id"",""formato"":9},""nombre"":{""keyword"":""nombre"",""nombrenativo"":""nombre"",""formato"":5,""dato"":""nombre""}," &
        """estado"":{""keyword"":""estado"",""formato"":2,""predefinidos_valores"":[1,2],""predefinidos_textos"":[""Alta"",""Baja""],""predefinidos_iconos"":[""a.png"",""b.png""]}," &
        """alta"":{""keyword"":""alta"",""formato"":6}}," &
        """valores"":[""11111111-2222-3333-4444-555555555555"",""Ana"",""2"",""2024-03-01 10:00:00"",""22222222-2222-3333-4444-555555555555"",""Luis"",""1""]," &
        """datos"":[0,1,2,3,4,5,6,3]}"

    <Fact>
    Public Sub ReadsAReportPageIntoRows()
        Dim r = ReportResponse.FromJson(Reply("{""informe"":{""id"":""r1""},""listado"":" & ReportListing & "}"))
        Assert.NotNull(r.Report)
        Dim data = r.DataList
        Assert.Equal("Clientes", data.Title)
        ' URLIcon is built from the section's "iconoid" with a ".png" suffix under a fixed base,
        ' not from "indiceiconos".
        Assert.Equal("https://assets-cdn.example/public/ico7.png", data.URLIcon)
        Assert.Equal({"parcial"}, data.Notices.ToArray())
        ' ArrayRows holds the eight "datos" indexes, which is two rows of four columns, not a row
        ' count.
        Assert.Equal(8, data.ArrayRows.Length)
        Dim rows = data.GetRows().ToList()
        ' The second row takes "nombre" from index 5 of "valores".
        Assert.Equal("Luis", rows(1)("nombre"))
        ' The typed accessors convert the same cells: "estado" as an integer, "alta" as a Date,
        ' and GetLegible and GetIcon look the value up in the field's "predefinidos" arrays.
        Dim typed = data.GetDynamicsRowsOBJ().Select(Function(x) New With {.Id = x.ID, .Title = x.Title, .Estado = x.GetInt("estado"), .Alta = x.GetDateTime("alta"), .Texto = x.GetLegible("estado"), .Icon = x.GetIcon("estado")}).ToList()
        Assert.Equal("11111111-2222-3333-4444-555555555555", typed(0).Id)
        Assert.Equal("Ana", typed(0).Title)
        Assert.Equal(2, typed(0).Estado)
        Assert.Equal(New Date(2024, 3, 1, 10, 0, 0), typed(0).Alta)
        ' Estado 2 sits at position 1 of predefinidos_valores, so position 1 of the texts and
        ' icons gives "Baja" and "b.png".
        Assert.Equal("Baja", typed(0).Texto)
        Assert.Equal("b.png", typed(0).Icon)
        Assert.Equal("Alta", typed(1).Texto)
        ' Counts the longest value in the column over all rows: the two sample names have three
        ' and four characters, so 4.
        Assert.Equal(4, data.Maximumcharacterspercolumn("nombre"))
        ' A failed reply leaves both parts empty.
        Dim failed = New ReportResponse(New HttpResponseGeneric("informe", "{""estado"":{}}", Net.HttpStatusCode.NotFound, 0))
        ' The reply status is NotFound, so neither Report nor DataList is built and Ok follows the
        ' wrapped reply.
        Assert.Null(failed.DataList)
        Assert.False(failed.Ok)
    End Sub

    <Fact>
    Public Sub AssigningAColumnOfARowReplacesItsValue()
        ' The second constructor argument may be Nothing when only values are needed.
        Dim row As New BelvevanDynamicRowDTO(New Dictionary(Of String, Object) From {{"id", "r1"}, {"nombre", "Ana"}}, Nothing)
        row.Item("nombre") = "Luis"
        ' The Item setter writes into the same store that GetValue reads, replacing the old value
        ' instead of adding a key.
        Assert.Equal(Of Object)("Luis", row.GetValue("nombre"))
    End Sub

    <Fact>
    Public Sub ReadsADynamicDocumentAndItsMail()
        Dim doc = DynamicDocumentResponse.FromJson(Reply("{""estado"":1,""url"":""https://x.example/f.pdf"",""nombre"":""f.pdf""," &
            """docdinamico"":{""id"":""11111111-2222-3333-4444-555555555555"",""titulo"":""Factura"",""seccion"":{""iconoid"":""i""},""preguntas"":[{""keyword"":""anio""},{""keyword"":""mes""}]}," &
            """metadatos"":{""email_para"":""ana@example.com"",""email_asunto"":""Su factura"",""email_attachment_name"":""factura.pdf""}}"))
        ' With "estado" 1 and a "url" present, the expected status is OkURL.
        Assert.Equal(DynamicDocumentResponse.DynamicDocumentResponseStatusE.OkURL, doc.Status)
        ' FileName comes from the mail metadata's attachment name, not from the top-level
        ' "nombre".
        Assert.Equal("factura.pdf", doc.FileName)
        Assert.Equal("ana@example.com", doc.Email_Destinatario)
        Assert.Equal("Su factura", doc.Email_Asunto)
        ' A missing body key in "metadatos" reads as an empty string, not Nothing.
        Assert.Equal("", doc.Email_Body)
        Assert.Equal("Factura", doc.DynamicDocument.Title)
        ' Each "preguntas" entry becomes a variable keyed by its keyword, in the order given.
        Assert.Equal({"anio", "mes"}, doc.DynamicDocument.VariableList.Variables.Keys.ToArray())
        ' A reply carrying only a description and no document is expected to throw a plain
        ' Exception.
        Assert.Throws(Of Exception)(Function() DynamicDocumentResponse.FromJson(Reply("{""description"":""Falta la variable anio""}")))
    End Sub

    <Fact>
    Public Sub ReadsADashboardAndAFieldsHistory()
        Dim d = DashboardResponse.FromJson(Reply("{""id"":""p1"",""nombre"":""Ventas"",""alto"":3,""complementos"":[" &
            "{""id"":""w1"",""nombre"":""Total"",""tipo"":2,""icono"":""11111111-2222-3333-4444-555555555555"",""seccion"":{""iconoid"":""s""},""informe"":{}}]}"))
        Assert.Equal("Ventas", d.Dashboard.Name)
        Dim w = Assert.Single(d.Dashboard.Widgets)
        ' The widget icon URL is built from its "icono" GUID under a different base than report
        ' icons, and "seccion" is read separately into Section.
        Assert.Equal("https://cdn.example/public/11111111-2222-3333-4444-555555555555.png", w.IconoURL)
        ' An empty "informe" object still yields a non-Nothing Report.
        Assert.NotNull(w.Report)
        Assert.Equal("s", w.Section.IconoID)
        ' Change history is read from a bare JSON array under "respuesta".
        Dim h = BelvevanFieldChangeDTOResponse.FromJson(Reply("[{""Campo"":""nombre"",""ValorAntiguo"":""Ana"",""ValorNuevo"":""Ana María"",""Fecha"":""2024-03-01 10:00:00""}]"))
        Dim change = Assert.Single(h.History)
        Assert.Equal("Ana María", change.NewValue)
        Assert.Equal(New Date(2024, 3, 1, 10, 0, 0, DateTimeKind.Utc), change.EditedOn)
        ' "Fecha" is taken as UTC, and the Kind is checked on its own because Date equality
        ' ignores Kind.
        Assert.Equal(DateTimeKind.Utc, change.EditedOn.Kind)
    End Sub

    ''' <summary>
    ''' Builds a one-tab form whose "c1" control takes the given value and "modificado" flag.
    ''' Control "c2" always carries the same stored date-time, so only c1 differs between versions.
    ''' </summary>
    Private Shared Function Form(valor As String, modificado As Boolean) As String
        Return "{""token"":""f1"",""titulo"":""Cliente"",""formularios"":[{""token"":""main"",""id"":""11111111-2222-3333-4444-555555555555"",""eslista"":false,""pestanas"":[{""tokenpestana"":""t1"",""pestana"":""General"",""contenedores"":[],""botones"":[],""controles"":[" &
            "{""token"":""c1"",""id"":""nombre"",""etiqueta"":""Nombre"",""formatonum"":5,""visible"":true,""valor"":""" & valor & """,""valor_txt"":""" & valor & """,""modificado"":" & modificado.ToString().ToLower() & "}," &
            "{""token"":""c2"",""id"":""alta"",""formatonum"":6,""visible"":true,""valor"":""2024-07-01 10:00:00""}]}]}]}"
    End Function

    <Fact>
    Public Sub DetectsChangesBetweenTwoVersionsOfAForm()
        Dim a = New VirtualFormDTO(JsonDocument.Parse(Form("Ana", False)).RootElement, "Europe/Madrid")
        Dim same = New VirtualFormDTO(JsonDocument.Parse(Form("Ana", False)).RootElement, "Europe/Madrid")
        Dim other = New VirtualFormDTO(JsonDocument.Parse(Form("Luis", True)).RootElement, "Europe/Madrid")
        ' Two forms parsed from identical text compare equal, while a different value or flag on
        ' c1 makes them differ.
        Assert.False(a.CompareEsDiferente(same))
        Assert.True(a.CompareEsDiferente(other))
        ' HasChanged reflects the server's "modificado" flag, true only in the second version.
        Assert.False(a.HasChanged())
        Assert.True(other.HasChanged())
        ' A local edit shows in the values, not in the server comparison.
        Dim c1 = a.FindValueByToken("c1")
        c1.Value = "Ana María"
        ' Setting Value marks the control Changed in GetAllValuesSync, yet CompareEsDiferente
        ' still sees no difference from the untouched copy.
        Assert.True(a.GetAllValuesSync().Single(Function(v) v.Token = "c1").Changed)
        Assert.False(a.CompareEsDiferente(same))
        ' Date-times are kept in UTC and shown in the form's zone, and written back the same way.
        Dim alta = a.FindValueByToken("c2")
        ' The stored 10:00 UTC is shown as 12:00, because the form's zone is two hours ahead in
        ' summer.
        Assert.Equal(New Date(2024, 7, 1, 12, 0, 0), alta.Value_DateTimeNullable.Value)
        ' Going the other way, 00:30 local in winter, one hour ahead, is written back as 23:30 UTC
        ' of the previous day.
        Assert.Equal("2024-12-31 23:30:00", alta.WithValue(CType(New Date(2025, 1, 1, 0, 30, 0), Date?)).Value)
    End Sub

    <Fact>
    Public Sub ADateTimeReadAndWrittenBackKeepsIt()
        Dim alta = New VirtualFormDTO(JsonDocument.Parse(Form("Ana", False)).RootElement, "Europe/Madrid").FindValueByToken("c2")
        ' Reading the zone-local value and assigning it back must reconvert to UTC, so the stored
        ' text stays 10:00 and does not shift by the zone offset.
        alta.Value_DateTimeNullable = alta.Value_DateTimeNullable
        Assert.Equal("2024-07-01 10:00:00", alta.Value)
        alta.Value_DateTime = alta.Value_DateTime
        Assert.Equal("2024-07-01 10:00:00", alta.Value)
    End Sub

    <Fact>
    Public Sub ReadsTheOriginOfADataFlowParent()
        Dim parent As New DataFlowParentDTO(JsonDocument.Parse("{""modoauto"":""1"",""origenid"":""o1"",""origennombre"":""Pedido 7""}").RootElement)
        ' Only "origenid" and "origennombre" are checked; "modoauto" is parsed but not asserted.
        Assert.Equal(("o1", "Pedido 7"), (parent.OriginID, parent.OriginName))
    End Sub

End Class
