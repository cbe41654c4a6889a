''' <summary>
''' Reads a dynamic-document response: the document descriptor, a numeric status, URL, file name,
''' inline document text and a string-to-string metadata dictionary. The Email_* properties read
''' that metadata with fallbacks between English and Spanish keys and return "" when nothing
''' matches. When the payload carries an error description, the constructor throws, so callers get
''' an exception instead of an object to inspect.
''' </summary>
Public Class DynamicDocumentResponse
    Inherits HttpResponseBase
    Public DynamicDocument As BelvevanDynamicDocumentDTO
    Public Document As String
    Public Status As DynamicDocumentResponse.DynamicDocumentResponseStatusE
    Public URL As String
    Public FileName As String
    Public Metadata As Dictionary(Of String, String) = New Dictionary(Of String, String)()
    Public DescripcionError As String

#Region "Metadatos comunes al enviar emails (versiones en catalan / cast)"

    ''' <summary>
    ''' Each Email_* getter returns the first non-empty value among its keys, in the listed order.
    ''' For example, with both "email_subject" and "email_asunto" set, the "email_subject" value is
    ''' returned. An empty Metadata gives "".
    ''' </summary>
    Public ReadOnly Property Email_Asunto As String
        Get
            If IsEmpty(Metadata) Then Return ""
            If Metadata.GetM("email_subject").IsNotEmpty Then Return Metadata.GetM("email_subject")
            If Metadata.GetM("email_asunto").IsNotEmpty Then Return Metadata.GetM("email_asunto")
            Return ""
        End Get
    End Property
    Public ReadOnly Property Email_FromName As String
        Get
            If IsEmpty(Metadata) Then Return ""
            If Metadata.GetM("email_from_name").IsNotEmpty Then Return Metadata.GetM("email_from_name")
            Return ""
        End Get
    End Property
    Public ReadOnly Property Email_From As String
        Get
            If IsEmpty(Metadata) Then Return ""
            If Metadata.GetM("email_from").IsNotEmpty Then Return Metadata.GetM("email_from")
            Return ""
        End Get
    End Property
    Public ReadOnly Property Email_ReplyTo As String
        Get
            If IsEmpty(Metadata) Then Return ""
            If Metadata.GetM("email_replyto").IsNotEmpty Then Return Metadata.GetM("email_replyto")
            Return ""
        End Get
    End Property
    Public ReadOnly Property Email_Body As String
        Get
            If IsEmpty(Metadata) Then Return ""
            If Metadata.GetM("email_cuerpo").IsNotEmpty Then Return Metadata.GetM("email_cuerpo")
            If Metadata.GetM("email_body").IsNotEmpty Then Return Metadata.GetM("email_body")
            Return ""
        End Get
    End Property
    ''' <summary>
    ''' The plain "email_to" and "email_para" keys win over the numbered variants and
    ''' "email_destino1", so only one recipient string is ever returned.
    ''' </summary>
    Public ReadOnly Property Email_Destinatario As String
        Get
            If IsEmpty(Metadata) Then Return ""
            If Metadata.GetM("email_to").IsNotEmpty Then Return Metadata.GetM("email_to")
            If Metadata.GetM("email_para").IsNotEmpty Then Return Metadata.GetM("email_para")
            If Metadata.GetM("email_to_1").IsNotEmpty Then Return Metadata.GetM("email_to_1")
            If Metadata.GetM("email_para_1").IsNotEmpty Then Return Metadata.GetM("email_para_1")
            If Metadata.GetM("email_destino1").IsNotEmpty Then Return Metadata.GetM("email_destino1")
            Return ""
        End Get
    End Property
    Public ReadOnly Property Email_Destinatario_Nombre As String
        Get
            If IsEmpty(Metadata) Then Return ""
            If Metadata.GetM("email_to_name").IsNotEmpty Then Return Metadata.GetM("email_to_name")
            If Metadata.GetM("email_para_nombre").IsNotEmpty Then Return Metadata.GetM("email_para_nombre")

            If Metadata.GetM("email_to_name_1").IsNotEmpty Then Return Metadata.GetM("email_to_name_1")
            If Metadata.GetM("email_para_nombre_1").IsNotEmpty Then Return Metadata.GetM("email_para_nombre_1")
            Return ""
        End Get
    End Property
#End Region
    ''' <summary>
    ''' Values arrive as integers in "estado" and map by declared order: 0 is OkContent and 5 is
    ''' AError. Reordering the members changes how received codes are read.
    ''' </summary>
    Public Enum DynamicDocumentResponseStatusE
        OkContent
        OkURL
        OkDownloadURL
        RequiresAsResponse
        RequiresDownload
        AError
    End Enum

    Shared Function FromJson(json As String) As DynamicDocumentResponse
        Return New DynamicDocumentResponse(New HttpResponseGeneric("docdinamico", json, Net.HttpStatusCode.OK, 0))
    End Function

    Public Sub New(Obj As HttpResponseGeneric)
        MyBase.New(Obj)
        Me.DynamicDocument = New Belvevan.BelvevanDynamicDocumentDTO(ReadProperty(Obj.Obj_Respuesta_PN, "docdinamico"))
        ' A missing "estado" becomes 0, which is OkContent.
        Me.Status = ReadINT(Obj.Obj_Respuesta_PN, "estado", 0)
        Me.URL = ReadSTR(Obj.Obj_Respuesta_PN, "url", "")
        Me.FileName = ReadSTR(Obj.Obj_Respuesta_PN, "nombre", "")
        Me.Document = ReadSTR(Obj.Obj_Respuesta_PN, "documento", "")
        Me.DescripcionError = ReadSTR(Obj.Obj_Respuesta_PN, "description", "")

        'Metadatos
        Me.Metadata = ReadDic_StrStr(Obj.Obj_Respuesta_PN, "metadatos")
        ' Metadata is never Nothing after this line, so the Email_* getters and the override below
        ' can call GetM without a null check.
        If Me.Metadata.IsNull Then Me.Metadata = New Dictionary(Of String, String)
        ' The throw comes after the metadata is read but before the attachment-name override, and
        ' the half-built object never reaches the caller.
        If Me.DescripcionError.IsNotEmpty Then
            Throw New Exception(Me.DescripcionError)
        End If
        'Overrides
        If Me.Metadata.GetM("email_attachment_name").IsNotEmpty Then
            Me.FileName = Me.Metadata.GetM("email_attachment_name")
        End If
    End Sub

End Class
