''' <summary>
''' Holds a value of T together with a callback that receives the wrapper; both are fixed by the
''' constructor.
''' </summary>
Public Class Suscribible(Of T)

    Private _actionOnChange As Action(Of Suscribible(Of T))
    Private _value As T

    Public ReadOnly Property Value As T
        Get
            Return _value
        End Get
    End Property

    Public Sub New(ByVal initialValue As T, ByVal actionOnChange As Action(Of Suscribible(Of T)))
        _value = initialValue
        _actionOnChange = actionOnChange
    End Sub
End Class
