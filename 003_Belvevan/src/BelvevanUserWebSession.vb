' Keeps one web user's session state by combining request cookies, request headers and a session
' DTO obtained through BelvevanClient. Request cookies are copied lazily into an in-memory
' dictionary. Writes through the default indexer record the changed keys, and
' ActualizarCookiesNavegador later sends only those keys through the ICookie service. The
' constructor fills Session from the client's cache, while SignInAsync, CloseSession and
' UpdateSessionAsync replace it from the backend and then raise SessionChanged. The "dupsid"
' cookie carries the session id between requests and is emptied when the loaded session turns out
' not to be logged in.
Imports Microsoft.AspNetCore.Http
Imports Serilog

Public Class BelvevanUserWebSession
    Implements IDisposable
    Implements IUserSession
    ''' <summary>
    ''' Shared by every instance. The constructor adds to it and Dispose removes from it, both under
    ''' a lock on the list, so an instance that is never disposed stays referenced here.
    ''' </summary>
    Public Shared Instancias As New List(Of BelvevanUserWebSession)

    ''' <summary>
    ''' UpdateFromCache returns early when this is Nothing, while SignInAsync and UpdateSessionAsync
    ''' call it directly.
    ''' </summary>
    Public BelvevanClient As BelvevanClientC
    Private _httpContextAccessor As Microsoft.AspNetCore.Http.IHttpContextAccessor
    ''' <summary>
    ''' Only ActualizarCookiesNavegador uses it, to write changed cookie keys back to the browser.
    ''' </summary>
    Private CookieService As ICookie

    ''' <summary>
    ''' Reading Torbetec_SessionId here can create and record a new "torbetecsesionid" cookie. With
    ''' no session, UserID is the string form of Guid.Empty and UserName is "Invitado".
    ''' </summary>
    Public Function GetContext() As BelvevanUserWebSessionContext
        Return New BelvevanUserWebSessionContext() With {
            .UserIP = Me.Request_UserIP,
            .UserUserAgent = Me.Request_UserAgent,
            .UserTorbetecSessionID = STR(Me.Torbetec_SessionId),
            .UserEmail = Me.Email,
            .UserID = STR(Me.UserId),
            .UserName = Me.UserName
        }
    End Function

    ''' <summary>
    ''' UpdateSessionAsync catches and logs exceptions thrown by handlers, but TriggerSessionChanged
    ''' does not.
    ''' </summary>
    Public Event SessionChanged()

    Public Sub TriggerSessionChanged()
        RaiseEvent SessionChanged()
    End Sub

    ''' <summary>
    ''' Reads only the client's local cache, so it stays synchronous. If the cookie holds a GUID
    ''' that is not cached, Session keeps its previous value, which is Nothing at construction, and
    ''' the properties below fall back to their defaults.
    ''' </summary>
    Private Sub UpdateFromCache(correlationId As String)
        Using Logs.BeginMeasure("UpdateFromCache")
            Log.Information("Actualizando datos desde Cache")

            If BelvevanClient Is Nothing Then Return

            ' Terminal header values are copied into cookies, so IsBelvevanTerminal and
            ' IsDarkTerminal read the cookie rather than the header.
            If Me.Request_Header_SesionBelvevanTerminalID <> Guid.Empty Then
                Me("dup-sesion") = Me.Request_Header_SesionBelvevanTerminalID.ToString
                Me("dup-osucro") = STR(Me.Request_Header_EjecutandoDesdeTerminal_SkinOscuro)
            End If

            ' Without a valid GUID in "dupsid" there is nothing to look up, so an anonymous DTO
            ' built from the caller's IP and user agent is used.
            If IsGUID(Me.BelvevanSesionIDCookie) = False Then
                Me.Session = New BelvevanUserSessionDTO(Me.Request_UserIP, Me.Request_UserAgent)
                Return
            End If

            Dim sesion = BelvevanClient.Session_GetIfCached(ToGUID(Me.BelvevanSesionIDCookie))

            If sesion IsNot Nothing Then
                Me.Session = sesion
                ' A cached session that is not logged in no longer identifies a login, so the
                ' cookie is emptied. The change is only recorded and reaches the browser at the
                ' next ActualizarCookiesNavegador call.
                If Me.IsLogged = False Then
                    If Me.BelvevanSesionIDCookie <> "" Then
                        Me.BelvevanSesionIDCookie = ""
                    End If
                End If
            End If
        End Using
    End Sub


