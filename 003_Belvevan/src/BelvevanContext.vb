' Keeps the current user session in an AsyncLocal, so each async flow sees its own value and
' awaited continuations keep it. WithUser creates a SessionScope that installs itself as the
' session and restores the previous one when disposed. Scopes nest, and they must be disposed in
' reverse order of creation, as Using blocks do.
Imports System.Threading

Public Class BelvevanContext
    ''' <summary>
    ''' Shared storage, but its value is per asynchronous execution context.
    ''' </summary>
    Private Shared ReadOnly _currentSession As New AsyncLocal(Of IUserSession)()

    Public Shared ReadOnly Property CurrentSession As IUserSession
        Get
            Return _currentSession.Value
        End Get
    End Property

    Public Shared Function WithUser(userId As Guid, Optional ip As String = "", Optional userAgent As String = "") As SessionScope
        Return New SessionScope(userId, ip, userAgent)
    End Function

    Public Class SessionScope
        Implements IUserSession, IDisposable

        Private ReadOnly _previousSession As IUserSession

        Public ReadOnly Property UserId As Guid Implements IUserSession.UserId
        Public ReadOnly Property LicenseId As Guid = Guid.Empty Implements IUserSession.LicenseId
        Public ReadOnly Property Email As String = String.Empty Implements IUserSession.Email
        Public ReadOnly Property Nombre As String = String.Empty Implements IUserSession.Nombre
        Public ReadOnly Property IP As String Implements IUserSession.IP
        Public ReadOnly Property UserAgent As String Implements IUserSession.UserAgent
        Public ReadOnly Property TorbetecID As Guid = Guid.Empty Implements IUserSession.TorbetecID
        ''' <summary>
        ''' LicenseId, Email, Nombre, TorbetecID and IsLogged are fixed defaults; only the user id,
        ''' IP and user agent come from the caller.
        ''' </summary>
        Public ReadOnly Property IsLogged As Boolean = True

        Friend Sub New(userId As Guid, Optional ip As String = "", Optional userAgent As String = "")
            ' Guardamos la sesión anterior (aunque sea Nothing)
            Me._previousSession = _currentSession.Value

            ' Establecemos la nueva sesión (implementada en la misma clase)
            Me.UserId = userId
            ' Nothing becomes an empty string, so readers of IP and UserAgent never get Nothing
            ' from this class.
            Me.IP = If(ip, String.Empty)
            Me.UserAgent = If(userAgent, String.Empty)

            _currentSession.Value = Me
        End Sub

        ''' <summary>
        ''' Puts back the session saved at construction. Disposing inner scope B restores outer
        ''' scope A, and disposing A restores Nothing.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Restaurar el estado anterior
            _currentSession.Value = Me._previousSession
        End Sub

    End Class

End Class
