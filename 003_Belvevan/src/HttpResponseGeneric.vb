Imports System.Net
Imports System.Text.Json
Imports System.Text.Json.Serialization
''' <summary>
''' Parses replies shaped as estado (avisosok, avisoserror, descripcion) plus respuesta.
''' Obj_Respuesta_PN points into the parsed document and is only usable until Dispose.
''' </summary>
Public Class HttpResponseGeneric
    Implements IDisposable

    Public APIParams As Dictionary(Of String, String)

    Public APIEndPoint, APIFunction As String

    Public CorrelationIDLog As String

    ''' <summary>
    ''' Indica el tamaño en bytes de la Respuesta
    ''' </summary>
    Public ResponseSize As Integer

    ''' <summary>
    ''' Contiene las ID de sesión
    ''' </summary>
    Public Session As IUserSession

    ''' <summary>
    ''' Indica si ha funcionado correctamente la llamada a la API
    ''' </summary>
    Public ReadOnly Property Ok As Boolean
        Get
            Return ResponseCode = HttpStatusCode.OK
        End Get
    End Property


    ''' <summary>
    ''' Almacena el resultado Ok
    ''' </summary>
    Public SuccessNotices As New List(Of String)

    ''' <summary>
    ''' Contiene los avisos que puede devolver la API
    ''' </summary>
    Public ErrorNotices As New List(Of String)

    Public ResponseCode As HttpStatusCode

    Public Description As String

    Public Duracion As Integer

    ''' <summary>
    ''' Almacena el JSON con la Respuesta
    ''' </summary>
    Public Obj_Respuesta_PN As JsonElement

    ''' <summary>
    ''' Almacena el JSON Original
    ''' </summary>
    Public Obj_RespuestaOriginal_PN As JsonDocument
    Private muygrande As Boolean
    ''' <summary>
    ''' Builds a local failure with no server reply: status 400 and the reason as the only error
    ''' notice.
    ''' </summary>
    Public Sub New(_MotivoError As String)
        ResponseCode = HttpStatusCode.BadRequest
        ErrorNotices.Add(_MotivoError)
    End Sub

    Public Sub New(_APIFunction As String, _JSON As String, code As HttpStatusCode, _duracion As Integer)
        APIFunction = _APIFunction
        ' The session is captured when the reply is built, not when it is read.
        Session = BelvevanContext.CurrentSession
        ResponseCode = code
        Duracion = _duracion
        ' An empty body leaves ResponseSize at 0 and no document, so Dispose has nothing to free.
        If _JSON = "" Then
            Description = "No se ha podido procesar."
            Return
        End If
        ' Counts string characters, not bytes.
        ResponseSize = _JSON.Length
        Try
            ' Above 10 * 1024 * 1024 = 10,485,760 characters, Dispose forces garbage collection.
            If _JSON.Length > 10 * 1024 * 1024 Then muygrande = True

            Obj_RespuestaOriginal_PN = JsonDocument.Parse(_JSON)
            Dim Estado As JsonElement = Obj_RespuestaOriginal_PN.RootElement.ReadProperty("estado")
            Obj_Respuesta_PN = Obj_RespuestaOriginal_PN.RootElement.ReadProperty("respuesta")

            SuccessNotices = Estado.ReadListSTR("avisosok")
            ErrorNotices = Estado.ReadListSTR("avisoserror")
            Description = Estado.ReadSTR("descripcion", "")


            ' For non-200 replies a non-empty description is also added to the error notices, so
            ' the same text may appear twice.
            If Not Ok Then
                If ErrorNotices Is Nothing Then ErrorNotices = New List(Of String)
                If Description <> "" Then ErrorNotices.Add(Description)
            End If
            Estado = Nothing

        Catch ex As Exception
            ' A 200 reply that fails to parse becomes a 502 (an invalid reply from the server), so
            ' Ok is False; any other status passed in is kept.
            If Ok Then ResponseCode = HttpStatusCode.BadGateway
            Description = "No se ha podido procesar la solicitud"
            ErrorNotices.Add(Description)
        End Try


    End Sub

    Private disposedValue As Boolean

    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Cleanup errors are skipped, so Dispose never throws.
        On Error Resume Next
        If Not disposedValue Then
            If disposing Then
                'Tratar elementos gestionados (objetos)
                If Obj_RespuestaOriginal_PN IsNot Nothing Then
                    Obj_RespuestaOriginal_PN.Dispose()
                    Obj_RespuestaOriginal_PN = Nothing
                    Obj_Respuesta_PN = Nothing
                    Session = Nothing
                    If muygrande Then
                        GC.Collect()
                        GC.Collect(0)
                        GC.Collect()
                        GC.Collect(0)
                        GC.Collect()
                        GC.Collect(0)
                        GC.Collect()
                        GC.Collect(0)
                        GC.Collect()
                        GC.Collect(0)
                        GC.Collect()
                        GC.Collect(0)
                        GC.Collect()
                        GC.Collect(0)
                        GC.Collect()
                        GC.Collect(0)
                        GC.Collect()
                        GC.Collect(0)
                    End If
                End If
            End If
            ' Later calls to Dispose do nothing.
            disposedValue = True
        End If
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        ' No cambiar este código. Coloque el código de limpieza en el método Dispose(disposing As Boolean).
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