#Region "COOKIES"
    ''' <summary>
    ''' Holds request cookies plus any values written during this instance's lifetime. Reads and
    ''' writes of cookies go through this dictionary, not the request.
    ''' </summary>
    Private mCookies As New Dictionary(Of String, String)
    ''' <summary>
    ''' Keys written since the last flush. It stays Nothing until the first change, and a key set
    ''' twice appears twice, with each flush entry reading the current value.
    ''' </summary>
    Private mCookiesCambiadas As List(Of String)
    Private cookiesmodificadas As Boolean = False

    Public Avisos_Ok As New List(Of String)
    Public Avisos_Errores As New List(Of String)

    ''' <summary>
    ''' Used as Me("key"). The setter records a key only when the new value differs from the stored
    ''' one, so repeating the same value does not cause that key to be sent again.
    ''' </summary>
    Default Public Property [Cookie](key As String) As String
        Get
            mIniciarCookie()
            Return GetM(mCookies, key)
        End Get
        Set(value As String)
            mIniciarCookie()
            ' The same lock on Me guards the list swap in ActualizarCookiesNavegador.
            SyncLock Me
                If GetM(mCookies, key) <> value Then
                    AddOrUpdate(mCookies, key, value)
                    If mCookiesCambiadas Is Nothing Then mCookiesCambiadas = New List(Of String)
                    mCookiesCambiadas.Add(key)
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' The copy happens once. As soon as mCookies holds any entry, whether from the request or from
    ''' the setter, the request cookies are not read again.
    ''' </summary>
    Private Sub mIniciarCookie()

        Dim requestCookies = _httpContextAccessor?.HttpContext?.Request?.Cookies

        ' With no HTTP context or no request cookies nothing is loaded, and reads return whatever
        ' the dictionary already holds.
        If requestCookies Is Nothing OrElse requestCookies.Count = 0 Then Return

        If IsEmpty(mCookies) Then
            For Each cookie As KeyValuePair(Of String, String) In requestCookies
                AddOrUpdate(mCookies, cookie.Key, cookie.Value)
            Next
        End If

    End Sub
#End Region

#Region "ESTADO EN COOKIE"

    ''' <summary>
    ''' A failure returns Nothing, which for a Boolean is False.
    ''' </summary>
    Public Property CookiesAccepted As Boolean ' Este usuario ha aceptado el uso de cookies?
        Get
            Try
                Return BOOL(Me("cacep"))
            Catch
                Return Nothing
            End Try
        End Get
        Set(value As Boolean)
            Try
                Me("cacep") = STR(value)
            Catch
            End Try
        End Set
    End Property

    ''' <summary>
    ''' When ToGUID yields Guid.Empty, the getter creates a fresh GUID and stores it, so reading
    ''' marks the key as changed and the next flush sends it. The setter likewise swaps Guid.Empty
    ''' for a new GUID.
    ''' </summary>
    Public Property Torbetec_SessionId As Guid
        Get
            On Error Resume Next
            Dim sessionGuid As Guid = ToGUID(Me("torbetecsesionid"))
            If sessionGuid = Guid.Empty Then
                sessionGuid = Guid.NewGuid
                Me("torbetecsesionid") = sessionGuid.ToString
            End If
            Return sessionGuid
        End Get
        Set(value As Guid)
            On Error Resume Next
            If value = Guid.Empty Then
                value = Guid.NewGuid
            End If
            Me("torbetecsesionid") = STR(value)
        End Set
    End Property

    ''' <summary>
    ''' An empty string means there is no backend session. UpdateFromCache and UpdateSessionAsync
    ''' both key their lookups on this value.
    ''' </summary>
    Public Property BelvevanSesionIDCookie As String
        Get
            Try
                Return Me("dupsid")
            Catch
                Return Nothing
            End Try
        End Get
        Set(value As String)
            Try
                Me("dupsid") = value
            Catch
            End Try
        End Set
    End Property

