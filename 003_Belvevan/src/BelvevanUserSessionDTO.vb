' Represents a user session built from a JSON session object, exposing user, business, client IP,
' user agent, dashboard panels and permissions as read-only values. It satisfies IUserSession
' through private properties that forward to these values, returning Guid.Empty when the user or
' business tuple is missing. Only the JSON constructor fills the user and business; the IP/agent
' constructor and the empty one leave them Nothing. LastActivity is the one writable property, so
' it can be refreshed after creation.
Imports System.Text.Json

Public Class BelvevanUserSessionDTO
    Implements IUserSession

    ''' <summary>
    ''' Only the JSON constructor sets this, to the current UTC time; the other constructors leave
    ''' it at the default Date.
    ''' </summary>
    Public Property LastActivity As Date

    Public ReadOnly Property UserType As EnumLicenciaUsuarioE
    Public ReadOnly Property UserImageURL As String
    Public ReadOnly Property UserImageID As String
    Public ReadOnly Property IsLogued As Boolean
    Public ReadOnly Property SessionId As Guid
    Public ReadOnly Property User As Tuple(Of Guid, String)
    Public ReadOnly Property Business As Tuple(Of Guid, String)
    Public ReadOnly Property SessionIP As String
    Public ReadOnly Property SessionLogin As String
    Public ReadOnly Property ChangePassword As Boolean
    Public ReadOnly Property TwoFAIsPending As Boolean
    Public ReadOnly Property SessionUserAgent As String
    ''' <summary>
    ''' Created inline so it is an empty list, not Nothing, when no panels arrive or another
    ''' constructor is used.
    ''' </summary>
    Public ReadOnly Property Panels As New List(Of BelvevanDashboardListDTO)
    Public ReadOnly Property Permissions As UserPermissionsDTO

    ' Implementación explícita de IUserSession para mapear a lo que espera Torbetec
    Private ReadOnly Property ILicenseId As Guid Implements IUserSession.LicenseId
        Get
            Return If(Business IsNot Nothing, Business.Item1, Guid.Empty)
        End Get
    End Property

    Private ReadOnly Property IUserId As Guid Implements IUserSession.UserId
        Get
            Return If(User IsNot Nothing, User.Item1, Guid.Empty)
        End Get
    End Property

    Private ReadOnly Property IIP As String Implements IUserSession.IP
        Get
            Return SessionIP
        End Get
    End Property

    Private ReadOnly Property IUserAgent As String Implements IUserSession.UserAgent
        Get
            Return SessionUserAgent
        End Get
    End Property

    Private ReadOnly Property ITorbetecID As Guid Implements IUserSession.TorbetecID
        Get
            Return SessionId
        End Get
    End Property

    Private ReadOnly Property IIsLogued As Boolean
        Get
            Return IsLogued
        End Get
    End Property

    Public ReadOnly Property Email As String Implements IUserSession.Email
        Get
            Return SessionLogin
        End Get
    End Property

    Public ReadOnly Property Nombre As String Implements IUserSession.Nombre
        Get
            Return If(User Is Nothing, "", User.Item2)
        End Get
    End Property

    Public Sub New(JObject As JsonElement)
        LastActivity = DateTime.UtcNow

        _IsLogued = extensions.ReadBool(JObject, "sesioniniciada")
        _SessionId = extensions.ReadGuid(JObject, "sesionid")
        _User = New Tuple(Of Guid, String)(extensions.ReadGuid(JObject, "usuarioid"), extensions.ReadSTR(JObject, "usuarionombre", ""))
        ' Business name and user agent are interned so sessions with the same company or browser
        ' share one string instance.
        _Business = New Tuple(Of Guid, String)(extensions.ReadGuid(JObject, "empresaid"), String.Intern(extensions.ReadSTR(JObject, "empresanombre", "")))
        _SessionIP = extensions.ReadSTR(JObject, "sesionip", "")
        _SessionLogin = extensions.ReadSTR(JObject, "identificadorlogin", "")
        _ChangePassword = extensions.ReadBool(JObject, "cambiarpass")
        _TwoFAIsPending = extensions.ReadBool(JObject, "pendiente2fa")
        _SessionUserAgent = String.Intern(extensions.ReadSTR(JObject, "sesionnavegador", ""))

        Dim jsonPaneles As JsonElement = extensions.ReadProperty(JObject, "paneles")
        ' Unless paneles is a non-null array with at least one element, Panels stays empty.
        If extensions.IsNotNull(jsonPaneles) AndAlso jsonPaneles.GetArrayLength > 0 Then
            For Each jsonPanel As JsonElement In jsonPaneles.EnumerateArray
                Panels.Add(New BelvevanDashboardListDTO(jsonPanel))
            Next
        End If

        _UserImageURL = extensions.ReadSTR(JObject, "userimagen", "")
        _UserImageID = extensions.ReadSTR(JObject, "userimagenid", "")
        ' Any exception while reading or converting tipousuarioid is swallowed, leaving UserType
        ' at its default value.
        Try
            _UserType = CType(extensions.ReadINT(JObject, "tipousuarioid", 0), EnumLicenciaUsuarioE)
        Catch ex As Exception
        End Try

        Try
            Dim sRawPermisos As String = extensions.ReadSTR(JObject, "rawpermisos", "")
            ' Permissions stays Nothing when rawpermisos is empty or its JSON fails to
            ' deserialize, since the exception is swallowed.
            If sRawPermisos <> "" Then _Permissions = JsonSerializer.Deserialize(Of UserPermissionsDTO)(sRawPermisos)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' For when only the client's IP and user agent are known; User and Business stay Nothing, so
    ''' UserId and LicenseId report Guid.Empty and Nombre returns an empty string.
    ''' </summary>
    Public Sub New(userIp As String, userAgent As String)
        _SessionIP = userIp
        _SessionUserAgent = userAgent
    End Sub

    Public Sub New()

    End Sub

End Class
