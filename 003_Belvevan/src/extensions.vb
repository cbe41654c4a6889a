Imports System.Net.Mail
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' The helpers the library and its callers use as extension methods or plain calls (String, Guid,
''' JSON, dates, collections, guards). It lives in the Belvevan namespace so that unqualified STR
''' and INT reach these and not VB's own Str and Int.
''' </summary>
Public Module extensions

#Region " Strings "

    <Extension>
    Public Function IsEmpty(s As String) As Boolean
        Return String.IsNullOrWhiteSpace(s)
    End Function

    <Extension>
    Public Function IsNotEmpty(s As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(s)
    End Function

    <Extension>
    Public Function EqualsIgnoreCase(s As String, other As String) As Boolean
        Return String.Equals(s, other, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>The text escaped for a URL's query or path.</summary>
    <Extension>
    Public Function ToURL(s As String) As String
        Return Uri.EscapeDataString(If(s, ""))
    End Function

    ''' <summary>The SHA-1 digest of the UTF-8 text, as lower-case hex.</summary>
    <Extension>
    Public Function ToSHA1(s As String) As String
        Return Convert.ToHexStringLower(SHA1.HashData(Encoding.UTF8.GetBytes(If(s, ""))))
    End Function

    <Extension>
    Public Function IsEmail(s As String) As Boolean
        If s.IsEmpty OrElse s.Contains(" "c) Then Return False
        Dim address As MailAddress = Nothing
        If Not MailAddress.TryCreate(s, address) Then Return False
        Return address.Address = s AndAlso address.Host.Contains("."c)
    End Function

    ''' <summary>
    ''' Checks a password's complexity: 4 to 40 characters, not all the same character, and not
    ''' the e-mail or its user part. Returns "" when valid, otherwise the reason in the language.
    ''' </summary>
    <Extension>
    Public Function ValidatePassword(password As String, email As String, lang As LenguajeE) As String
        Dim es = lang = LenguajeE.Spanish
        If String.IsNullOrEmpty(password) Then Return If(es, "La contraseña está vacía.", "The password is empty.")
        If password.Length < 4 Then Return If(es, "La contraseña debe tener al menos 4 caracteres.", "The password must have at least 4 characters.")
        If password.Length > 40 Then Return If(es, "La contraseña no puede tener más de 40 caracteres.", "The password cannot have more than 40 characters.")
        If password.Distinct().Count() = 1 Then Return If(es, "La contraseña no puede repetir un solo carácter.", "The password cannot repeat a single character.")
        If email.IsNotEmpty Then
            Dim user = email.Split("@"c)(0)
            If password.EqualsIgnoreCase(email) OrElse password.EqualsIgnoreCase(user) Then
                Return If(es, "La contraseña no puede ser tu email.", "The password cannot be your email.")
            End If
        End If
        Return ""
    End Function

#End Region

#Region " Objects "

    ''' <summary>A plain call, not an extension: on Object it would bind to Me inside a class.</summary>
    Public Function IsNotNull(value As Object) As Boolean
        Return value IsNot Nothing
    End Function

#End Region

#Region " Guards "

    Public Sub ThrowIf_IsEmpty(value As String, paramName As String)
        If value.IsEmpty Then Throw New ArgumentException($"{paramName} is empty.", paramName)
    End Sub

    Public Sub ThrowIf_IsNotEmail(value As String, paramName As String)
        If Not value.IsEmail Then Throw New ArgumentException($"{paramName} is not a valid e-mail.", paramName)
    End Sub

#End Region

#Region " Files "

    ''' <summary>Creates the folder if it is missing; False when it can't be made.</summary>
    Public Function TryMkdir(path As String) As Boolean
        Try
            IO.Directory.CreateDirectory(path)
            Return True
        Catch
            Return False
        End Try
    End Function

#End Region

#Region " Used by the launcher's screens "

    ''' <summary>Nothing or no items.</summary>
    <Extension>
    Public Function IsEmpty(Of T)(items As IEnumerable(Of T)) As Boolean
        Return items Is Nothing OrElse Not items.Any()
    End Function

    <Extension>
    Public Function IsNotEmpty(Of T)(items As IEnumerable(Of T)) As Boolean
        Return Not items.IsEmpty()
    End Function

    <Extension>
    Public Function ContainsIgnoreCase(s As String, value As String) As Boolean
        If s Is Nothing OrElse value Is Nothing Then Return False
        Return s.IndexOf(value, StringComparison.OrdinalIgnoreCase) >= 0
    End Function

#End Region

End Module