#End Region

#Region "HEADER y CONTEXTO"

    ''' <summary>
    ''' Each missing link in the accessor chain returns "" instead of throwing, and any exception
    ''' also becomes "".
    ''' </summary>
    Public ReadOnly Property Request_UserIP As String
        Get
            Try
                If _httpContextAccessor Is Nothing Then Return ""
                If _httpContextAccessor.HttpContext Is Nothing Then Return ""
                If _httpContextAccessor.HttpContext.Connection Is Nothing Then Return ""
                Return GetUserIP(_httpContextAccessor.HttpContext)
            Catch
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property Request_UserAgent As String
        Get
            Try
                If _httpContextAccessor Is Nothing Then Return ""
                If _httpContextAccessor.HttpContext Is Nothing Then Return ""
                If _httpContextAccessor.HttpContext.Request Is Nothing Then Return ""
                Return _httpContextAccessor.HttpContext.Request.Headers.Item("User-Agent")
            Catch
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property Request_Referer As String
        Get
            Try
                If _httpContextAccessor Is Nothing Then Return ""
                If _httpContextAccessor.HttpContext Is Nothing Then Return ""
                If _httpContextAccessor.HttpContext.Request Is Nothing Then Return ""
                Return _httpContextAccessor.HttpContext.Request.Headers.Item("Referer")
            Catch
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Only the first value of the "dup-sesion" header is used. A missing header or any exception
    ''' gives Guid.Empty, which UpdateFromCache treats as not running on a terminal.
    ''' </summary>
    Private ReadOnly Property Request_Header_SesionBelvevanTerminalID As Guid
        Get
            Try
                If _httpContextAccessor Is Nothing Then Return Guid.Empty
                If _httpContextAccessor.HttpContext Is Nothing Then Return Guid.Empty
                If _httpContextAccessor.HttpContext.Request Is Nothing Then Return Guid.Empty

                Dim headerValues As Microsoft.Extensions.Primitives.StringValues = _httpContextAccessor.HttpContext.Request.Headers.Item("dup-sesion")

                If headerValues.Count = 0 Then Return Guid.Empty

                Return ToGUID(headerValues.Item(0))

            Catch
                Return Guid.Empty
            End Try
        End Get
    End Property

    Private ReadOnly Property Request_Header_EjecutandoDesdeTerminal As Boolean
        Get
            Return Request_Header_SesionBelvevanTerminalID <> Guid.Empty
        End Get
    End Property

    ''' <summary>
    ''' Only a "dup-sk" header equal to "b" counts. A missing context, a missing header or an
    ''' exception gives False.
    ''' </summary>
    Private ReadOnly Property Request_Header_EjecutandoDesdeTerminal_SkinOscuro As Boolean
        Get
            Try
                If _httpContextAccessor Is Nothing Then Return False
                If _httpContextAccessor.HttpContext Is Nothing Then Return False
                If _httpContextAccessor.HttpContext.Request Is Nothing Then Return False
                Return _httpContextAccessor.HttpContext.Request.Headers.Item("dup-sk") = "b"
            Catch
            End Try
            Return False
        End Get
    End Property

#End Region

