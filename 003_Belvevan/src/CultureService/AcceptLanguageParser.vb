' Chooses a CultureInfo from an Accept-Language header value. The value is split on commas, and
' each entry is split into a language tag and an optional q weight. Entries are then ordered by
' weight, and the first tag .NET recognises becomes the result. An empty header, no usable tag or
' any unexpected exception yields Nothing.
Imports System.Globalization

Namespace CultureService
Friend NotInheritable Class AcceptLanguageParser
    Private Sub New()
    End Sub

    Public Shared Function TryParse(acceptLanguage As String) As CultureInfo
        Try
            If String.IsNullOrWhiteSpace(acceptLanguage) Then
                Return Nothing
            End If

            ' OrderByDescending is a stable sort, so entries with equal weights keep their header
            ' order. For example, "fr;q=0.5, en-US, de" is tried as en-US, then de, then fr.
            Dim tokens = acceptLanguage.
                         Split(","c, StringSplitOptions.RemoveEmptyEntries Or StringSplitOptions.TrimEntries).
                         Select(AddressOf ParseLanguageToken).
                         OrderByDescending(Function(x) x.Item2).
                         ToList()

            For Each token In tokens
                Try
                    Return New CultureInfo(token.Item1)
                Catch ex As CultureNotFoundException
                    ' An unknown tag throws CultureNotFoundException, and the loop moves on to the
                    ' next tag by weight.
                    Continue For
                End Try
            Next

            Return Nothing
        Catch
            Return Nothing
        End Try
    End Function

    Private Shared Function ParseLanguageToken(raw As String) As (String, Double)
        If String.IsNullOrWhiteSpace(raw) Then
            Return (String.Empty, 0.0)
        End If

        ' Only the first parameter after the tag is read. "en;q=0.8" gives parts ("en", "q=0.8").
        Dim parts As String() = raw.Split(";"c, StringSplitOptions.TrimEntries)

        If parts.Length = 0 Then
            Return (String.Empty, 0.0)
        End If

        Dim language = parts(0)

        If String.IsNullOrWhiteSpace(language) Then
            Return (String.Empty, 0.0)
        End If

        Dim quality As Double = 1.0

        If parts.Length > 1 Then
            quality = ExtractQualityValue(parts(1))
        End If

        Return (language, quality)
    End Function

    ''' <summary>
    ''' A missing parameter, one that is not q, or one that does not parse counts as full weight
    ''' 1.0. AllowDecimalPoint permits no sign, so "q=-1" falls through to 1.0. A parsed "q=3" is
    ''' clamped to 1.0.
    ''' </summary>
    Private Shared Function ExtractQualityValue(qualityPart As String) As Double
        If String.IsNullOrWhiteSpace(qualityPart) Then
            Return 1.0
        End If

        If Not qualityPart.StartsWith("q=", StringComparison.OrdinalIgnoreCase) Then
            Return 1.0
        End If

        If qualityPart.Length <= 2 Then
            Return 1.0
        End If

        Dim qualityValue As Double

        If Double.TryParse(qualityPart.Substring(2), NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, qualityValue) Then
            Return Math.Clamp(qualityValue, 0.0, 1.0)
        End If

        Return 1.0
    End Function
End Class
End Namespace
