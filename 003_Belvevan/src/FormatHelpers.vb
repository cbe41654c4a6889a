Option Strict On
Option Explicit On

Imports System.Globalization
Imports System.Text

''' <summary>
''' Spanish UI formatters. Numbers are written with the invariant culture, so the decimal separator
''' is always a point whatever the server culture. Overloads with returnValue and returnSymbol fill
''' them with the number and unit finally chosen, even after passing the value on to a larger unit.
''' </summary>
Public Module FormatHelpers

    ' =========================
    ' Núcleo: Redondeo genérico
    ' =========================
    ' Este método es la base de todo el formateo numérico del sistema.
    ' Forzamos el redondeo "away from zero" (matemático, no bancario)
    ' para evitar errores contables y visuales.

    Private Function Round(value As Decimal, decimalPlaces As Integer) As Decimal
        ' With 2 places, 2.345 gives 2.35 and -2.345 gives -2.35, where banker's rounding would
        ' give 2.34.
        Return Math.Round(value, decimalPlaces, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>
    ''' Only exactly 1 is singular. Zero and every other value take the plural, e.g. "0 segundos".
    ''' </summary>
    Private Function FormatUnit(value As Integer, singular As String, plural As String) As String
        Return If(value = 1, singular, plural)
    End Function

#Region "Helpers por rol (UI)"
    'Este helper decide como mostrar un valor numerico en la interfaz segun el tipo de rol del campo.
    <Runtime.CompilerServices.Extension>
    Public Function FormatByRolePn(format As FieldFormatE, role As RoleFieldE, value As String) As String
        ' Only BOOL is translated, and only the text "1" becomes "Sí". Any other text, including
        ' empty or "true", becomes "No". The role is not consulted here.
        Select Case format
            Case FieldFormatE.BOOL
                Return If(value = "1", "Sí", "No")
            Case Else
                Return value
        End Select
    End Function
    ''' <summary>
    ''' Every branch passes abbreviated and useDecimals as True. Unlisted roles return an empty
    ''' string and leave returnValue and returnSymbol as passed in.
    ''' </summary>
    Public Function FormatByRolePn(role As RoleFieldE, value As Decimal,
                      Optional ByRef returnValue As Decimal = Nothing,
                      Optional ByRef returnSymbol As String = "") As String
        Select Case role
            Case RoleFieldE.Horas
                Return FormatHoursReadable(value, True, True, returnValue, returnSymbol)

            Case RoleFieldE.Segundos
                Return FormatSeconds(value, True, True, returnValue, returnSymbol)

            Case RoleFieldE.Milisegundos
                ' Convert.ToInt64 rounds a fractional value to the nearest integer, ties to even,
                ' so 2.5 ms becomes 2. Values outside the Long range throw OverflowException.
                Return FormatMillisecondsReadable(Convert.ToInt64(value), True, True, returnValue, returnSymbol)

            Case RoleFieldE.Minutos
                Return FormatMinutesReadable(value, True, True, returnValue, returnSymbol)

            Case RoleFieldE.Byesx
                ' Convert.ToInt64 rounds a fractional value to the nearest integer, ties to even.
                ' Values outside the Long range throw OverflowException.
                Return FormatSizeBytes(Convert.ToInt64(value), returnValue, returnSymbol)

            Case RoleFieldE.Megabytesx
                Return FormatSizeMegabytes(value, returnValue, returnSymbol)

            Case RoleFieldE.Gigabytex
                Return FormatSizeGigabytes(value, returnValue, returnSymbol)

            Case Else
                Return String.Empty
        End Select
    End Function
#End Region

#Region "Milisegundos"
    ''' <summary>
    ''' Versión legible de los milisegundos.
    ''' </summary>
    ''' <param name="milliseconds">milisegundos</param>
    ''' <param name="abbreviated">si se debe abreviar la unidad de tiempo</param>
    ''' <param name="useDecimals">si se deben usar los decimales o formatear a un entero (2 decimales)</param>
    ''' <param name="returnValue">el valor a mostrar</param>
    ''' <param name="returnSymbol">la unidad de tiempo a mostrar</param>
    ''' <returns>versión legible de los milisegundos</returns>
    ''' <remarks></remarks>
    Public Function FormatMillisecondsReadable(milliseconds As Long,
                                           Optional abbreviated As Boolean = False,
                                           Optional useDecimals As Boolean = True,
                                           Optional ByRef returnValue As Decimal = Nothing,
                                           Optional ByRef returnSymbol As String = "") As String
        ' Below 1000 ms the integer is shown as is, and useDecimals has no effect. Negative values
        ' always stay here. From 1000 on, 1500 ms becomes 1.5 s, shown as "1.50 seg.".
        If milliseconds >= 1000 Then
            Return FormatSeconds(milliseconds / 1000D, abbreviated, useDecimals, returnValue, returnSymbol)
        Else
            returnValue = milliseconds
            returnSymbol = If(abbreviated, "ms", If(milliseconds = 1, "milisegundo", "milisegundos"))
            Return milliseconds.ToString() & " " & returnSymbol
        End If
    End Function

#End Region

#Region "Segundos"
    ''' <summary>
    ''' Versión legible de los segundos.
    ''' </summary>
    ''' <param name="seconds">segundos</param>
    ''' <param name="abbreviated">si se debe abreviar la unidad de tiempo</param>
    ''' <param name="useDecimals">si se deben usar los decimales o formatear a un entero (2 decimales)</param>
    ''' <param name="returnValue">el valor a mostrar</param>
    ''' <param name="returnSymbol">la unidad de tiempo a mostrar</param>
    ''' <returns>versión legible de los segundos</returns>
    ''' <remarks></remarks>
    Public Function FormatSeconds(seconds As Decimal,
                                  Optional abbreviated As Boolean = False,
                                  Optional useDecimals As Boolean = True,
                                  Optional ByRef returnValue As Decimal = Nothing,
                                  Optional ByRef returnSymbol As String = "") As String
        ' The comparison is strict, so exactly 120 s stays in seconds and 90 s shows "90.00 seg.".
        ' Above that, 150 s becomes 2.5 min, shown as "2.50 min.".
        If seconds > 120 Then
            Return FormatMinutesReadable(seconds / 60D, abbreviated, useDecimals, returnValue, returnSymbol)
        Else
            returnValue = seconds

            Const UNIT_SECOND As String = "segundo"
            Const UNIT_SECOND_ABBR As String = "seg."
            Const UNIT_SECONDS As String = "segundos"
            Const UNIT_SECONDS_ABBR As String = "seg."

            ' The abbreviation is the same for singular and plural.
            Dim UnitSg As String = If(abbreviated, UNIT_SECOND_ABBR, UNIT_SECOND)
            Dim UnitPl As String = If(abbreviated, UNIT_SECONDS_ABBR, UNIT_SECONDS)

            ' Singular is decided on the unrounded value, so -1 is singular but 1.004 shows "1.00
            ' seg." in the plural form.
            Dim absSeconds = Math.Abs(seconds)
            If absSeconds = 1 Then
                returnSymbol = UnitSg
            Else
                returnSymbol = UnitPl
            End If

            ' With useDecimals off, 2.5 becomes "3" and 119.5 becomes "120" because rounding is
            ' away from zero.
            Dim decimals As Integer = If(useDecimals, 2, 0)

            Dim redondeado As Decimal = Round(seconds, decimals)

            ' The text is rounded but returnValue keeps the unrounded seconds.
            Return redondeado.ToString("F" & decimals, CultureInfo.InvariantCulture) & " " & returnSymbol
        End If
    End Function

#End Region

#Region "Minutos"
    ''' <summary>
    ''' Versión legible de los minutos.
    ''' </summary>
    ''' <param name="minutes">minutos</param>
    ''' <param name="abbreviated">si se debe abreviar la unidad de tiempo</param>
    ''' <param name="useDecimals">si se deben usar los decimales o formatear a un entero (2 decimales)</param>
    ''' <param name="returnValue">el valor a mostrar</param>
    ''' <param name="returnSymbol">la unidad de tiempo a mostrar</param>
    ''' <returns>versión legible de los minutos</returns>
    ''' <remarks></remarks>
    Public Function FormatMinutesReadable(minutes As Decimal,
                                          Optional abbreviated As Boolean = False,
                                          Optional useDecimals As Boolean = True,
                                          Optional ByRef returnValue As Decimal = Nothing,
                                          Optional ByRef returnSymbol As String = "") As String
        ' Exactly 60 stays "60.00 min.". Above that, 90 min becomes 1.5 h.
        If minutes > 60 Then
            Return FormatHoursReadable(minutes / 60D, abbreviated, useDecimals, returnValue, returnSymbol)
        Else
            returnValue = minutes

            Const UNIT_MINUTE As String = "minuto"
            Const UNIT_MINUTE_ABBREVIATED As String = "min."
            Const UNIT_MINUTES As String = "minutos"
            Const UNIT_MINUTES_ABBR As String = "min."

            Dim UnitSg As String = If(abbreviated, UNIT_MINUTE_ABBREVIATED, UNIT_MINUTE)
            Dim UnitPl As String = If(abbreviated, UNIT_MINUTES_ABBR, UNIT_MINUTES)

            Dim absMinutes = Math.Abs(minutes)
            If absMinutes = 1 Then
                returnSymbol = UnitSg
            Else
                returnSymbol = UnitPl
            End If

            Dim decimals As Integer = If(useDecimals, 2, 0)

            Dim redondeado As Decimal = Round(minutes, decimals)

            Return redondeado.ToString("F" & decimals, CultureInfo.InvariantCulture) & " " & returnSymbol
        End If
    End Function

#End Region

#Region "Horas"

    ''' <summary>
    ''' Versión legible de las horas.
    ''' </summary>
    ''' <param name="hours">horas</param>
    ''' <param name="abbreviated">si se debe abreviar la unidad de tiempo</param>
    ''' <param name="useDecimals">si se deben usar los decimales o formatear a un entero (2 decimales)</param>
    ''' <param name="returnValue">el valor a mostrar</param>
    ''' <param name="returnSymbol">la unidad de tiempo a mostrar</param>
    ''' <returns>versión legible de las horas</returns>
    ''' <remarks></remarks>
    Public Function FormatHoursReadable(hours As Decimal,
                                        Optional abbreviated As Boolean = False,
                                        Optional useDecimals As Boolean = True,
                                        Optional ByRef returnValue As Decimal = Nothing,
                                        Optional ByRef returnSymbol As String = "") As String
        ' Above 120 h, 150 h becomes 6.25 days. The abbreviated flag is not passed on, so days,
        ' months and years always use full words.
        If hours > 120 Then
            Return FormatDaysReadable(hours / 24D, useDecimals, returnValue, returnSymbol)
        Else
            returnValue = hours

            Const UNIT_HOUR As String = "hora"
            Const UNIT_HOUR_ABBREVIATED As String = "hr."
            Const UNIT_HOURS As String = "horas"
            Const UNIT_HOURS_ABBR As String = "hr."

            Dim UnitSg As String = If(abbreviated, UNIT_HOUR_ABBREVIATED, UNIT_HOUR)
            Dim UnitPl As String = If(abbreviated, UNIT_HOURS_ABBR, UNIT_HOURS)


            Dim absHours = Math.Abs(hours)
            If absHours = 1 Then
                returnSymbol = UnitSg
            Else
                returnSymbol = UnitPl
            End If

            Dim decimals As Integer = If(useDecimals, 2, 0)

            Dim redondeado As Decimal = Round(hours, decimals)

            Return redondeado.ToString("F" & decimals, CultureInfo.InvariantCulture) & " " & returnSymbol
        End If
    End Function

#End Region

#Region "Días"
    ''' <summary>
    ''' Versión legible de los días.
    ''' </summary>
    ''' <param name="days">días</param>
    ''' <param name="useDecimals">si se deben usar los decimales o formatear a un entero (2 decimales)</param>
    ''' <param name="returnValue">el valor a mostrar</param>
    ''' <param name="returnSymbol">la unidad de tiempo a mostrar</param>
    ''' <returns>versión legible de los días</returns>
    ''' <remarks></remarks>
    Public Function FormatDaysReadable(days As Decimal,
                                       Optional useDecimals As Boolean = True,
                                       Optional ByRef returnValue As Decimal = Nothing,
                                       Optional ByRef returnSymbol As String = "") As String
        ' The year check must come first. Above 365 days the result is whole years, floored, and
        ' useDecimals is ignored, so 400 days shows "1 año". From 32 to 365 days the value is
        ' divided into 31-day months: 62 days gives 2 meses, 365 days gives 11.77 meses.
        If days > 365 Then
            Return FormatYearsReadable(CLng(Math.Floor(days / 365D)), returnValue, returnSymbol)
        ElseIf days > 31 Then
            Return FormatMonthsReadable(days / 31D, useDecimals, returnValue, returnSymbol)
        Else
            returnValue = days
            Const UNIT_DAY As String = "día"
            Const UNIT_DAYS As String = "días"
            Dim absDays = Math.Abs(days)
            returnSymbol = If(absDays = 1, UNIT_DAY, UNIT_DAYS)

            Dim decimals As Integer = If(useDecimals, 2, 0)

            Dim redondeado As Decimal = Round(days, decimals)

            Return redondeado.ToString("F" & decimals, CultureInfo.InvariantCulture) & " " & returnSymbol
        End If

    End Function

