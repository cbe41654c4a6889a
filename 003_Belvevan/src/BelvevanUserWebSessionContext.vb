''' <summary>
''' Holds settable string properties describing a web user's connection and identity, with no logic
''' of its own.
''' </summary>
Public Class BelvevanUserWebSessionContext
	Public Property UserIP As String
	Public Property UserUserAgent As String
	Public Property UserTorbetecSessionID As String

	Public Property UserEmail As String

	Public Property UserID As String
	Public Property UserName As String
End Class
