Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Net.Mail
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.StaticFiles

''' <summary>
''' The helpers the library and its callers use as extension methods or plain calls (String, Guid,
''' JSON, dates, collections, guards). It lives in the Belvevan namespace so that unqualified STR
''' and INT reach these and not VB's own Str and Int.
''' Texts that go to the API or the database use the invariant culture: "1"/"0" for booleans,
''' a point for decimals, "yyyy-MM-dd HH:mm:ss" for dates.
''' </summary>
Public Module extensions

    Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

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

    <Extension>
    Public Function ContainsIgnoreCase(s As String, value As String) As Boolean
        If s Is Nothing OrElse value Is Nothing Then Return False
        Return s.IndexOf(value, StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    <Extension>
    Public Function EndsWithIgnoreCase(s As String, suffix As String) As Boolean
        If s Is Nothing OrElse suffix Is Nothing Then Return False
        Return s.EndsWith(suffix, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>True when the text equals any of the values (ordinal).</summary>
    <Extension>
    Public Function LikeM(s As String, ParamArray values() As String) As Boolean
        Return values IsNot Nothing AndAlso values.Any(Function(v) String.Equals(s, v, StringComparison.Ordinal))
    End Function

    <Extension>
    Public Function LikeMIgnoreCase(s As String, ParamArray values() As String) As Boolean
        Return values IsNot Nothing AndAlso values.Any(Function(v) s.EqualsIgnoreCase(v))
    End Function

    ''' <summary>
    ''' Search-box matching: the query's characters (spaces left out) appear in the text in the
    ''' same order, not necessarily together, ignoring case and accents: "ovd" is in "Oviedo".
    ''' </summary>
    <Extension>
    Public Function ContainsWebSearchMode(text As String, query As String) As Boolean
        If text Is Nothing OrElse query.IsEmpty Then Return False
        Dim t = RemoveAccents(text).ToLowerInvariant()
        Dim pos = 0
        For Each c In RemoveAccents(query).ToLowerInvariant()
            If Char.IsWhiteSpace(c) Then Continue For
            pos = t.IndexOf(c, pos)
            If pos < 0 Then Return False
            pos += 1
        Next
        Return True
    End Function

    ''' <summary>The text without its diacritics: "Ramirás" gives "Ramiras", "Coruña" gives "Coruna".</summary>
    Friend Function RemoveAccents(s As String) As String
        Dim sb As New StringBuilder()
        For Each c In If(s, "").Normalize(NormalizationForm.FormD)
            If CharUnicodeInfo.GetUnicodeCategory(c) <> UnicodeCategory.NonSpacingMark Then sb.Append(c)
        Next
        Return sb.ToString().Normalize(NormalizationForm.FormC)
    End Function

    ''' <summary>The text before the first separator; the whole text when there is none.</summary>
    <Extension>
    Public Function GetFirstSegments(s As String, separator As String) As String
        If s Is Nothing Then Return ""
        Dim i = s.IndexOf(separator, StringComparison.Ordinal)
        Return If(i < 0, s, s.Substring(0, i))
    End Function

    ''' <summary>The text after the first separator, "" when there is none: "bucket/a/b" gives "a/b".</summary>
    <Extension>
    Public Function RemoveFirstSegments(s As String, separator As String) As String
        If s Is Nothing Then Return ""
        Dim i = s.IndexOf(separator, StringComparison.Ordinal)
        Return If(i < 0, "", s.Substring(i + separator.Length))
    End Function

    ''' <summary>Drops the last <paramref name="count"/> parts: "a.b.c" with "." and 1 gives "a.b".</summary>
    <Extension>
    Public Function RemoveLastPart(s As String, separator As String, count As Integer) As String
        If s Is Nothing Then Return ""
        For n = 1 To count
            Dim i = s.LastIndexOf(separator, StringComparison.Ordinal)
            If i < 0 Then Return ""
            s = s.Substring(0, i)
        Next
        Return s
    End Function

    ''' <summary>Removes every leading copy of the prefix: "//a/b" with "/" gives "a/b".</summary>
    <Extension>
    Public Function TrimStartWith(s As String, prefix As String) As String
        If s Is Nothing Then Return ""
        If String.IsNullOrEmpty(prefix) Then Return s
        Do While s.StartsWith(prefix, StringComparison.Ordinal)
            s = s.Substring(prefix.Length)
        Loop
        Return s
    End Function

    ''' <summary>Removes every trailing copy of the suffix.</summary>
    <Extension>
    Public Function TrimEndWith(s As String, suffix As String) As String
        If s Is Nothing Then Return ""
        If String.IsNullOrEmpty(suffix) Then Return s
        Do While s.EndsWith(suffix, StringComparison.Ordinal)
            s = s.Substring(0, s.Length - suffix.Length)
        Loop
        Return s
    End Function

    <Extension>
    Public Function EnsureEndsWith(s As String, suffix As String) As String
        s = If(s, "")
        Return If(s.EndsWith(suffix, StringComparison.Ordinal), s, s & suffix)
    End Function

    ''' <summary>Drops the last <paramref name="count"/> characters ("" when the text is not longer).</summary>
    <Extension>
    Public Function RemoveEnd(s As String, count As Integer) As String
        If s Is Nothing OrElse s.Length <= count Then Return ""
        Return s.Substring(0, s.Length - count)
    End Function

    <Extension>
    Public Function CountCharacters(s As String, c As Char) As Integer
        If s Is Nothing Then Return 0
        Return s.Count(Function(x) x = c)
    End Function

    ''' <summary>The text without control characters (tabs and line breaks included); Nothing gives "".</summary>
    <Extension>
    Public Function CleanControlCharacters(s As String) As String
        If s Is Nothing Then Return ""
        Return New String(s.Where(Function(c) Not Char.IsControl(c)).ToArray())
    End Function

    <Extension>
    Public Function IsGUID(s As String) As Boolean
        Dim g As Guid
        Return Guid.TryParse(s, g)
    End Function

    ''' <summary>The text between the first <paramref name="startTag"/> and the next <paramref name="endTag"/>; "" when either is missing.</summary>
    Public Function ParseBetween(text As String, startTag As String, endTag As String) As String
        If text Is Nothing Then Return ""
        Dim i = text.IndexOf(startTag, StringComparison.Ordinal)
        If i < 0 Then Return ""
        i += startTag.Length
        Dim j = text.IndexOf(endTag, i, StringComparison.Ordinal)
        If j < 0 Then Return ""
        Return text.Substring(i, j - i)
    End Function

    ''' <summary>
    ''' Whether a field path can go into a filter: names of letters, digits, "_" or "-" joined by
    ''' dots ("cliente.nombre", "pr_200404964025", a GUID). Spaces, quotes, operators, brackets and
    ''' empty names are refused.
    ''' </summary>
    Public Function RutaValida(field As String) As Boolean
        If field.IsEmpty Then Return False
        For Each part In field.Split("."c)
            If part = "" Then Return False
            For Each c In part
                If Not (Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "-"c) Then Return False
            Next
        Next
        Return True
    End Function

    ''' <summary>The text escaped for a URL's query or path.</summary>
    <Extension>
    Public Function ToURL(s As String) As String
        Return Uri.EscapeDataString(If(s, ""))
    End Function

    ''' <summary>The SHA-1 digest of the UTF-8 text, as lower-case hex.</summary>
    <Extension>
    Public Function ToSHA1(s As String) As String
        Return ToSHA1(Encoding.UTF8.GetBytes(If(s, "")))
    End Function

    ''' <summary>The SHA-1 digest of the bytes, as lower-case hex.</summary>
    <Extension>
    Public Function ToSHA1(b As Byte()) As String
        Return Convert.ToHexStringLower(SHA1.HashData(If(b, Array.Empty(Of Byte)())))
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

#Region " JSON readers "

    ' Every reader takes an Undefined or Null receiver (a missing key read through ReadProperty)
    ' and a receiver that is not an object, and then gives its default instead of throwing.

    Private Function TryRead(j As JsonElement, key As String, ByRef value As JsonElement) As Boolean
        If j.ValueKind <> JsonValueKind.Object OrElse key Is Nothing Then Return False
        If Not j.TryGetProperty(key, value) Then Return False
        Return value.ValueKind <> JsonValueKind.Null AndAlso value.ValueKind <> JsonValueKind.Undefined
    End Function

    ''' <summary>The value under the key; a default (Undefined) element when it is missing.</summary>
    <Extension>
    Public Function ReadProperty(j As JsonElement, key As String) As JsonElement
        Dim v As JsonElement
        If j.ValueKind = JsonValueKind.Object AndAlso key IsNot Nothing AndAlso j.TryGetProperty(key, v) Then Return v
        Return Nothing
    End Function

    ''' <summary>The value's text (numbers and booleans as written in the JSON); <paramref name="def"/> when missing or null.</summary>
    <Extension>
    Public Function ReadSTR(j As JsonElement, key As String, Optional def As String = "") As String
        Dim v As JsonElement
        If Not TryRead(j, key, v) Then Return def
        Return v.STR
    End Function

    <Extension>
    Public Function ReadINT(j As JsonElement, key As String, Optional def As Integer = 0) As Integer
        Dim v As JsonElement
        If Not TryRead(j, key, v) Then Return def
        Dim n As Integer
        If v.ValueKind = JsonValueKind.Number AndAlso v.TryGetInt32(n) Then Return n
        If v.ValueKind = JsonValueKind.String Then Return v.GetString().INT(def)
        Return def
    End Function

    <Extension>
    Public Function ReadDec(j As JsonElement, key As String) As Decimal
        Return LeerDEC(j, key, 0)
    End Function

    <Extension>
    Public Function LeerDEC(j As JsonElement, key As String, def As Decimal) As Decimal
        Dim v As JsonElement
        If Not TryRead(j, key, v) Then Return def
        Dim n As Decimal
        If v.ValueKind = JsonValueKind.Number AndAlso v.TryGetDecimal(n) Then Return n
        If v.ValueKind = JsonValueKind.String Then Return v.GetString().DEC(def)
        Return def
    End Function

    ''' <summary>true, a non-zero number or a text BOOL reads as True ("1", "si", "true"…); anything else is False.</summary>
    <Extension>
    Public Function ReadBool(j As JsonElement, key As String) As Boolean
        Dim v As JsonElement
        If Not TryRead(j, key, v) Then Return False
        Select Case v.ValueKind
            Case JsonValueKind.True : Return True
            Case JsonValueKind.Number : Return v.GetRawText() <> "0"
            Case JsonValueKind.String : Return v.GetString().BOOL
            Case Else : Return False
        End Select
    End Function

    <Extension>
    Public Function ReadGuid(j As JsonElement, key As String) As Guid
        Return j.ReadSTR(key).ToGUID
    End Function

    ''' <summary>The array's items as text; Nothing when the key is missing or is not an array.</summary>
    <Extension>
    Public Function ReadListSTR(j As JsonElement, key As String) As List(Of String)
        Dim v As JsonElement
        If Not TryRead(j, key, v) OrElse v.ValueKind <> JsonValueKind.Array Then Return Nothing
        Return v.EnumerateArray().Select(Function(x) x.STR).ToList()
    End Function

    ''' <summary>The array's items as text; an empty list, never Nothing, when the key is missing.</summary>
    <Extension>
    Public Function ReadListDirectSTR(j As JsonElement, key As String) As List(Of String)
        Return If(j.ReadListSTR(key), New List(Of String))
    End Function

    ''' <summary>The array's items as integers (text items parsed, others 0); empty when the key is missing.</summary>
    <Extension>
    Public Function ReadListDirectInt(j As JsonElement, key As String) As List(Of Integer)
        Return j.ReadListDirectSTR(key).Select(Function(x) x.INT).ToList()
    End Function

    ''' <summary>An object's keys and values as text; Nothing when the key is missing or is not an object.</summary>
    <Extension>
    Public Function ReadDic_StrStr(j As JsonElement, key As String) As Dictionary(Of String, String)
        Dim v As JsonElement
        If Not TryRead(j, key, v) OrElse v.ValueKind <> JsonValueKind.Object Then Return Nothing
        Dim d As New Dictionary(Of String, String)
        For Each p In v.EnumerateObject()
            d(p.Name) = p.Value.STR
        Next
        Return d
    End Function

    <Extension>
    Public Function ReadDic_StrInt(j As JsonElement, key As String) As Dictionary(Of String, Integer)
        Dim d = j.ReadDic_StrStr(key)
        If d Is Nothing Then Return Nothing
        Return d.ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value.INT)
    End Function

    ''' <summary>Keys that are not GUIDs are left out.</summary>
    <Extension>
    Public Function ReadDic_GuidStr(j As JsonElement, key As String) As Dictionary(Of Guid, String)
        Dim d = j.ReadDic_StrStr(key)
        If d Is Nothing Then Return Nothing
        Dim r As New Dictionary(Of Guid, String)
        For Each kv In d
            If kv.Key.IsGUID Then r(kv.Key.ToGUID) = kv.Value
        Next
        Return r
    End Function

    ''' <summary>The value deserialized as <typeparamref name="T"/>; Nothing when the key is missing.</summary>
    <Extension>
    Public Function ReadGeneric(Of T)(j As JsonElement, key As String) As T
        Dim v As JsonElement
        If Not TryRead(j, key, v) Then Return Nothing
        Return v.Deserialize(Of T)()
    End Function

    ''' <summary>Whether the element holds a value (neither missing nor null).</summary>
    <Extension>
    Public Function IsNotNull(j As JsonElement) As Boolean
        Return j.ValueKind <> JsonValueKind.Undefined AndAlso j.ValueKind <> JsonValueKind.Null
    End Function

    <Extension>
    Public Function EsNulo(j As JsonElement) As Boolean
        Return Not j.IsNotNull
    End Function

#End Region

#Region " Converters "

    <Extension>
    Public Function STR(v As String) As String
        Return If(v, "")
    End Function

    <Extension>
    Public Function STR(v As Guid) As String
        Return v.ToString()
    End Function

    ''' <summary>"1" or "0", the form BOOL reads back.</summary>
    <Extension>
    Public Function STR(v As Boolean) As String
        Return If(v, "1", "0")
    End Function

    <Extension>
    Public Function STR(v As Integer) As String
        Return v.ToString(Inv)
    End Function

    <Extension>
    Public Function STR(v As Decimal) As String
        Return v.ToString(Inv)
    End Function

    ''' <summary>A string element's text, any other value as written in the JSON, "" when missing or null.</summary>
    <Extension>
    Public Function STR(j As JsonElement) As String
        Select Case j.ValueKind
            Case JsonValueKind.String : Return j.GetString()
            Case JsonValueKind.Undefined, JsonValueKind.Null : Return ""
            Case Else : Return j.GetRawText()
        End Select
    End Function

    ''' <summary>The whole number in the text; <paramref name="def"/> when it holds none.</summary>
    <Extension>
    Public Function INT(s As String, Optional def As Integer = 0) As Integer
        Dim n As Integer
        If Integer.TryParse(s, NumberStyles.Integer, Inv, n) Then Return n
        Return def
    End Function

    <Extension>
    Public Function INT(v As [Enum]) As Integer
        Return Convert.ToInt32(v, Inv)
    End Function

    ''' <summary>The number in the text (a point as decimal separator); <paramref name="def"/> when it holds none.</summary>
    <Extension>
    Public Function DEC(s As String, Optional def As Decimal = 0) As Decimal
        Return If(s.DEC_PN, def)
    End Function

    <Extension>
    Public Function DEC_PN(s As String) As Decimal?
        Dim n As Decimal
        If Decimal.TryParse(s, NumberStyles.Float, Inv, n) Then Return n
        Return Nothing
    End Function

    ''' <summary>True for "1", "si", "sí", "on", "yes" and "true" (any case); False for anything else.</summary>
    <Extension>
    Public Function BOOL(s As String) As Boolean
        Return If(s, "").Trim().LikeMIgnoreCase("1", "si", "sí", "on", "yes", "true")
    End Function

    ''' <summary>The GUID in the text; Guid.Empty when it is not one.</summary>
    <Extension>
    Public Function ToGUID(s As String) As Guid
        Dim g As Guid
        If Guid.TryParse(s, g) Then Return g
        Return Guid.Empty
    End Function

    Private ReadOnly DateFormats As String() = {"yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss.FFFFFFF",
        "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ssK", "yyyy-MM-ddTHH:mm:ss.FFFFFFFK", "yyyy-MM-dd HH:mm:ssK"}

    ''' <summary>Reads the database/API date forms ("2024-05-01 13:45:00", ISO with "T" and offset); Nothing when none fits.</summary>
    Private Function ParseDate(s As String, utc As Boolean) As Date?
        If s.IsEmpty Then Return Nothing
        Dim d As Date
        Dim styles = If(utc, DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal, DateTimeStyles.None)
        If Date.TryParseExact(s.Trim(), DateFormats, Inv, styles, d) Then Return d
        Return Nothing
    End Function

    ''' <summary>A database date-time read as UTC (Kind Utc); Nothing when the text is no date.</summary>
    <Extension>
    Public Function ToDateDesdeMySQLNulable_UTC(s As String) As Date?
        Return ParseDate(s, True)
    End Function

    ''' <summary>A database date-time read as it is written (Kind Unspecified); Nothing when the text is no date.</summary>
    <Extension>
    Public Function ToDateDesdeMySQLNulable_Local(s As String) As Date?
        Return ParseDate(s, False)
    End Function

    ''' <summary>A database date-time read as UTC; Date.MinValue when the text is no date.</summary>
    <Extension>
    Public Function ToDateDesdeMySQL_utc(s As String) As Date
        Return If(ParseDate(s, True), Date.MinValue)
    End Function

    <Extension>
    Public Function ToDateTime_UTC(s As String) As Date
        Return s.ToDateDesdeMySQL_utc
    End Function

    <Extension>
    Public Function ToDateTime_Local(s As String) As Date?
        Return ParseDate(s, False)
    End Function

    ''' <summary>The date part of the text; Date.MinValue when it is no date.</summary>
    <Extension>
    Public Function ToDate(s As String) As Date
        Return If(ParseDate(s, False), Date.MinValue).Date
    End Function

    ''' <summary>A time of day ("13:45" or "13:45:30") placed on today's date, as VirtualFormDTO reads times; Date.MinValue when it is no time.</summary>
    <Extension>
    Public Function ToTime(s As String) As Date
        Dim t As TimeSpan
        If s.IsNotEmpty AndAlso TimeSpan.TryParseExact(s.Trim(), {"hh\:mm\:ss", "hh\:mm", "hh\:mm\:ss\.FFFFFFF"}, Inv, t) Then Return Date.Today.Add(t)
        Return If(ParseDate(s, False), Date.MinValue)
    End Function

    <Extension>
    Public Function ToDateOnly(d As Date) As DateOnly
        Return DateOnly.FromDateTime(d)
    End Function

    ''' <summary>
    ''' The inverse of TimeZoneHelper.ToLocalTime_PN: a wall-clock time in the zone to UTC. Nothing
    ''' stays Nothing; an unknown zone is the default zone, as in GetTimeZone.
    ''' </summary>
    <Extension>
    Public Function ToUTC_PN(d As Date?, timeZoneId As String) As Date?
        If Not d.HasValue Then Return Nothing
        Return ToUtcTime(Date.SpecifyKind(d.Value, DateTimeKind.Unspecified), timeZoneId)
    End Function

    ''' <summary>Rounded half away from zero, as money is: 2.345 to 2 places gives 2.35.</summary>
    <Extension>
    Public Function RoundMoney(d As Decimal, decimals As Integer) As Decimal
        Return Math.Round(d, decimals, MidpointRounding.AwayFromZero)
    End Function

#End Region

#Region " ToSQL and ToJSON "

    ' The Boolean each ToSQL form takes asks for the text in single quotes (quotes inside doubled),
    ' ready for a SQL statement; every caller passes False and gets the bare text.

    Private Function Quote(text As String, quoted As Boolean) As String
        Return If(quoted, "'" & text.Replace("'", "''") & "'", text)
    End Function

    ''' <summary>"yyyy-MM-dd HH:mm:ss".</summary>
    <Extension>
    Public Function ToSQL(d As Date, Optional quoted As Boolean = False) As String
        Return Quote(d.ToString("yyyy-MM-dd HH:mm:ss", Inv), quoted)
    End Function

    ''' <summary>As ToSQL(Date); Nothing gives "".</summary>
    <Extension>
    Public Function ToSQL(d As Date?, quoted As Boolean) As String
        Return If(d.HasValue, d.Value.ToSQL(quoted), "")
    End Function

    <Extension>
    Public Function ToSQL(d As DateOnly, quoted As Boolean) As String
        Return Quote(d.ToString("yyyy-MM-dd", Inv), quoted)
    End Function

    <Extension>
    Public Function ToSQL(t As TimeOnly, quoted As Boolean) As String
        Return Quote(t.ToString("HH:mm:ss", Inv), quoted)
    End Function

    <Extension>
    Public Function ToSQL(g As Guid, quoted As Boolean) As String
        Return Quote(g.ToString(), quoted)
    End Function

    <Extension>
    Public Function ToSQL(b As Boolean) As String
        Return b.STR
    End Function

    <Extension>
    Public Function ToSQL(n As Integer) As String
        Return n.STR
    End Function

    <Extension>
    Public Function ToSQL(n As Decimal) As String
        Return n.STR
    End Function

    ''' <summary>"yyyy-MM-dd".</summary>
    <Extension>
    Public Function ToSQL_Date(d As DateOnly, Optional quoted As Boolean = False) As String
        Return d.ToSQL(quoted)
    End Function

    <Extension>
    Public Function ToSQL_Date(d As Date, quoted As Boolean) As String
        Return DateOnly.FromDateTime(d).ToSQL(quoted)
    End Function

    <Extension>
    Public Function ToSQL_Date_Nullable(d As Date?, quoted As Boolean) As String
        Return If(d.HasValue, d.Value.ToSQL_Date(quoted), "")
    End Function

    ''' <summary>"HH:mm"; Nothing gives "".</summary>
    <Extension>
    Public Function ToSQL_Time(d As Date?, quoted As Boolean) As String
        Return If(d.HasValue, Quote(d.Value.ToString("HH:mm", Inv), quoted), "")
    End Function

    ''' <summary>"HH:mm:ss".</summary>
    <Extension>
    Public Function ToSQL_HoraConSegundos(d As Date, quoted As Boolean) As String
        Return Quote(d.ToString("HH:mm:ss", Inv), quoted)
    End Function

    <Extension>
    Public Function ToSQL_DateTime(d As Date, quoted As Boolean) As String
        Return d.ToSQL(quoted)
    End Function

    ''' <summary>The time of day, "HH:mm:ss".</summary>
    <Extension>
    Public Function ToTimeMYSQL(d As Date, quoted As Boolean) As String
        Return d.ToSQL_HoraConSegundos(quoted)
    End Function

    <Extension>
    Public Function ToJSON(n As Decimal) As String
        Return n.ToString(Inv)
    End Function

    <Extension>
    Public Function ToJSON(n As Integer) As String
        Return n.ToString(Inv)
    End Function

    <Extension>
    Public Function ToJSON(b As Boolean) As String
        Return If(b, "true", "false")
    End Function

    ''' <summary>A JSON array of the texts (escaped, quoted); Nothing gives "[]".</summary>
    <Extension>
    Public Function ToJSON_PN(items As IEnumerable(Of String)) As String
        Return JsonArray(items, Function(s) Web.HttpUtility.JavaScriptStringEncode(s, True))
    End Function

    <Extension>
    Public Function ToJSON_PN(items As IEnumerable(Of Integer)) As String
        Return JsonArray(items, Function(n) n.ToJSON)
    End Function

    <Extension>
    Public Function ToJSON_PN(items As IEnumerable(Of Decimal)) As String
        Return JsonArray(items, Function(n) n.ToJSON)
    End Function

    <Extension>
    Public Function ToJSON_PN(items As IEnumerable(Of Boolean)) As String
        Return JsonArray(items, Function(b) b.ToJSON)
    End Function

    ''' <summary>A JSON array of the builders' texts; a Nothing builder is null.</summary>
    <Extension>
    Public Function ToJSON_PN(items As IEnumerable(Of JsonStringBuilderC)) As String
        Return JsonArray(items, Function(b) If(b Is Nothing, "null", b.ToJson))
    End Function

    Private Function JsonArray(Of T)(items As IEnumerable(Of T), write As Func(Of T, String)) As String
        If items Is Nothing Then Return "[]"
        Return "[" & String.Join(",", items.Select(write)) & "]"
    End Function

#End Region

#Region " Collections "

    ''' <summary>Nothing or no items. Covers lists, arrays, dictionaries and any sequence.</summary>
    <Extension>
    Public Function IsEmpty(Of T)(items As IEnumerable(Of T)) As Boolean
        Return items Is Nothing OrElse Not items.Any()
    End Function

    <Extension>
    Public Function IsNotEmpty(Of T)(items As IEnumerable(Of T)) As Boolean
        Return Not items.IsEmpty
    End Function

    <Extension>
    Public Function HasContent(Of T)(items As IEnumerable(Of T)) As Boolean
        Return Not items.IsEmpty
    End Function

    ''' <summary>The items, or none when the list is Nothing.</summary>
    <Extension>
    Public Function OrEmpty(Of T)(items As IEnumerable(Of T)) As IEnumerable(Of T)
        Return If(items, Enumerable.Empty(Of T)())
    End Function

    ''' <summary>The value under the key; <paramref name="def"/> when the key, the dictionary or the key itself is missing.</summary>
    <Extension>
    Public Function GetM(Of K, V)(d As Dictionary(Of K, V), key As K, Optional def As V = Nothing) As V
        Dim value As V = Nothing
        If d IsNot Nothing AndAlso key IsNot Nothing AndAlso d.TryGetValue(key, value) Then Return value
        Return def
    End Function

    ''' <summary>The item at the index; Nothing when the array is shorter or Nothing.</summary>
    <Extension>
    Public Function GetM(Of T)(a As T(), index As Integer) As T
        If a Is Nothing OrElse index < 0 OrElse index >= a.Length Then Return Nothing
        Return a(index)
    End Function

    ''' <summary>Appends the item to the list under the key, creating the list the first time.</summary>
    <Extension>
    Public Sub AddM(Of K, V)(d As Dictionary(Of K, List(Of V)), key As K, item As V)
        Dim list As List(Of V) = Nothing
        If Not d.TryGetValue(key, list) Then
            list = New List(Of V)
            d.Add(key, list)
        End If
        list.Add(item)
    End Sub

    Public Sub AddOrUpdate(d As Dictionary(Of String, String), key As String, value As String)
        d(key) = value
    End Sub

    ''' <summary>The larger of the two (Int32.Max is static and would take the receiver for a type).</summary>
    <Extension>
    Public Function Max(a As Integer, b As Integer) As Integer
        Return Math.Max(a, b)
    End Function

    ''' <summary>One difference found when two versions of an object are compared.</summary>
    Public Class DifferenceDetail
    End Class

#End Region

#Region " Objects "

    ' x.IsNotNull / x.IsNull on class instances need an extension. VB binds a plain IsNotNull(x)
    ' written inside a class to Me.IsNotNull(x) as soon as such an extension exists, so the forms
    ' that take a second argument answer for that argument, not for Me.

    Private Function HasValue(value As Object) As Boolean
        If TypeOf value Is JsonElement Then Return DirectCast(value, JsonElement).IsNotNull
        Return value IsNot Nothing
    End Function

    ''' <summary>A plain call on any value (a boxed JsonElement must hold a value).</summary>
    Public Function IsNotNull(value As Object) As Boolean
        Return HasValue(value)
    End Function

    <Extension>
    Public Function IsNotNull(Of T As Class)(o As T) As Boolean
        Return o IsNot Nothing
    End Function

    <Extension>
    Public Function IsNotNull(Of T As Class)(self As T, value As Object) As Boolean
        Return HasValue(value)
    End Function

    Public Function IsNull(value As Object) As Boolean
        Return Not HasValue(value)
    End Function

    <Extension>
    Public Function IsNull(Of T As Class)(o As T) As Boolean
        Return o Is Nothing
    End Function

    <Extension>
    Public Function IsNull(Of T As Class)(self As T, value As Object) As Boolean
        Return Not HasValue(value)
    End Function

#End Region

#Region " Guards "

    Public Sub ThrowIf_IsEmpty(value As String, paramName As String)
        If value.IsEmpty Then Throw New ArgumentException($"{paramName} is empty.", paramName)
    End Sub

    Public Sub ThrowIf_IsEmpty(value As Guid, paramName As String)
        If value = Guid.Empty Then Throw New ArgumentException($"{paramName} is empty.", paramName)
    End Sub

    Public Sub ThrowIf_IsNull(value As Object, paramName As String)
        If value Is Nothing Then Throw New ArgumentNullException(paramName, $"{paramName} is null.")
    End Sub

    ''' <summary>Only absolute http and https addresses pass.</summary>
    Public Sub ThrowIf_IsNotUrl(value As String, paramName As String)
        Dim uri As Uri = Nothing
        If Not (Uri.TryCreate(value, UriKind.Absolute, uri) AndAlso (uri.Scheme = Uri.UriSchemeHttp OrElse uri.Scheme = Uri.UriSchemeHttps)) Then
            Throw New ArgumentException($"{paramName} is not a valid URL.", paramName)
        End If
    End Sub

    Public Sub ThrowIf_IsNotEmail(value As String, paramName As String)
        If Not value.IsEmail Then Throw New ArgumentException($"{paramName} is not a valid e-mail.", paramName)
    End Sub

    Public Sub ThrowIf_HasUpperCase(value As String, paramName As String)
        If value IsNot Nothing AndAlso value.Any(AddressOf Char.IsUpper) Then Throw New ArgumentException($"{paramName} cannot contain upper-case letters.", paramName)
    End Sub

#End Region

#Region " Files and web "

    ''' <summary>Creates the folder if it is missing; False when it can't be made.</summary>
    Public Function TryMkdir(path As String) As Boolean
        Try
            IO.Directory.CreateDirectory(path)
            Return True
        Catch
            Return False
        End Try
    End Function

    Private ReadOnly ContentTypes As New FileExtensionContentTypeProvider()

    ''' <summary>The content type for the file's extension; "application/octet-stream" when unknown.</summary>
    Public Function GetMimeType(fileName As String) As String
        Dim type As String = Nothing
        If fileName IsNot Nothing AndAlso ContentTypes.TryGetContentType(fileName, type) Then Return type
        Return "application/octet-stream"
    End Function

    ''' <summary>The client's address: the first X-Forwarded-For entry when a proxy set one, else the connection's.</summary>
    Public Function GetUserIP(ctx As HttpContext) As String
        Dim forwarded = ctx.Request.Headers("X-Forwarded-For").ToString()
        If forwarded.IsNotEmpty Then Return forwarded.Split(","c)(0).Trim()
        Return If(ctx.Connection.RemoteIpAddress?.ToString(), "")
    End Function

    ''' <summary>
    ''' Descomprime datos utilizando el formato GZip.
    ''' </summary>
    ''' <param name="data">Un array de bytes que representa los datos comprimidos.</param>
    ''' <returns>Un array de bytes que representa los datos descomprimidos.</returns>
    <Extension>
    Public Function Gzip_Decompress(data As Byte()) As Byte()
        Using inputStream As New MemoryStream(data)
            Using gzip As New Compression.GZipStream(inputStream, Compression.CompressionMode.Decompress)
                Using decompressedStream As New MemoryStream()
                    gzip.CopyTo(decompressedStream)
                    Return decompressedStream.ToArray()
                End Using
            End Using
        End Using
    End Function

#End Region

End Module
