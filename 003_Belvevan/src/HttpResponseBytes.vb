' Holds a file download: its status code, duration, raw bytes and response headers, copied into a
' plain dictionary keyed by header name. Ok is True only for status 200, so any other code, even
' another 2xx, counts as a failure. Headers can come from a WebHeaderCollection or from
' HttpContentHeaders, and both overloads write into the same dictionary.
Imports System.Net
Imports System.Net.Http.Headers

''' <summary>
''' Contiene la infromación relativa a una descarga de un archivo
''' </summary>
Public Class HttpResponseBytes

    ''' <summary>
    ''' Asigna el ID de log
    ''' </summary>
    Public Property CorrelationIDLog As String

    ''' <summary>
    ''' Indica si ha funcionado correctamente la llamada a la API
    ''' </summary>
    Public ReadOnly Property Ok As Boolean
        Get
            Return ResponseCode = HttpStatusCode.OK
        End Get
    End Property

    Public Duracion As Integer

    Public ResponseCode As HttpStatusCode

    ''' <summary>
    ''' Bytes del Archivo 
    ''' </summary>
    Public Content() As Byte

    Public Headers As New Dictionary(Of String, List(Of String))

    Public Sub New(_ResponseCode As HttpStatusCode, _duracion As Integer)
        ResponseCode = _ResponseCode
        Duracion = _duracion
    End Sub

    Public Sub SetHeaders(sourceHeaders As WebHeaderCollection)

        ' A statement that fails is skipped and the copy carries on, so one bad header does not
        ' stop the others.
        On Error Resume Next

        If sourceHeaders IsNot Nothing AndAlso sourceHeaders.Count > 0 Then

            Dim enumerator As IEnumerator = sourceHeaders.Keys.GetEnumerator
            While enumerator.MoveNext
                Dim Key As String = enumerator.Current
                Dim Value As String = sourceHeaders.Item(Key)
                ' Values are appended, so calling this twice for the same header leaves two
                ' entries in its list.
                If Not Headers.ContainsKey(Key) Then Headers.Add(Key, New List(Of String))
                Headers.Item(Key).Add(Value)
            End While
            Dim disposable As IDisposable = TryCast(enumerator, IDisposable)
            If disposable IsNot Nothing Then
                disposable.Dispose()
            End If

        End If

    End Sub

    Public Sub SetHeaders(sourceHeaders As HttpContentHeaders)

        On Error Resume Next

        If sourceHeaders IsNot Nothing AndAlso sourceHeaders.Count > 0 Then

            Dim enumerator As IEnumerator(Of KeyValuePair(Of String, IEnumerable(Of String))) = sourceHeaders.GetEnumerator
            While enumerator.MoveNext
                If enumerator.Current.Key <> "" Then
                    If enumerator.Current.Value IsNot Nothing AndAlso enumerator.Current.Value.Count > 0 Then
                        ' TryAdd keeps the first list stored for a key, so a header already
                        ' present is not merged; entries with an empty name or no values are
                        ' skipped.
                        Headers.TryAdd(enumerator.Current.Key, enumerator.Current.Value.ToList)
                    End If
                End If

            End While
            If enumerator IsNot Nothing Then
                enumerator.Dispose()
            End If

        End If

    End Sub
End Class
