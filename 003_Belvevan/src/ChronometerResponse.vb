''' <summary>
''' Hands the API response unchanged to the base class and adds no fields of its own.
''' </summary>
Public Class ChronometerResponse
    Inherits HttpResponseBase

    Public Sub New(ByVal Obj As HttpResponseGeneric)
        MyBase.New(Obj)
    End Sub

End Class
