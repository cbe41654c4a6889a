''' <summary>
''' Formateador genérico de uso frecuente en proyectos web
''' </summary>
<Obsolete("Usar Formatter2 en su lugar")>
Public Class Formatter

    ''' <summary>
    ''' Entry point of the time cascade: each Formatear* step hands the value to the next larger
    ''' unit once it passes a threshold and forwards both ByRef outputs. As a result, _return_value
    ''' and _return_symbol hold the number and unit of whichever step finally formats the value.
    ''' _CantidadDecimales is a Boolean: True asks for 2 decimals, False for 0.
    ''' </summary>
    Public Shared Function FormatearMilisegundosAlegible(_Milisegundos As Int64,
                                                         Optional _SimboloAbreviado As Boolean = False,
                                                         Optional _CantidadDecimales As Boolean = True,
                                                         Optional ByRef _return_value As Decimal = Nothing,
                                                         Optional ByRef _return_symbol As String = "") As String
        ' The test is strictly greater, so exactly 1000 stays in milliseconds, while 1500 goes on
        ' as 1.5 seconds.
        If _Milisegundos > 1000 Then
            Return FormatearSegundos(New Decimal(_Milisegundos) / 1000, _SimboloAbreviado, _CantidadDecimales, _return_value, _return_symbol)
        End If

        _return_value = _Milisegundos
        _return_symbol = If(_SimboloAbreviado, "ms", "milisegundos")
        ' Milliseconds are whole numbers, so nothing is rounded here, and the full symbol is
        ' plural even for 1.
        Return _Milisegundos & " " & _return_symbol
    End Function


    Public Shared Function FormatearSegundos(Segundos As Decimal,
                                             Optional Abreviado As Boolean = False,
                                             Optional decimals As Boolean = True,
                                             Optional ByRef _return_value As Decimal = Nothing,
                                             Optional ByRef _return_symbol As String = "") As String

        ' Up to 120 seconds the value stays in seconds, so 90 is shown as seconds while 150 goes
        ' on as 2.5 minutes.
        If Segundos > 120 Then
            Return FormatearMinutosAlegible(Segundos / 60, Abreviado, decimals, _return_value, _return_symbol)
        End If

        _return_value = Segundos
        ' The singular is used only when the value is exactly 1; values such as 1.5 and 0 take the
        ' plural.
        _return_symbol = If(Abreviado, "seg.", "segundo" & If(Segundos = 1, "", "s"))
        ' Passes 2 to RoundMoney, or 0 when decimals is False; the minute, hour, day and month
        ' steps use the same pattern.
        Return Segundos.RoundMoney(If(decimals, 2, 0)) & " " & _return_symbol
    End Function

    Public Shared Function FormatearMinutosAlegible(Minutos As Decimal,
                                                    Optional Abreviado As Boolean = False,
                                                    Optional decimals As Boolean = True,
                                                    Optional ByRef _return_value As Decimal = Nothing,
                                                    Optional ByRef _return_symbol As String = "") As String

        ' Above 60 minutes the value moves to hours, so 90 minutes become 1.5 hours.
        If Minutos > 60 Then
            Return FormatearHorasAlegible(Minutos / 60, Abreviado, decimals, _return_value, _return_symbol)
        End If

        _return_value = Minutos
        _return_symbol = If(Abreviado, "min.", "minuto" & If(Minutos = 1, "", "s"))
        Return Minutos.RoundMoney(If(decimals, 2, 0)) & " " & _return_symbol
    End Function


    Public Shared Function FormatearHorasAlegible(Horas As Decimal,
                                                  Optional Abreviado As Boolean = False,
                                                  Optional decimals As Boolean = True,
                                                  Optional ByRef _return_value As Decimal = Nothing,
                                                  Optional ByRef _return_symbol As String = "") As String
        If Horas > 120 Then
            ' Hours stay hours up to 120, so 100 hours is not turned into days, while 144 hours
            ' become 6 days. Abreviado is not passed on, so days, months and years always use full
            ' words.
            Return FormatearDiasAlegible(Horas / 24, decimals, _return_value, _return_symbol)
        End If

        _return_value = Horas
        _return_symbol = If(Abreviado, "hr.", "hora" & If(Horas = 1, "", "s"))
        Return Horas.RoundMoney(If(decimals, 2, 0)) & " " & _return_symbol
    End Function

    Public Shared Function FormatearDiasAlegible(DiasX As Decimal,
                                                 Optional decimals As Boolean = True,
                                                 Optional ByRef _return_value As Decimal = Nothing,
                                                 Optional ByRef _return_symbol As String = "") As String
        ' This test comes before the month test; otherwise every value over 365 days would be
        ' shown in months. CLng rounds to the nearest whole year with ties to even, so 500 days
        ' (about 1.37 years) gives 1 año and the fraction is lost.
        If DiasX > 365 Then
            Return FormatearAñosALegible(CLng(DiasX / 365), _return_value, _return_symbol)
        End If
        If DiasX > 31 Then
            ' A month is taken as 31 days, so 45 days become about 1.45 months.
            Return FormatearMesesALegible(DiasX / 31, decimals, _return_value, _return_symbol)
        End If

        _return_value = DiasX
        _return_symbol = "día" & If(DiasX = 1, "", "s")
        Return DiasX.RoundMoney(If(decimals, 2, 0)) & " " & _return_symbol
    End Function


    Public Shared Function FormatearMesesALegible(meses As Decimal,
                                                  Optional decimals As Boolean = True,
                                                  Optional ByRef _return_value As Decimal = Nothing,
                                                  Optional ByRef _return_symbol As String = "") As String
        ' Values passed on from FormatearDiasAlegible are at most 365/31, about 11.77, so this
        ' branch only fires on direct calls. For example, 18 months become CLng(1.5) = 2 years.
        If meses > 12 Then
            Return FormatearAñosALegible(CLng(meses / 12), _return_value, _return_symbol)
        End If

        _return_value = meses
        _return_symbol = "mes" & If(meses = 1, "", "es")
        Return meses.RoundMoney(If(decimals, 2, 0)) & " " & _return_symbol
    End Function

    ''' <summary>
    ''' Takes a whole number, so years never show decimals; 0 and every value other than 1 use the
    ''' plural.
    ''' </summary>
    Public Shared Function FormatearAñosALegible(años As Int64, Optional ByRef _return_value As Decimal = Nothing, Optional ByRef _return_symbol As String = "") As String
        _return_value = años
        _return_symbol = "año" & If(años = 1, "", "s")
        Return años.ToString & " " & _return_symbol
    End Function

    Public Shared Function FormateadorTamañoGigaBytes(TamanoGB As Decimal,
                                                      Optional ByRef _return_value As Decimal = Nothing,
                                                      Optional ByRef _return_symbol As String = "") As String

        ' Below 1024 the value stays in GB. From 1024 it is shown in TB with no larger unit, so
        ' 2048 gives 2 TB and very large sizes stay in TB.
        If TamanoGB < 1024 Then
            _return_value = TamanoGB
            _return_symbol = "GB"
            Return TamanoGB.RoundMoney(2) & " " & _return_symbol
        End If

        ' The value stored in _return_value has already been through RoundMoney(2), so callers
        ' read the same number that is printed.
        _return_value = (TamanoGB / 1024).RoundMoney(2)
        _return_symbol = "TB"

        Return _return_value.RoundMoney(2) & " " & _return_symbol
    End Function


    Public Shared Function FormateadorTamañoMegaBytes2(TamanoMB As Double) As String
        ' New Decimal(Double) throws OverflowException for NaN, infinities or values outside the
        ' Decimal range.
        Return FormateadorTamañoMegaBytes2(New Decimal(TamanoMB))
    End Function

    Public Shared Function FormateadorTamañoMegaBytes2(TamanoMB As Decimal) As String
        ' Uses the same thresholds as FormateadorTamañoMegaBytes but has no output parameters;
        ' 1536 MB is passed on as 1.5 GB.
        If TamanoMB < 1024 Then
            Return TamanoMB.RoundMoney(2) & " MB"
        End If

        ' Only the text comes back; the value and symbol the GB step would report are discarded.
        Return FormateadorTamañoGigaBytes(TamanoMB / 1024)
    End Function


    Public Shared Function FormateadorTamañoMegaBytes(TamanoMB As Decimal,
                                                      Optional ByRef _return_value As Decimal = Nothing,
                                                      Optional ByRef _return_symbol As String = "") As String
        If TamanoMB < 1024 Then
            _return_value = TamanoMB
            _return_symbol = "MB"
            Return TamanoMB.RoundMoney(2) & " " & _return_symbol
        End If

        Return FormateadorTamañoGigaBytes(TamanoMB / 1024, _return_value, _return_symbol)
    End Function

    ''' <summary>
    ''' Counts up to 499 are shown as bytes, 500 to 524,287 as KB, and larger counts go on to MB, GB
    ''' and TB. So 500 bytes already show as about 0.49 KB, and 524,288 bytes show as 0.5 MB. Unlike
    ''' the other methods, both outputs are required here.
    ''' </summary>
    Public Shared Function FormateadorTamañoBytes(TamanoBytes As Long, ByRef _return_value As Decimal, ByRef _return_symbol As String) As String
        If TamanoBytes < 500 Then
            _return_value = TamanoBytes
            _return_symbol = "B"
            Return TamanoBytes.ToString & " B"
        End If

        If TamanoBytes < 524_288 Then
            ' TamanoBytes / 1024 is a Double division, converted to Decimal before RoundMoney is
            ' applied.
            _return_value = CDec(TamanoBytes / 1024).RoundMoney(2)
            _return_symbol = "KB"
            Return _return_value.RoundMoney(2) & " " & _return_symbol
        End If

        Return FormateadorTamañoMegaBytes(CDec(TamanoBytes / 1024 / 1024), _return_value, _return_symbol)
    End Function

    Public Shared Function FormateadorTamañoBytes2(TamanoBytes As Int64) As String
        ' The literals 0 and "" go to ByRef parameters, so VB passes temporaries and both outputs
        ' are thrown away.
        Return FormateadorTamañoBytes(TamanoBytes, 0, "")
    End Function

    ''' <summary>
    ''' Picks the unit by magnitude: micrograms below 0.000999 g, milligrams below 0.999 g, grams
    ''' below 999 g, kilograms below 999,000 g, and tonnes above that. Each boundary sits just under
    ''' the real unit change, so 0.000999 g shows as 0.999 mg and 999 g as 0.999 kg. Negative
    ''' weights all fall into the microgram branch.
    ''' </summary>
    Public Shared Function FormateadorGramos(tamagramos As Decimal, Optional ByRef _return_value As Decimal = Nothing, Optional ByRef _return_symbol As String = "") As String

        If tamagramos = 0 Then
            _return_value = 0
            _return_symbol = "gr"
            Return _return_value.RoundMoney(6) & " " & _return_symbol
            'De 0 a 999 lo dejamos hasta como microgramos
        ElseIf tamagramos < 0.000999D Then
            ' Dividing by 0.000001 gives micrograms, so 0.0005 g becomes 500 μg. The value is kept
            ' at 10 decimals and the text uses 6.
            _return_value = (tamagramos / 0.000001D).RoundMoney(10)
            _return_symbol = "μg"
            Return _return_value.RoundMoney(6) & " " & _return_symbol
        ElseIf tamagramos < 0.999D Then
            ' Dividing by 0.001 gives milligrams, so 0.5 g becomes 500 mg.
            _return_value = (tamagramos / 0.001D).RoundMoney(10)
            _return_symbol = "mg"
            Return _return_value.RoundMoney(6) & " " & _return_symbol
        ElseIf tamagramos < 999 Then
            _return_value = tamagramos
            _return_symbol = "gr"
            Return _return_value.RoundMoney(6) & " " & _return_symbol
        ElseIf tamagramos < 999000 Then
            _return_value = (tamagramos / 1000).RoundMoney(10)
            _return_symbol = "kg"
            Return _return_value.RoundMoney(6) & " " & _return_symbol
        Else
            ' Dividing by 1,000,000 gives tonnes, so 1,500,000 g becomes 1.5 t.
            _return_value = (tamagramos / 1000000).RoundMoney(10)
            _return_symbol = "t"
            Return _return_value.RoundMoney(6) & " " & _return_symbol
        End If
    End Function

    ''' <summary>
    ''' Only the BOOL format is translated: "1" becomes "Sí", and any other text, Nothing included,
    ''' becomes "No". Every other format returns Valor unchanged.
    ''' </summary>
    Public Shared Function Formatear_PorRol_PN(Format As FieldFormatE, Rol As RoleFieldE, Valor As String) As String
        If Format = FieldFormatE.BOOL Then
            If Valor = "1" Then Return "Sí"
            Return "No"
        End If
        Return Valor
    End Function

    ''' <summary>
    ''' Routes a numeric field to the formatter for its role, always with abbreviated symbols and 2
    ''' decimals. Roles not listed return Nothing and leave both outputs unchanged.
    ''' </summary>
    Public Shared Function Formatear_PorRol_PN(Rol As RoleFieldE,
                                               Valor As Decimal,
                                               Optional ByRef _return_value As Decimal = Nothing,
                                               Optional ByRef _return_symbol As String = "") As String

        If Rol = RoleFieldE.Horas Then Return FormatearHorasAlegible(Valor, True, True, _return_value, _return_symbol)
        If Rol = RoleFieldE.Segundos Then Return FormatearSegundos(Valor, True, True, _return_value, _return_symbol)
        ' Convert.ToInt64 rounds to the nearest integer with ties to even, so 2.5 becomes 2.
        ' Values outside the Int64 range throw OverflowException; the bytes role below works the
        ' same way.
        If Rol = RoleFieldE.Milisegundos Then Return FormatearMilisegundosAlegible(Convert.ToInt64(Valor), True, True, _return_value, _return_symbol)
        If Rol = RoleFieldE.Minutos Then Return FormatearMinutosAlegible(Valor, True, True, _return_value, _return_symbol)
        If Rol = RoleFieldE.Byesx Then Return FormateadorTamañoBytes(Convert.ToInt64(Valor), _return_value, _return_symbol)
        If Rol = RoleFieldE.Megabytesx Then Return FormateadorTamañoMegaBytes(Valor, _return_value, _return_symbol)
        If Rol = RoleFieldE.Gigabytex Then Return FormateadorTamañoGigaBytes(Valor, _return_value, _return_symbol)

        Return Nothing
    End Function

End Class
