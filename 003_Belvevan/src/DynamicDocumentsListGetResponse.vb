''' <summary>
''' Collects the "docdinamicos" array of the payload into BelvevanDynamicDocumentDTO objects. After
''' reading, it disposes the generic response, so every DTO must be built before that point. The
''' nested DDocumentC maps one document's JSON into fields: title, category, page size and margins
''' in millimetres, output flags, and an optional section and question list.
''' </summary>
Public Class DynamicDocumentsListGetResponse
    Inherits HttpResponseBase
    Public DynamicDocuments As List(Of BelvevanDynamicDocumentDTO) = New List(Of BelvevanDynamicDocumentDTO)()
    Public Sub New(Obj As HttpResponseGeneric)
        MyBase.New(Obj)
        ' Obj is disposed only when the payload is present; a null payload leaves disposal to the
        ' caller.
        If Obj.Obj_Respuesta_PN.EsNulo = False Then
            Dim JSon As Text.Json.JsonElement = ReadProperty(Obj.Obj_Respuesta_PN, "docdinamicos")
            If JSon.IsNotNull Then
                ' The array length is not checked here, so a "docdinamicos" value that is present
                ' but is not an array makes EnumerateArray throw.
                For Each row In JSon.EnumerateArray
                    Me.DynamicDocuments.Add(New Belvevan.BelvevanDynamicDocumentDTO(row))
                Next
            End If
            Obj.Dispose()
        End If
    End Sub

    Public Class DDocumentC
        Public ID As Guid
        Public Name As String
        Public Description As String
        Public Category As String
        Public SubCategory As String
        Public WidthInMillimeters As Decimal
        Public HeightInMillimeters As Decimal
        Public MarginTop As Decimal
        Public MarginRight As Decimal
        Public MarginBottom As Decimal
        Public MarginLeft As Decimal
        Public IsValidEmail As Boolean
        Public IsTicket As Boolean
        Public IsPrint As Boolean
        Public IsRI As Boolean
        Public IsFile As Boolean
        Public FileExtension As String
        Public IsPlainTextFile As Boolean
        Public Questions As Belvevan.BelvevanVariablesListDTO
        Public Sectio As Belvevan.BelvevanSectionDTO
        Public Sub New(JsonObj As Text.Json.JsonElement)
            With Me
                .ID = ReadGuid(JsonObj, "id")
                ' String.Intern lets many documents with the same title, category or extension
                ' share one string instance. Missing values become "".
                .Name = String.Intern(ReadSTR(JsonObj, "titulo", ""))
                .Description = String.Intern(ReadSTR(JsonObj, "descripcion", ""))
                .Category = String.Intern(ReadSTR(JsonObj, "categoria", ""))
                .SubCategory = String.Intern(ReadSTR(JsonObj, "subcategoria", ""))
                ' Any size or margin that is absent defaults to 0 millimetres.
                .WidthInMillimeters = LeerDEC(JsonObj, "anchomm", 0)
                .HeightInMillimeters = LeerDEC(JsonObj, "altomm", 0)
                .MarginTop = LeerDEC(JsonObj, "margen_superiormm", 0)
                .MarginRight = LeerDEC(JsonObj, "margen_derechamm", 0)
                .MarginBottom = LeerDEC(JsonObj, "margen_inferiormm", 0)
                .MarginLeft = LeerDEC(JsonObj, "margen_izquierdamm", 0)
                .IsValidEmail = ReadBool(JsonObj, "validoemail")
                .IsTicket = ReadBool(JsonObj, "esticket")
                .IsPrint = ReadBool(JsonObj, "esimpresion")
                .IsRI = ReadBool(JsonObj, "esri")
                .IsFile = ReadBool(JsonObj, "esarchivo")
                .IsPlainTextFile = ReadBool(JsonObj, "estextoplano")
                .FileExtension = String.Intern(ReadSTR(JsonObj, "esarchivoextension", ""))
                Dim JsonSection As Text.Json.JsonElement = ReadProperty(JsonObj, "seccion")
                Dim JsonQuestions As Text.Json.JsonElement = ReadProperty(JsonObj, "preguntas")
                ' Sectio and Questions stay Nothing when "seccion" or "preguntas" is missing, so
                ' users must check them before use.
                If JsonSection.IsNotNull Then
                    Sectio = New BelvevanSectionDTO(JsonSection)
                End If
                If JsonQuestions.IsNotNull Then
                    Questions = New BelvevanVariablesListDTO(JsonQuestions)
                End If
                JsonSection = Nothing
                JsonQuestions = Nothing
            End With
        End Sub

    End Class
End Class
