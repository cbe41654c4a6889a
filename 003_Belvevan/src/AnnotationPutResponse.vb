''' <summary>
''' Responsestruk voor aanmaken/bijwerken van annotaties.
''' </summary>
Public Class AnnotationPutResponse : Inherits HttpResponseBase

    ''' <summary>
    ''' Adds no fields; only what HttpResponseBase takes from the response is kept.
    ''' </summary>
    Public Sub New(ByVal RespuestaAPI As HttpResponseGeneric)
        MyBase.New(RespuestaAPI)
    End Sub

End Class
