''' <summary>
''' Helpers that check and compare what users type.
''' </summary>
Public Class ValidationUtils

    ''' <summary>
    ''' The key place names are compared by: without accents, lower case, trimmed, and with runs of
    ''' spaces made one. " Ramirás " and "RAMIRAS" give the same key.
    ''' </summary>
    Public Shared Function NormalizeLocationName(name As String) As String
        Dim parts = RemoveAccents(name).ToLowerInvariant().Split(CType(Nothing, Char()), StringSplitOptions.RemoveEmptyEntries)
        Return String.Join(" ", parts)
    End Function

End Class