#End Region

#Region "Meses"
    ''' <summary>
    ''' Versión legible de los meses.
    ''' </summary>
    ''' <param name="months">meses</param>
    ''' <param name="useDecimals">si se deben usar los decimales o formatear a un entero (2 decimales)</param>
    ''' <param name="returnValue">el valor a mostrar</param>
    ''' <param name="returnSymbol">la unidad de tiempo a mostrar</param>
    ''' <returns>versión legible de los meses</returns>
    ''' <remarks></remarks>
    Public Function FormatMonthsReadable(months As Decimal,
                                         Optional useDecimals As Boolean = True,
                                         Optional ByRef returnValue As Decimal = Nothing,
                                         Optional ByRef returnSymbol As String = "") As String
        ' From FormatDaysReadable months never exceed 365/31, about 11.77, so this branch is
        ' reached only by direct calls. 30 months floors to "2 años".
        If months > 12 Then
            Return FormatYearsReadable(CLng(Math.Floor(months / 12D)), returnValue, returnSymbol)
        Else
            returnValue = months
            Const UNIT_MONTH As String = "mes"
            Const UNIT_MONTHS As String = "meses"
            Dim absMonths = Math.Abs(months)
            returnSymbol = If(absMonths = 1, UNIT_MONTH, UNIT_MONTHS)

            Dim decimals As Integer = If(useDecimals, 2, 0)

            Dim redondeado As Decimal = Round(months, decimals)

            Return redondeado.ToString("F" & decimals, CultureInfo.InvariantCulture) & " " & returnSymbol
        End If
    End Function
#End Region

#Region "Years"

    ''' <summary>
    ''' Versión legible de los años.
    ''' </summary>
    ''' <param name="years">años</param>
    ''' <param name="returnValue">el valor a mostrar</param>
    ''' <param name="returnSymbol">la unidad de tiempo a mostrar</param>
    ''' <returns>versión legible de los años</returns>
    ''' <remarks></remarks>
    Public Function FormatYearsReadable(years As Long,
                                        Optional ByRef returnValue As Decimal = Nothing,
                                        Optional ByRef returnSymbol As String = "") As String
        ' Always a whole number with no decimals, and returnValue receives that same integer.
        returnValue = years

        Const UNIT_YEAR As String = "año"
        Const UNIT_YEARS As String = "años"

        returnSymbol = If(years = 1, UNIT_YEAR, UNIT_YEARS)
        Return years.ToString(CultureInfo.InvariantCulture) & " " & returnSymbol
    End Function
#End Region

#Region "Gigabytes"
    ''' <summary>
    ''' Formatear gigabytes a una versión legible
    ''' </summary>
    ''' <param name="sizeGb">gigabytes</param>
    ''' <param name="returnValue">el valor a mostrar</param>
    ''' <param name="returnSymbol">la unidad de tamaño a mostrar</param>
    ''' <returns>versión legible de los gigabytes</returns>
    ''' <remarks></remarks>
    Public Function FormatSizeGigabytes(sizeGb As Decimal,
                                        Optional ByRef returnValue As Decimal = Nothing,
                                        Optional ByRef returnSymbol As String = "") As String
        ' Steps are 1024. Nothing goes above TB, so 2,097,152 GB shows "2048.00 TB". Unlike the
        ' time formatters, returnValue is the rounded figure.
        If sizeGb < 1024 Then
            returnValue = Round(sizeGb, 2)
            returnSymbol = "GB"
            Return returnValue.ToString("F2", CultureInfo.InvariantCulture) & " " & returnSymbol
        Else
            returnValue = Round(sizeGb / 1024D, 2)
            returnSymbol = "TB"
            Return returnValue.ToString("F2", CultureInfo.InvariantCulture) & " " & returnSymbol
        End If
    End Function

#End Region

#Region "Megabytes"
    ''' <summary>
    ''' Formatear megabytes a una versión legible
    ''' </summary>
    ''' <param name="sizeMb">megabytes</param>
    ''' <returns>el formato legible de megabytes</returns>
    ''' <remarks></remarks>
    Public Function FormatSizeMegabytes(sizeMb As Double) As String
        ' CDec throws OverflowException for NaN, infinity or values beyond the Decimal range.
        Return FormatSizeMegabytes(CDec(sizeMb))
    End Function
    ''' <summary>
    ''' Same thresholds as the overload with returnValue, but it reports no value or symbol. 1536 MB
    ''' shows "1.50 GB".
    ''' </summary>
    Public Function FormatSizeMegabytes(sizeMb As Decimal) As String
        If sizeMb < 1024 Then
            Return Round(sizeMb, 2).ToString("F2", CultureInfo.InvariantCulture) & " MB"
        Else
            Return FormatSizeGigabytes(sizeMb / 1024D)
        End If
    End Function

    ''' <summary>
    ''' Versión legible de megabytes.
    ''' </summary>
    ''' <param name="sizeMb">megabytes</param>
    ''' <param name="returnValue">el valor a mostrar</param>
    ''' <param name="returnSymbol">la unidad de tamaño a mostrar</param>
    ''' <returns>versión legible de los megabytes</returns>
    ''' <remarks></remarks>
    Public Function FormatSizeMegabytes(sizeMb As Decimal,
                                        Optional ByRef returnValue As Decimal = Nothing,
                                        Optional ByRef returnSymbol As String = "") As String
        If sizeMb < 1024 Then
            returnValue = Round(sizeMb, 2)
            returnSymbol = "MB"
            Return returnValue.ToString("F2", CultureInfo.InvariantCulture) & " " & returnSymbol
        Else
            Return FormatSizeGigabytes(sizeMb / 1024D, returnValue, returnSymbol)
        End If
    End Function
#End Region

#Region "Bytes"
    ''' <summary>
    ''' Versión legible del tamaño.
    ''' </summary>
    ''' <param name="sizeBytes">el tamaño en bytes</param>
    ''' <returns>versión legible del tamaño</returns>
    ''' <remarks></remarks>
    Public Function FormatSizeBytes(sizeBytes As Long) As String
        Dim returnValue As Decimal = Nothing, returnSymbol As String = ""
        Return FormatSizeBytes(sizeBytes, returnValue, returnSymbol)
    End Function


    Public Function FormatSizeBytes(sizeBytes As Long,
                                    ByRef returnValue As Decimal,
                                    ByRef returnSymbol As String) As String
        ' The unit changes at half of the next unit, not at 1024. Values of 500 B or more move to
        ' KB, so 500 B shows "0.49 KB". From 524,288 B (512 KB) the value moves to MB, shown as
        ' "0.50 MB". Negative sizes stay in bytes.
        If sizeBytes < 500 Then
            returnValue = sizeBytes
            returnSymbol = "B"
            Return sizeBytes.ToString(CultureInfo.InvariantCulture) & " " & returnSymbol
        ElseIf sizeBytes < 1024 * 512 Then
            returnValue = Round(sizeBytes / 1024D, 2)
            returnSymbol = "KB"
            Return returnValue.ToString("F2", CultureInfo.InvariantCulture) & " " & returnSymbol
        Else
            Return FormatSizeMegabytes((sizeBytes / 1024D) / 1024D, returnValue, returnSymbol)
        End If
    End Function

#End Region

#Region "GRAMOS"

    Public Function FormatGrams(grams As Decimal,
                           Optional ByRef returnValue As Decimal = Nothing,
                           Optional ByRef returnSymbol As String = "") As String

        ' Zero needs its own branch, since it is below 0.000999 and would otherwise show as "0
        ' μg". Any negative amount falls into the μg branch: -5 g shows "-5000000 μg".
        If grams = 0 Then
            returnValue = 0
            returnSymbol = "gr"

        ElseIf grams < 0.000999D Then
            returnValue = Round(grams / 0.000001D, 10)
            returnSymbol = "μg"

        ElseIf grams < 0.999D Then
            returnValue = Round(grams / 0.001D, 10)
            returnSymbol = "mg"

        ElseIf grams < 999 Then
            returnValue = grams
            returnSymbol = "gr"

        ElseIf grams < 999000 Then
            returnValue = Round(grams / 1000D, 10)
            returnSymbol = "kg"

        Else
            returnValue = Round(grams / 1000000D, 10)
            returnSymbol = "t"

        End If

        ' The value is rounded to 6 places and then trailing zeros are trimmed. The decimal point
        ' stops that trim, so the integer part is kept: 1500 g gives "1.500000", which becomes
        ' "1.5 kg". 2000 g gives "2.", which becomes "2 kg". Zero ends as "0 gr".
        Return Round(returnValue, 6) _
               .ToString("F6", CultureInfo.InvariantCulture) _
               .TrimEnd("0"c) _
               .TrimEnd("."c) _
               & " " & returnSymbol
    End Function

#End Region

#Region "FECHAS"

    ''' <summary>
    ''' Versión legible de las fechas.
    ''' </summary>
    ''' <param name="dateLocal">fecha en hora local con año y mes</param>
    ''' <returns>versión legible de las fechas</returns>
    ''' <remarks></remarks>
    Public Function FormatDate(dateLocal As DateOnly?) As String
        If Not dateLocal.HasValue Then Return String.Empty
        ' The result has Unspecified kind and is taken as local midnight of that date.
        Return FormatDate(dateLocal.Value.ToDateTime(TimeOnly.MinValue))
    End Function
    ''' <summary>
    ''' Versión legible de las fechas.
    ''' </summary>
    ''' <param name="dateLocal">fecha en hora local con año y mes</param>
    ''' <returns>versión legible de las fechas</returns>
    ''' <remarks></remarks>
    Public Function FormatDate(dateLocal As Date) As String
        ' Calendar days are compared on the local clock, ignoring the time of day, so 23:59
        ' yesterday is "Ayer" at 00:01 today. Beyond two days either way, FormatRelativeTime
        ' counts elapsed 24-hour periods from now. A date three calendar days ahead can therefore
        ' read "En 2 días".
        Dim diffDays As Integer = (dateLocal.Date - Date.Now.Date).Days

        Select Case diffDays
            Case 2 : Return "Pasado mañana"
            Case 1 : Return "Mañana"
            Case 0 : Return "Hoy"
            Case -1 : Return "Ayer"
            Case -2 : Return "Anteayer"
            Case Else
                Return FormatRelativeTime(dateLocal.ToUniversalTime())
        End Select
    End Function


    ''' <summary>
    ''' Versión legible de las fechas.
    ''' </summary>
    ''' <param name="dateUtc">fecha en UTC</param>
    ''' <returns>versión legible de las fechas</returns>
    ''' <remarks></remarks>
    Public Function FormatRelativeTime(dateUtc As Date?) As String
        ' Null and the default Date (year 1) both give an empty string.
        If Not dateUtc.HasValue OrElse dateUtc.Value = Nothing Then Return String.Empty
        Return FormatRelativeTime(dateUtc.Value)
    End Function
    ''' <summary>
    ''' Versión legible de las fechas.
    ''' </summary>
    ''' <param name="dateUtc">fecha en UTC</param>
    ''' <returns>versión legible de las fechas</returns>
    ''' <remarks></remarks>
    Public Function FormatRelativeTime(dateUtc As Date) As String
        ' The argument's Kind is not checked. It is compared as it stands with UtcNow, so it must
        ' already hold UTC.
        Dim now As DateTime = DateTime.UtcNow
        Dim timeDifference As TimeSpan
        ' A date equal to now takes the past form: "Hace 0 segundos".
        Dim isFuture As Boolean = dateUtc > now
        ' Determinar si el anclaje es en el futuro o pasado
        timeDifference = If(isFuture, dateUtc - now, now - dateUtc)

        ' Formato de prefijo
        Dim timePrefix As String = If(isFuture, "En ", "Hace ")

        ' Every unit is floored. 59.9 minutes shows "59 minutos". Months are 30-day blocks and
        ' years 365-day blocks, so 364 days shows "12 meses" and 730 days "2 años".
        If timeDifference.TotalMinutes < 1 Then
            Dim seconds As Integer = CInt(Math.Floor(timeDifference.TotalSeconds))
            Return timePrefix & seconds & " " & FormatUnit(seconds, "segundo", "segundos")
        ElseIf timeDifference.TotalHours < 1 Then
            Dim minutes As Integer = CInt(Math.Floor(timeDifference.TotalMinutes))
            Return timePrefix & minutes & " " & FormatUnit(minutes, "minuto", "minutos")
        ElseIf timeDifference.TotalDays < 1 Then
            Dim hours As Integer = CInt(Math.Floor(timeDifference.TotalHours))
            Return timePrefix & hours & " " & FormatUnit(hours, "hora", "horas")
        ElseIf timeDifference.TotalDays < 30 Then
            Dim days As Integer = CInt(Math.Floor(timeDifference.TotalDays))
            Return timePrefix & days & " " & FormatUnit(days, "día", "días")
        ElseIf timeDifference.TotalDays < 365 Then
            Dim months As Integer = CInt(Math.Floor(timeDifference.TotalDays / 30))
            Return timePrefix & months & " " & FormatUnit(months, "mes", "meses")
        Else
            Dim years As Integer = CInt(Math.Floor(timeDifference.TotalDays / 365))
            Return timePrefix & years & " " & FormatUnit(years, "año", "años")
        End If
    End Function
    ''' <summary>
    ''' Versión legible de una duración expresada en segundos.
    ''' </summary>
    ''' <param name="seconds">duración en segundos</param>
    ''' <returns>versión legible de la duración</returns>
    ''' <remarks></remarks>
    Public Function FormatDurationFromSeconds(seconds As Decimal) As String
        ' Durations beyond the TimeSpan range throw OverflowException. Fractions of a second are
        ' dropped, so 0.5 shows "0 s". A negative duration has no positive part and also ends as
        ' "0 s".
        Dim ts = System.TimeSpan.FromSeconds(CDbl(seconds))
        Dim sb As New Text.StringBuilder()
        ' Days are total days, with no month or year rollover, so 400 days shows "400 d ...".
        If ts.Days > 0 Then
            sb.Append(ts.Days).Append(" d ")
        End If
        ' Once a larger unit is written, every smaller one follows even when zero. 3600 s shows "1
        ' h 0 m 0 s" and 59 s shows "59 s".
        If sb.Length > 0 _
        OrElse ts.Hours > 0 Then
            sb.Append(ts.Hours).Append(" h ")
        End If
        If sb.Length > 0 _
        OrElse ts.Minutes > 0 Then
            sb.Append(ts.Minutes).Append(" m ")
        End If
        If sb.Length > 0 _
        OrElse ts.Seconds > 0 Then
            sb.Append(ts.Seconds).Append(" s ")
        End If
        If sb.Length = 0 Then
            sb.Append("0 s")
        End If
        Return sb.ToString().Trim()
    End Function
    ''' <summary>
    ''' Versión legible de una duración expresada en segundos, con valores en formato HTML.
    ''' </summary>
    ''' <param name="seconds">duración en segundos</param>
    ''' <returns>versión legible de la duración en formato HTML</returns>
    ''' <remarks></remarks>
    Public Function FormatDurationFromSecondsHtml(seconds As Decimal) As String
        ' Same unit rules as FormatDurationFromSeconds, with each number and label in its own span
        ' for styling. Non-zero output starts with a space and the zero case does not.
        Dim ts = System.TimeSpan.FromSeconds(CDbl(seconds))
        Dim sb As New Text.StringBuilder()
        If ts.Days > 0 Then
            sb.Append(" <span class=""valortiempo valortiempodias"">").Append(ts.Days).Append("</span><span class=""etiquetatiempo etiquetatiempodias"">d</span>")
        End If
        If sb.Length > 0 _
        OrElse ts.Hours > 0 Then
            sb.Append(" <span class=""valortiempo valortiempohoras"">").Append(ts.Hours).Append("</span><span class=""etiquetatiempo etiquetatiempohoras"">h</span>")
        End If
        If sb.Length > 0 _
        OrElse ts.Minutes > 0 Then
            sb.Append(" <span class=""valortiempo valortiempominutos"">").Append(ts.Minutes).Append("</span><span class=""etiquetatiempo etiquetatiempominutos"">m</span>")
        End If
        If sb.Length > 0 _
        OrElse ts.Seconds > 0 Then
            sb.Append(" <span class=""valortiempo valortiemposegundos"">").Append(ts.Seconds).Append("</span><span class=""etiquetatiempo etiquetatiemposegundos"">s</span>")
        End If
        If sb.Length = 0 Then
            sb.Append("<span class=""valortiempo valortiemposegundos"">0</span><span class=""etiquetatiempo etiquetatiemposegundos"">s</span>")
        End If
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Versión legible de una duración expresada en segundos, con valores en formato HTML.
    ''' </summary>
    ''' <param name="seconds">duración en segundos</param>
    ''' <returns>versión legible de la duración en formato HTML</returns>
    ''' <remarks></remarks>
    Public Function FormatDurationFromSecondsHtml20(seconds As Decimal) As String
        ' Same rules and spacing as FormatDurationFromSecondsHtml, with a different set of CSS
        ' classes.
        Dim ts = System.TimeSpan.FromSeconds(CDbl(seconds))
        Dim sb As New Text.StringBuilder()
        If ts.Days > 0 Then
            sb.Append(" <span class=""duptimeD"">").Append(ts.Days).Append("</span><span class=""duptimeD_S"">d</span>")
        End If
        If sb.Length > 0 _
        OrElse ts.Hours > 0 Then
            sb.Append(" <span class=""duptimeH"">").Append(ts.Hours).Append("</span><span class=""duptimeH_S"">h</span>")
        End If
        If sb.Length > 0 _
        OrElse ts.Minutes > 0 Then
            sb.Append(" <span class=""duptimeM"">").Append(ts.Minutes).Append("</span><span class=""duptimeM_S"">m</span>")
        End If
        If sb.Length > 0 _
        OrElse ts.Seconds > 0 Then
            sb.Append(" <span class=""duptimeS"">").Append(ts.Seconds).Append("</span><span class=""duptimeS_S"">s</span>")
        End If
        If sb.Length = 0 Then
            sb.Append("<span class=""duptimeS"">0</span><span class=""duptimeS_S"">s</span>")
        End If
        Return sb.ToString()
    End Function

#End Region

#Region "Parseo"
    ''' <summary>
    ''' Short typed forms are padded to a full pattern here, and the content is then checked by
    ''' TryParseDateTime. Only length and colon position are tested. "14:30" gets today's local date
    ''' and ":00" added. Any 10-character input gets " 00:00:00" and any 16-character input gets
    ''' ":00", which also covers yyyy-MM-dd forms of those lengths. Other lengths pass through
    ''' unchanged.
    ''' </summary>
    Public Function TryParseMagicDateTime(input As String, ByRef result As Date) As Boolean
        If input Is Nothing Then
            result = Nothing
            Return False
        End If

        Dim inputNormalized As String = input.Trim()

        ' Both lengths in each OrElse are equal, 10 and 16, so the second test never adds a case.
        If inputNormalized.Length = "HH:mm".Length AndAlso inputNormalized.IndexOf(":"c) = 2 Then
            inputNormalized = DateTime.Today.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & " " & inputNormalized & ":00"
        ElseIf inputNormalized.Length = "dd-MM-yyyy".Length _
        OrElse (inputNormalized.Length = "dd/MM/yyyy".Length) Then
            inputNormalized = inputNormalized & " 00:00:00"
        ElseIf inputNormalized.Length = "dd-MM-yyyy HH:mm".Length _
        OrElse (inputNormalized.Length = "dd/MM/yyyy HH:mm".Length) Then
            inputNormalized = inputNormalized & ":00"
        End If

        Return TryParseDateTime(inputNormalized, result)
    End Function

    ''' <summary>
    ''' The whole input must match one pattern exactly. Time-only patterns take today's date.
    ''' AssumeLocal gives a result of Local kind. On failure, or for Nothing input, the result is
    ''' DateTime.MinValue.
    ''' </summary>
    Friend Function TryParseDateTime(input As String, ByRef result As Date) As Boolean
        ' Patrones admitidos
        Dim patterns As String() = {
        "yyyy-MM-dd HH:mm:ss",
        "yyyy-MM-dd HH:mm",
        "yyyy-MM-dd",
        "dd-MM-yyyy HH:mm:ss",
        "dd-MM-yyyy HH:mm",
        "dd-MM-yyyy",
        "dd/MM/yyyy HH:mm:ss",
        "dd/MM/yyyy HH:mm",
        "dd/MM/yyyy",
        "HH:mm:ss",
        "HH:mm"
        }

        Dim styles As DateTimeStyles =
            DateTimeStyles.AllowLeadingWhite Or
            DateTimeStyles.AllowTrailingWhite Or
            DateTimeStyles.AllowInnerWhite Or
            DateTimeStyles.AssumeLocal

        Return DateTime.TryParseExact(
            input,
            patterns,
            CultureInfo.InvariantCulture,
            styles,
            result
        )
    End Function

#End Region

End Module
