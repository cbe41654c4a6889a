' Works out a culture, time zone and country code once, when the service is built, then uses them
' to format dates, money and numbers and to convert between UTC and the configured zone. The
' constructor calls InitializeFromRequest. That method takes the culture from Accept-Language or
' from the options default and resolves the time zone. It then lets SetCountryAndRegion swap a
' neutral culture for a specific one and copy the region's currency symbol into it. All the date
' helpers follow one rule: a Local-kind value is already local, and any other value is UTC.
Imports Belvevan.Database.Definitions
Imports Microsoft.AspNetCore.Http
Imports System.Globalization

Namespace CultureService
  ''' <summary>
  ''' Servicio de localización para ASP.NET Core basado en IHttpContextAccessor.
  ''' </summary>
  Public NotInheritable Class CultureService
    Implements ICultureService

    ' --- Constante para definir el formato de un número decimal. ---
    Public Const DecimalOrIntegerFormat As String = "0.##################"

    ' --- Constante para definir el formato de un número decimal válida para dinero. ---
    Public Const MoneyFormat As String = "C2"

    ' --- Constante para definir el formato de un número decimal. (SOLO PARA GRIDS) ---
    Public Const DecimalFormat As String = "N2"


    ' --- Constante para definir el formato de un número entero o decimal SIN SEPARADOR DE MILES ---
    Public Const PercentageFormat As String = "0.##################"

    ''' <summary>
    ''' Only read once, during construction, so the culture reflects the request that was current
    ''' when the service was built.
    ''' </summary>
    Private ReadOnly _httpContextAccessor As IHttpContextAccessor
    Private ReadOnly _options As CultureServiceOptions

    ''' <summary>
    ''' Set by InitializeFromRequest and possibly replaced by SetCountryAndRegion with a specific
    ''' culture; every formatting method reads it.
    ''' </summary>
    Public Property Culture As System.Globalization.CultureInfo Implements ICultureService.Culture
    ''' <summary>
    ''' Target zone for every UTC conversion and for LocalNow; falls back to the server's local zone
    ''' when neither configured id resolves.
    ''' </summary>
    Public Property CurrentTimeZone As TimeZoneInfo Implements ICultureService.CurrentTimeZone
    ''' <summary>
    ''' CountryCode and RegionCode always get the same two-letter value, or both stay Nothing when
    ''' no region can be found.
    ''' </summary>
    Public Property CountryCode As String Implements ICultureService.CountryCode
    Public Property RegionCode As String Implements ICultureService.RegionCode

    ''' <summary>
    ''' Options default to a fresh CultureServiceOptions when none are passed. All properties are
    ''' computed here once, so later changes to the request or to the options object are not picked
    ''' up.
    ''' </summary>
    Public Sub New(ByVal httpContextAccessor As IHttpContextAccessor, Optional options As CultureServiceOptions = Nothing)
      Me._httpContextAccessor = httpContextAccessor
      Me._options = If(options, New CultureServiceOptions())
      Me.InitializeFromRequest()
    End Sub

    Private Sub InitializeFromRequest()
      Dim culture As CultureInfo = Nothing

      ' With no HttpContext or Request, the null-conditional chain hands Nothing to the parser
      ' instead of throwing.
      If Me._options.DetectCultureFromAcceptLanguage Then
        culture = AcceptLanguageParser.TryParse(Me._httpContextAccessor?.HttpContext?.Request?.Headers("Accept-Language").ToString())
      End If

      ' A null DefaultCulture falls back to the neutral "es", which SetCountryAndRegion then turns
      ' into a specific culture.
      Me.Culture = If(culture, New CultureInfo(If(Me._options.DefaultCulture, "es")))
      ' ResolveTimeZone gives Nothing when both ids are blank or unknown, hence the server-local
      ' fallback.
      Me.CurrentTimeZone = If(ResolveTimeZone(Me._options), TimeZoneInfo.Local)
      ' Must run after Culture is assigned, because it reads the culture's name and may overwrite
      ' Culture.
      Me.SetCountryAndRegion(Me.Culture)
    End Sub

    Private Shared Function ResolveTimeZone(ByVal options As CultureServiceOptions) As TimeZoneInfo
      ' Se prioriza el identificador propio del sistema operativo
      ' y se recurre al otro identificador como alternativa.
      If OperatingSystem.IsWindows() Then
        Return If(CultureService.TryFind(options.WindowsTimeZoneId), CultureService.TryFind(options.IanaTimeZoneId))
      Else
        Return If(CultureService.TryFind(options.IanaTimeZoneId), CultureService.TryFind(options.WindowsTimeZoneId))
      End If
    End Function

    ''' <summary>
    ''' Blank ids return Nothing at once; an unknown or malformed id makes FindSystemTimeZoneById
    ''' throw, which is swallowed and also becomes Nothing, so ResolveTimeZone can chain two
    ''' attempts with If().
    ''' </summary>
    Private Shared Function TryFind(ByVal id As String) As TimeZoneInfo
      If String.IsNullOrWhiteSpace(id) Then Return Nothing
      Try
        Return TimeZoneInfo.FindSystemTimeZoneById(id)
      Catch
        Return Nothing
      End Try
    End Function

    Private Sub SetCountryAndRegion(ByVal culture As CultureInfo)
      Try
        ' Creates a RegionInfo object for the specified country.
        If culture.IsNeutralCulture Then
          ' RegionInfo rejects neutral names such as "es", so the culture is first made specific
          ' ("es" becomes "es-ES") and stored back in Culture.
          culture = System.Globalization.CultureInfo.CreateSpecificCulture(culture.Name)
          Me.Culture = culture
        End If

        ' Both codes take the two-letter ISO region, e.g. "ES" for "es-ES".
        Dim _regionInfo As RegionInfo = New RegionInfo(culture.Name)
        Me.CountryCode = _regionInfo.TwoLetterISORegionName
        Me.RegionCode = _regionInfo.TwoLetterISORegionName

        ' The NumberFormat is cloned so the region's currency symbol goes into a writable copy;
        ' assigning it back throws if Culture is read-only, which lands in the Catch below.
        Dim nuevoNumbFormatClone As Globalization.NumberFormatInfo = DirectCast(culture.NumberFormat.Clone, Globalization.NumberFormatInfo)
        nuevoNumbFormatClone.CurrencySymbol = _regionInfo.CurrencySymbol
        Me.Culture.NumberFormat = nuevoNumbFormatClone
      Catch ex As Exception
        ' Fallback: intentar determinar país desde el nombre de cultura (ej: "es-ES")
        Dim cultureName As String = culture.Name
        ' Splits only at the first hyphen and upper-cases the rest, so "en-us" gives "US"; a name
        ' without a hyphen leaves both codes Nothing.
        If cultureName.Contains("-"c) Then
          Dim parts As String() = cultureName.Split("-"c, 2, StringSplitOptions.None)
          Me.CountryCode = parts(1).ToUpperInvariant()
          Me.RegionCode = Me.CountryCode
        Else
          Me.CountryCode = Nothing
          Me.RegionCode = Nothing
        End If
      End Try
    End Sub

    ''' <summary>
    ''' The year check uses LocalNow, so "this year" means this year in CurrentTimeZone rather than
    ''' on the server clock; month abbreviations come from Culture.
    ''' </summary>
    Public Function ToLocalFriendlyDate(ByVal dateValue As DateOnly) As String Implements ICultureService.ToLocalFriendlyDate
      Dim pattern As String = If(dateValue.Year <> Me.LocalNow().Year, "d MMM yyyy", "d MMM")
      Return dateValue.ToString(pattern, Me.Culture)
    End Function

    ''' <summary>
    ''' Converts to CurrentTimeZone first, so both the printed date and the year check use the local
    ''' date, which can differ from the UTC date near midnight.
    ''' </summary>
    Public Function ToLocalFriendlyDate(ByVal utcDateTime As Date) As String Implements ICultureService.ToLocalFriendlyDate
      Dim ldate As DateTime = Me.ToLocal(utcDateTime)
      Dim pattern As String = If(ldate.Year <> Me.LocalNow().Year, "d MMM yyyy", "d MMM")
      Return ldate.ToString(pattern, Me.Culture)
    End Function

    ''' <summary>
    ''' Today's values show only the time, other days add the date, and the year appears only
    ''' outside the current year, all judged in CurrentTimeZone.
    ''' </summary>
    Public Function ToLocalFriendlyDateTime(ByVal utcDateTime As DateTime) As String Implements ICultureService.ToLocalFriendlyDateTime
      Dim ldate As DateTime = Me.ToLocal(utcDateTime)
      Dim now As DateTime = Me.LocalNow()

      If now.Date = ldate.Date Then
        Return ldate.ToString("HH:mm", Me.Culture)
      End If

      Dim pattern As String = If(ldate.Year <> now.Year, "d MMM yyyy HH:mm", "d MMM HH:mm")
      Return ldate.ToString(pattern, Me.Culture)
    End Function

    Public Function ToDateOnly(ByVal utcDateTime As Date?) As DateOnly? Implements ICultureService.ToDateOnly
      If utcDateTime Is Nothing Then Return Nothing
      Return Me.ToDateOnly(utcDateTime.Value)
    End Function

    ''' <summary>
    ''' Example: 23:30 UTC with CurrentTimeZone at UTC+1 gives the next calendar day. A Local-kind
    ''' value is only truncated to its date, with no conversion.
    ''' </summary>
    Public Function ToDateOnly(ByVal utcDateTime As Date) As DateOnly Implements ICultureService.ToDateOnly
      If utcDateTime.Kind = DateTimeKind.Local Then Return DateOnly.FromDateTime(utcDateTime)
      Return DateOnly.FromDateTime(TimeZoneInfo.ConvertTimeFromUtc(Me.EnsureUtcKind(utcDateTime), Me.CurrentTimeZone))
    End Function

    ''' <summary>
    ''' Utc and Unspecified values are both treated as UTC; a Local-kind value comes back untouched.
    ''' </summary>
    Public Function ToLocal(ByVal utcDateTime As Date) As Date Implements ICultureService.ToLocal
      If utcDateTime.Kind = DateTimeKind.Local Then Return utcDateTime
      Return TimeZoneInfo.ConvertTimeFromUtc(Me.EnsureUtcKind(utcDateTime), Me.CurrentTimeZone)
    End Function

    ''' <summary>
    ''' Kind is reset to Unspecified because ConvertTimeToUtc rejects a Local-kind value paired with
    ''' a non-local source zone; the clock value is then read as CurrentTimeZone time.
    ''' </summary>
    Public Function ToUtc(ByVal localDateTime As Date) As Date Implements ICultureService.ToUtc
      If localDateTime.Kind = DateTimeKind.Utc Then Return localDateTime
      Return TimeZoneInfo.ConvertTimeToUtc(DateTime.SpecifyKind(localDateTime, DateTimeKind.Unspecified), Me.CurrentTimeZone)
    End Function

    ''' <summary>
    ''' Uses C2 (two decimals) with the region currency symbol that SetCountryAndRegion put into
    ''' Culture.
    ''' </summary>
    Public Function ToStringMoney(ByVal amount As Decimal) As String Implements ICultureService.ToStringMoney
      Return amount.ToString(CultureService.MoneyFormat, Me.Culture)
    End Function

    ''' <summary>
    ''' Nothing gives an empty string rather than a zero amount.
    ''' </summary>
    Public Function ToStringMoney(ByVal amount As Decimal?) As String Implements ICultureService.ToStringMoney
      If amount Is Nothing Then Return String.Empty
      Return Me.ToStringMoney(amount.Value)
    End Function

    ''' <summary>
    ''' Whole numbers use N0 and fractional ones N2, so under es-ES 1234 prints as 1.234 and 1234.5
    ''' as 1.234,50; any fraction beyond two places is rounded.
    ''' </summary>
    Public Function ToStringDecimal(ByVal number As Decimal) As String Implements ICultureService.ToStringDecimal
      If Not number = Math.Floor(number) Then
        Return number.ToString(CultureService.DecimalFormat, Me.Culture)
      End If

      Return number.ToString("N0", Me.Culture)
    End Function

    Public Function ToStringDecimal(ByVal number As Decimal?) As String Implements ICultureService.ToStringDecimal
      If number Is Nothing Then Return String.Empty
      Return Me.ToStringDecimal(number.Value)
    End Function

    ''' <summary>
    ''' Computed from UtcNow, so it does not depend on the server's own time zone.
    ''' </summary>
    Public Function LocalNow() As DateTime Implements ICultureService.LocalNow
      Return TimeZoneInfo.ConvertTimeFromUtc(DateTime.UtcNow, Me.CurrentTimeZone)
    End Function

    Public Function DateOnlyNow() As DateOnly Implements ICultureService.DateOnlyNow
      Return Me.LocalNow().ToDateOnly()
    End Function

    ''' <summary>
    ''' Relabels the value as Utc without shifting the clock time; callers have already returned on
    ''' Local, so only Unspecified values reach the relabel.
    ''' </summary>
    Private Shared Function EnsureUtcKind(ByVal dt As DateTime) As DateTime
      If dt.Kind <> DateTimeKind.Utc Then Return DateTime.SpecifyKind(dt, DateTimeKind.Utc)
      Return dt
    End Function

  End Class

  ''' <summary>
  ''' Opciones para la configuración de <see cref="CultureService"/>.
  ''' </summary>
  Public NotInheritable Class CultureServiceOptions

    ''' <summary>
    ''' Used when header detection is off or yields nothing; the constructor's separate "es"
    ''' fallback applies only when this is set to Nothing.
    ''' </summary>
    Public Property DefaultCulture As String = "es-ES"

    ''' <summary>
    ''' Paired zone ids; ResolveTimeZone tries the one native to the running OS first and the other
    ''' if it fails.
    ''' </summary>
    Public Property WindowsTimeZoneId As String = "Romance Standard Time"

    Public Property IanaTimeZoneId As String = "Europe/Madrid"

    ''' <summary>
    ''' When False, the Accept-Language header is ignored and DefaultCulture is used directly.
    ''' </summary>
    Public Property DetectCultureFromAcceptLanguage As Boolean = True

  End Class

End Namespace
