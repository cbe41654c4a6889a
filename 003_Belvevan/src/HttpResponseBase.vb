''' <summary>
''' A read-only layer over a parsed API reply that the typed responses inherit, with every property
''' forwarding to the wrapped generic reply. When that reply is Nothing, the properties return
''' defaults instead of throwing: Ok is True, Description is empty, both notice lists are new empty
''' lists and Session is Nothing.
''' </summary>
Public MustInherit Class HttpResponseBase

    Public httpResponseGeneric As HttpResponseGeneric

    Public ReadOnly Property Ok As Boolean
        Get
            If httpResponseGeneric Is Nothing Then
                Return True
            End If
            Return httpResponseGeneric.Ok
        End Get
    End Property

    Public ReadOnly Property Description As String
        Get
            If httpResponseGeneric Is Nothing Then
                Return ""
            End If
            Return httpResponseGeneric.Description
        End Get
    End Property

    Public ReadOnly Property SuccessNotices As List(Of String)
        Get
            If httpResponseGeneric Is Nothing Then
                Return New List(Of String)
            End If
            ' Returns the wrapped list itself, so items a caller adds show up in the generic
            ' reply; in the Nothing case the fresh list is thrown away after each call.
            Return httpResponseGeneric.SuccessNotices
        End Get
    End Property

    Public ReadOnly Property ErrorNotices As List(Of String)
        Get
            If httpResponseGeneric Is Nothing Then
                Return New List(Of String)
            End If
            Return httpResponseGeneric.ErrorNotices
        End Get
    End Property
    Friend ReadOnly Property Session As IUserSession
        Get
            If httpResponseGeneric Is Nothing Then
                Return Nothing
            End If
            Return httpResponseGeneric.Session
        End Get
    End Property

    Public Sub New(ByVal objResponse As HttpResponseGeneric)
        httpResponseGeneric = objResponse
    End Sub
End Class
