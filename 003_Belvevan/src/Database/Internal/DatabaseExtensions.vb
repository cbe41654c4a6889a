Namespace Database.Internal
Module DatabaseExtensions

#Region "PG"

    ''Elimina todos los caracteres que haya en el extremo del texto
    <Runtime.CompilerServices.Extension()> Friend Function QueNoTermineEn(ByVal texto As String, ByVal finCadena As Char) As String

        ' Strips every trailing copy of the character, so "abc;;" becomes "abc". In VB, Nothing
        ' compares equal to "", so it is returned as it is.
        Do While texto <> "" AndAlso texto.Chars(texto.Length - 1).Equals(finCadena)
            'ultimo caracter sea igual al dado, se elimina
            texto = texto.Remove(texto.Length - 1, 1)
        Loop

        'y una vez ya se hayan quito todos los que haya se devuelve el texto actual sin los caracteres eliminados
        Return texto
    End Function

    ''Elimina todos los primeros caracteres hasta llegar al indicados indicados
    <Runtime.CompilerServices.Extension()> Friend Function EliminarInicio(ByVal source As String, ByVal charsToRemove As Integer) As String
        If source = "" Then Return ""
        If charsToRemove = 0 Then Return source
        ' Removing exactly the whole length goes through Substring and also yields "".
        If charsToRemove > source.Length Then Return ""
        Return source.Substring(charsToRemove, source.Length - charsToRemove)
    End Function

    <Runtime.CompilerServices.Extension()> Friend Function ContainsIgnoreCase(ByVal source As String, ByVal value As String) As Boolean
        ' Ordinal comparison, so the current culture does not change the casing rules.
        Return source.IndexOf(value, 0, StringComparison.OrdinalIgnoreCase) > -1
    End Function

    ''check "NOT IsNullOrEmpty" LIKE value.isempty
    <Runtime.CompilerServices.Extension()> Friend Function IsEmpty(ByVal value As String) As Boolean
        Return String.IsNullOrEmpty(value)
    End Function

    ''check "NOT count > 0" LIKE list.isEmpty
    <Runtime.CompilerServices.Extension()> Friend Function IsEmpty(Of T)(ByVal value As List(Of T)) As Boolean
        ' Nothing counts as empty in every IsEmpty overload.
        Return value Is Nothing OrElse value.Count = 0
    End Function

    ''check "NOT count > 0" LIKE list.isEmpty
    <Runtime.CompilerServices.Extension()> Friend Function IsEmpty(Of T)(ByVal value As IEnumerable(Of T)) As Boolean
        Return value Is Nothing OrElse value.Count = 0
    End Function

    ''check "NOT count > 0" LIKE list.isEmpty
    <Runtime.CompilerServices.Extension()> Friend Function IsEmpty(Of T)(ByVal value As T()) As Boolean
        Return value Is Nothing OrElse value.Length = 0
    End Function

    ''check "count > 0 AND NOT IsNullOrEmpty" like IsNotEmpty
    <Runtime.CompilerServices.Extension()> Friend Function IsNotEmpty(Of T)(ByVal value As T()) As Boolean
        Return Not IsEmpty(value)
    End Function


#End Region

#Region "CONVERSIONES A STRING"

    ''' <summary>
    ''' A missing key, a Nothing dictionary and an empty dictionary all give the default of V. For
    ''' value types, this looks the same as a stored zero.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> Friend Function GetM(Of K, V)(ByVal dict As Dictionary(Of K, V), ByVal key As K) As V
        If dict Is Nothing OrElse dict.Count = 0 Then Return Nothing
        Dim value As V = Nothing
        If dict.TryGetValue(key, value) Then Return value
        Return Nothing
    End Function

#End Region

#Region "CONVERSIONES DE OTRROS TIPOS A STRING"


    ''dateonly a sql
    <Runtime.CompilerServices.Extension()> Friend Function ToSQL_Date(ByVal value As Date) As String
        ' Invariant culture keeps the dash separators whatever the machine's locale is.
        Return value.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''datetime a sql
    <Runtime.CompilerServices.Extension()> Friend Function ToSQL(ByVal value As Date) As String
        ' HH is the 24-hour clock. There are no fractional seconds and no time zone.
        Return value.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
    End Function


    <Runtime.CompilerServices.Extension()> Friend Function STR(ByVal value As Boolean) As String
        Return If(value = False, "0", "1")
    End Function

#End Region

#Region "CONVERSIONES A OTROS TIPOS"

    ''' <summary>
    ''' The fallback is returned for Nothing, empty text, non-numeric text and values outside the
    ''' Integer range.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> Friend Function INT(ByVal source As String, fallback As Integer) As Integer
        Dim s As Integer
        If Integer.TryParse(source, s) Then Return s
        Return fallback
    End Function

    ''#0 / #1 => true(#1) / false(#0)
    <Runtime.CompilerServices.Extension()> Friend Function BOOL(ByVal source As String) As Boolean

        ' Also catches Nothing. The text is not trimmed, so " 1" is False.
        If source = "" Then Return False

        ''#0 / #1 => true(#1) / false(#0)
        If source.Equals("1") Then Return True
        If source.Equals("0") Then Return False

        ''en castellano, ingles, teniendo en cuenta los "si,sí,yes",true",
        If source.Length = 2 Then
            ''toma valor "si" "sí" "on"
            Return source.Equals("si", StringComparison.OrdinalIgnoreCase) OrElse source.Equals("sí", StringComparison.OrdinalIgnoreCase) OrElse source.Equals("on", StringComparison.OrdinalIgnoreCase)
        ElseIf source.Length = 3 Then
            ''toma valor "yes"
            Return source.Equals("yes", StringComparison.OrdinalIgnoreCase)
        ElseIf source.Length = 4 Then
            ''toma valor "true"
            Return source.Equals("true", StringComparison.OrdinalIgnoreCase)
        Else
            ' Any other length, or any unlisted word, means False.
            Return False
        End If
    End Function

#End Region

End Module
End Namespace