#Region "SESION DE BELVEVAN EN TERMINAL FÍSICO"

    ''' <summary>
    ''' The value persists in the "dup-sesion" cookie once flushed, so later requests without the
    ''' header are still treated as a terminal while that cookie holds a GUID.
    ''' </summary>
    Public ReadOnly Property IsBelvevanTerminal As Boolean
        Get
            Try
                Return Terminal_SessionId <> Guid.Empty
            Catch
            End Try
        End Get
    End Property

    Public ReadOnly Property Terminal_SessionId As Guid
        Get
            Try
                Return ToGUID(Me("dup-sesion"))
            Catch
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Reads "dup-osucro", which UpdateFromCache writes from the "dup-sk" header check only on
    ''' requests that carry a terminal id.
    ''' </summary>
    Public ReadOnly Property IsDarkTerminal As Boolean
        Get
            Try
                Return BOOL(Me("dup-osucro"))
            Catch
            End Try
        End Get
    End Property


#End Region

    Public ReadOnly Property TwoFactorPending As Boolean
        Get
            If Session Is Nothing Then Return False
            Return Session.TwoFAIsPending
        End Get
    End Property

    ''' <summary>
    ''' Both a non-blank SessionLogin and the DTO's IsLogued flag are required, so a DTO flagged as
    ''' logged in but without a login name still counts as anonymous.
    ''' </summary>
    Public ReadOnly Property IsLogged As Boolean
        Get
            If Session Is Nothing Then Return False
            If String.IsNullOrWhiteSpace(Session.SessionLogin) Then Return False
            Return Session.IsLogued
        End Get
    End Property

    ''' <summary>
    ''' Session.User is a pair whose Item1 is the id and Item2 the name. The result is Guid.Empty
    ''' when there is no session or no user.
    ''' </summary>
    Public ReadOnly Property UserId As Guid
        Get
            If Session IsNot Nothing AndAlso Session.User IsNot Nothing Then Return Session.User.Item1
            Return Guid.Empty
        End Get
    End Property

    Public ReadOnly Property UserIdSTR As String
        Get
            Return STR(UserId)
        End Get
    End Property

    Public ReadOnly Property UserName As String
        Get
            If Session IsNot Nothing AndAlso Session.User IsNot Nothing Then Return Session.User.Item2
            Return "Invitado"

        End Get
    End Property

    ''' <summary>
    ''' ChangePassword is reported only when a user is attached, and is False otherwise.
    ''' </summary>
    Public ReadOnly Property NeedsPasswordChange As Boolean
        Get
            If Session IsNot Nothing AndAlso Session.User IsNot Nothing Then Return Session.ChangePassword
            Return False
        End Get
    End Property

    Private ReadOnly Property IUserId As Guid Implements IUserSession.UserId
        Get
            Return UserId
        End Get
    End Property

    Private ReadOnly Property UserIP As String Implements IUserSession.IP
        Get
            Return Me.Request_UserIP
        End Get
    End Property

    Private ReadOnly Property UserUserAgent As String Implements IUserSession.UserAgent
        Get
            Return Me.Request_UserAgent
        End Get
    End Property

    ''' <summary>
    ''' This comes from the session DTO, not from the "torbetecsesionid" cookie. Returning Nothing
    ''' from a Guid property gives Guid.Empty.
    ''' </summary>
    Private ReadOnly Property ITorbetecID As Guid Implements IUserSession.TorbetecID
        Get
            If Session Is Nothing Then Return Nothing
            Return Session.SessionId
        End Get
    End Property

    Private ReadOnly Property UserLogged As Boolean
        Get
            Return Me.IsLogged
        End Get
    End Property

    ''' <summary>
    ''' Gives Nothing when Session is Nothing, otherwise the DTO's Email passed through STR.
    ''' </summary>
    Public ReadOnly Property Email As String Implements IUserSession.Email
        Get
            Return Session?.Email.STR
        End Get
    End Property

    ''' <summary>
    ''' Replaced wholesale, never modified in place, by UpdateFromCache, CloseSession and
    ''' UpdateSessionAsync. It can be Nothing when the cookie held a GUID the cache did not know.
    ''' </summary>
    Public Session As BelvevanUserSessionDTO

    Public ReadOnly Property Nombre As String Implements IUserSession.Nombre
        Get
            Return Session?.Nombre.STR
        End Get
    End Property


    ''' <summary>
    ''' Session.Business is a pair whose Item1 is returned. It is Guid.Empty without a session or
    ''' business.
    ''' </summary>
    Public ReadOnly Property LicenseId As Guid Implements IUserSession.LicenseId
        Get
            If Session Is Nothing OrElse Session.Business Is Nothing Then Return Guid.Empty
            Return Session.Business.Item1
        End Get
    End Property


    Public Sub New(belvevanClient As BelvevanClientC, cookie As ICookie, httpContext As IHttpContextAccessor)
        Me.BelvevanClient = belvevanClient
        Me.CookieService = cookie
        Me._httpContextAccessor = httpContext

        ' The fields must be assigned before this call, because the cache lookup reads cookies and
        ' headers through _httpContextAccessor and BelvevanClient.
        UpdateFromCache("")

        ' Registration happens after the cache load, so every instance in the list has already
        ' attempted to fill Session.
        SyncLock Instancias
            Instancias.Add(Me)
        End SyncLock
    End Sub

    Private disposedValue As Boolean
    ''' <summary>
    ''' disposedValue makes repeated calls harmless. Only the Instancias entry is released, and only
    ''' when called with disposing True.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                SyncLock Instancias
                    Instancias.Remove(Me)
                End SyncLock
            End If

            disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' The cookie is cleared and flushed first, and Session becomes an anonymous one. The update
    ''' then finds the cookie empty, skips the backend, and only raises SessionChanged.
    ''' </summary>
    Public Async Function CloseSession() As Task(Of Boolean)
        Using Logs.BeginMeasure("CloseSession")
            Log.Information("Cerrando sesión")
            Me.BelvevanSesionIDCookie = ""
            Me.Session = New BelvevanUserSessionDTO(Me.Request_UserIP, Me.Request_UserAgent)
            Await ActualizarCookiesNavegador()
            Await UpdateSessionAsync(True)
            Log.Information("Sesión cerrada")
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Errors are reported through param.ResponseErrorMessages rather than thrown. An empty email
    ''' or password returns before the backend is contacted.
    ''' </summary>
    Public Async Function SignInAsync(param As Models.SignInModel) As Task
        Using Logs.BeginMeasure("SignInAsync")
            Log.Information("Inicio del proceso de inicio de sesión para el usuario {UserEmail}.", param.UserEmail)

            If param.UserEmail = "" Then
                param.ResponseErrorMessages = New List(Of String)({"Se requiere identificador."})
                Logs.Warning("Falló el inicio de sesión: Se requiere identificador.")
                Return
            End If

            If param.Password = "" Then
                param.ResponseErrorMessages = New List(Of String)({"Se requiere contraseña."})
                Logs.Warning("Falló el inicio de sesión: Se requiere contraseña.")
                Return
            End If

            Try
                Dim response As SessionSignInResponse = Await BelvevanClient.Session_SignInAsync(param.UserEmail, param.Password, Me.Request_UserAgent, Me.Request_UserIP, True)

                ' Results other than Ok and SelectContext are not rejected. Their notices are
                ' copied and SetSession still runs, which sets an empty cookie when SessionDetails
                ' is Nothing.
                If response.Result = SessionSignInResponse.SessionSignInResultE.Ok Then
                    Logs.Verbose("Inicio de sesión exitoso para {UserEmail}.", param.UserEmail)
                ElseIf response.Result = SessionSignInResponse.SessionSignInResultE.SelectContext Then
                    ' Throwing sends this case to the Catch below, which replaces the error list
                    ' with the exception message.
                    Throw New Exception("Invalid response: SelectContext")
                End If

                param.ResponseLocationsToSelect = response.Locations
                param.ResponseSuccessMessages = response.SuccessNotices
                param.ResponseErrorMessages = response.ErrorNotices
                param.SessionDetails = response.SessionDetails

                Await SetSession(response)
            Catch ex As Exception
                param.ResponseErrorMessages = New List(Of String)
                param.ResponseErrorMessages.Add(ex.Message)
                Log.Error(ex, "Excepción durante el proceso de inicio de sesión para {UserEmail}.", param.UserEmail)
            Finally
                Logs.Verbose("Finalización del proceso de inicio de sesión para {UserEmail}.", param.UserEmail)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' When the client is not connected or "dupsid" is empty, Session is left as it is, but
    ''' SessionChanged is still raised. With useCache False the details are always fetched fresh by
    ''' GUID.
    ''' </summary>
    Public Async Function UpdateSessionAsync(Optional useCache As Boolean = True) As Task
        Using Logs.BeginMeasure("UpdateSessionAsync")
            Log.Information("Actualizando datos")

            If BelvevanClient.IsConnected AndAlso Me.BelvevanSesionIDCookie <> "" Then
                If useCache Then
                    Me.Session = Await BelvevanClient.Session_GetDetailsWithCacheCompatibilityAsync(Me.BelvevanSesionIDCookie, Me.Request_UserIP, Me.Request_UserAgent)
                Else
                    Dim details As Session_GetDetailsResponse = Await BelvevanClient.Session_GetDetailsAsync(ToGUID(Me.BelvevanSesionIDCookie), Me.Request_UserIP, Me.Request_UserAgent)
                    Me.Session = details.Details
                End If

                ' A lookup that returns nothing falls back to an anonymous DTO, so Session is
                ' never Nothing after this branch.
                If Me.Session Is Nothing Then
                    Me.Session = New BelvevanUserSessionDTO(Me.Request_UserIP, Me.Request_UserAgent)
                End If

                ' This clearing is only recorded in mCookiesCambiadas and is not flushed here. In
                ' SetSession it stays pending until the next ActualizarCookiesNavegador call.
                If Not Me.IsLogged AndAlso Me.BelvevanSesionIDCookie <> "" Then
                    Me.BelvevanSesionIDCookie = ""
                End If
            End If

            Log.Information("Datos actualizados")

            Try
                RaiseEvent SessionChanged()
            Catch ex As Exception
                Log.Error(ex, "Error en evento SessionChanged")
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Each changed key is sent with its current value read through Me(key). Failures are logged at
    ''' debug level and swallowed. Because the list has already been replaced, keys after a failing
    ''' one are not retried.
    ''' </summary>
    Public Async Function ActualizarCookiesNavegador() As Task
        Try
            If mCookiesCambiadas IsNot Nothing Then
                Dim cambiadas As List(Of String)
                ' The list is copied and replaced under the same lock as the setter, so the loop
                ' does not iterate a list being added to and no key set meanwhile is lost.
                SyncLock Me
                    cambiadas = mCookiesCambiadas.ToList
                    mCookiesCambiadas = New List(Of String)
                End SyncLock

                For Each key In cambiadas
                    Await CookieService.SetValue(key, Me(key), Nothing)
                Next
            End If
        Catch ex As Exception
            Logs.Debug(ex, "session.cookies.flush_failed")
        End Try
    End Function

    ''' <summary>
    ''' The cookie must be set and flushed before UpdateSessionAsync, which reads it. For example,
    ''' SessionDetails with SessionId G stores STR(G) in "dupsid", sends it, then reloads Session
    ''' using the cache-compatible lookup.
    ''' </summary>
    Public Async Function SetSession(signInResponse As SessionSignInResponse) As Task
        Me.BelvevanSesionIDCookie = If(signInResponse.SessionDetails IsNot Nothing, STR(signInResponse.SessionDetails.SessionId), "")
        Await ActualizarCookiesNavegador()
        Await UpdateSessionAsync(True)
    End Function
End Class
