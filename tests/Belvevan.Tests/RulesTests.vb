' Formatting, time zones, JSON and filter building, crypto, rate limiting, postal codes,
' Utilities, the account models and settings: the library's own rules on made-up input.

' Logs (Serilog's static logger) and the time-based classes are shared state: run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Number and text formatting driven by a field's role and format, plus rounding of prices.
''' </summary>
Public Class FormattingTests

    <Fact>
    Public Sub FormatsANumberByTheFieldsRole()
        Dim value As Decimal, symbol As String = ""
        ' Hours are written with two decimals and a fixed unit suffix.
        Assert.Equal("1.50 hr.", FormatHelpers.FormatByRolePn(RoleFieldE.Horas, 1.5D))
        ' 1536 bytes divided by 1024 gives 1.5, shown as "1.50 KB". The ByRef overload also
        ' returns the scaled number and the unit symbol separately.
        Assert.Equal("1.50 KB", FormatHelpers.FormatByRolePn(RoleFieldE.Byesx, 1536D, value, symbol))
        Assert.Equal(1.5D, value)
        Assert.Equal("KB", symbol)
        ' For this role and value the result is an empty string, while RoleFieldE.Ninguno gives
        ' Nothing, so callers must tell the two apart.
        Assert.Equal("", FormatHelpers.FormatByRolePn(RoleFieldE.ConSegundos, 5D))
        ' 1500 milliseconds become 1.5 seconds, written with one decimal here unlike the hours
        ' case.
        Assert.Equal("1.5 seg.", Formatter.Formatear_PorRol_PN(RoleFieldE.Milisegundos, 1500D))
        Assert.Null(Formatter.Formatear_PorRol_PN(RoleFieldE.Ninguno, 5D))
    End Sub

    <Fact>
    Public Sub FormatsATextByTheFieldsFormat()
        ' Of the BOOL inputs tested only "1" reads as true; the text "true" and "0" both give
        ' "No".
        Assert.Equal("Sí", FieldFormatE.BOOL.FormatByRolePn(RoleFieldE.Ninguno, "1"))
        Assert.Equal("No", FieldFormatE.BOOL.FormatByRolePn(RoleFieldE.Ninguno, "true"))
        Assert.Equal("abc", FieldFormatE.STR.FormatByRolePn(RoleFieldE.Ninguno, "abc"))
        ' The Formatter overload that takes the format first must agree with the extension method.
        Assert.Equal("No", Formatter.Formatear_PorRol_PN(FieldFormatE.BOOL, RoleFieldE.Ninguno, "0"))
    End Sub

    <Fact>
    Public Sub FormatsWeightsAndRoundsMoneyHalfAwayFromZero()
        Dim value As Decimal
        ' 2345 grams become 2.345 kg with three decimals, and the ByRef argument receives the
        ' scaled value.
        Assert.Equal("2.345 kg", Formatter.FormateadorGramos(2345D, value))
        Assert.Equal(2.345D, value)
        ' The expected 7.28 depends on the rounding mode named by this test, so changing how
        ' ApplyDiscounts rounds changes this result.
        Assert.Equal(7.28D, Utilities.Pricing.ApplyDiscounts(10.005D, 1.234D, 15D))
    End Sub

End Class

''' <summary>
''' Conversions between UTC and a named zone's wall clock, and zones identified by GUID.
''' </summary>
Public Class TimeZoneTests

    <Fact>
    Public Sub ConvertsBetweenUtcAndTheZonesClock()
        Dim summerUtc As Date? = New Date(2024, 7, 1, 10, 0, 0, DateTimeKind.Utc)
        ' Summer UTC 10:00 becomes 12:00 (two hours ahead) and winter UTC 10:00 becomes 11:00 (one
        ' hour ahead), so the daylight rule of the zone is applied, not a fixed offset.
        Assert.Equal(New Date(2024, 7, 1, 12, 0, 0), summerUtc.ToLocalTime_PN("Europe/Madrid").Value)
        Assert.Equal(New Date(2024, 1, 1, 11, 0, 0), CType(New Date(2024, 1, 1, 10, 0, 0, DateTimeKind.Utc), Date?).ToLocalTime_PN("Europe/Madrid").Value)
        ' A Date? without a value stays without a value rather than throwing.
        Assert.False(CType(Nothing, Date?).ToLocalTime_PN("Europe/Madrid").HasValue)
        ' An unknown zone falls back to the default (Madrid's) zone instead of failing.
        Assert.Equal(New Date(2024, 7, 1, 12, 0, 0), summerUtc.ToLocalTime_PN("Nowhere/Unknown").Value)
    End Sub

    <Fact>
    Public Sub ReadsAZoneKeptByItsGuid()
        ' "7ca71bb5-…" is New Zealand in the helper's table, a day ahead of UTC most of the day.
        Dim nz = TimeZoneHelper.GetLocalDateOnly(New Guid("7ca71bb5-71ee-4937-b9af-0d27b2fb2a35"))
        ' The GUID lookup and the zone-id lookup must land on the same zone and so return the same
        ' local date.
        Assert.Equal(TimeZoneHelper.GetLocalDateOnly("New Zealand Standard Time"), nz)
    End Sub

End Class

''' <summary>
''' JSON text building and filter expressions checked by parsing or by exact string output.
''' </summary>
Public Class JsonAndFilterTests

    <Fact>
    Public Sub BuildsValidJson()
        Dim inner As New JsonStringBuilderC()
        ' Add with a single argument appends raw text, so the braces must be added by hand around
        ' the named values.
        inner.Add("{") : inner.Add("id", New Guid("11111111-2222-3333-4444-555555555555")) : inner.Add("}")
        Dim b As New JsonStringBuilderC()
        b.Add("{")
        ' Double quotes inside a value must be escaped for the result to parse, while the
        ' apostrophe passes through unchanged.
        b.Add("name", "say ""hi"" O'Brien")
        b.Add("price", 3.5D)
        b.Add("ok", False)
        b.Add("tags", New List(Of String) From {"a", "b"})
        ' A nested builder is embedded as an object, not as a quoted string.
        b.Add("child", inner)
        ' A Nothing builder is written as JSON null, not skipped.
        b.Add("none", CType(Nothing, JsonStringBuilderC))
        ' A list of builders becomes an array, one object for each entry, even when the same
        ' builder appears twice.
        b.Add("items", New List(Of JsonStringBuilderC) From {inner, inner})
        b.Add("}")
        ' Parsing with JsonDocument proves that the whole output is valid JSON before the values
        ' are compared.
        Dim root = JsonDocument.Parse(b.ToJson).RootElement
        Assert.Equal("say ""hi"" O'Brien", root.GetProperty("name").GetString())
        Assert.Equal(3.5D, root.GetProperty("price").GetDecimal())
        Assert.False(root.GetProperty("ok").GetBoolean())
        Assert.Equal("b", root.GetProperty("tags")(1).GetString())
        Assert.Equal("11111111-2222-3333-4444-555555555555", root.GetProperty("child").GetProperty("id").GetString())
        Assert.Equal(JsonValueKind.Null, root.GetProperty("none").ValueKind)
        Assert.Equal(2, root.GetProperty("items").GetArrayLength())
    End Sub

    <Fact>
    Public Sub WritesEachValueTypeOfAFilter()
        ' Every value is written inside single quotes: date-times as "yyyy-MM-dd HH:mm:ss",
        ' DateOnly as the date alone and TimeOnly with seconds.
        Assert.Equal("fecha >= '2024-01-02 03:04:05'", New FilterCondition("fecha", ">=", New Date(2024, 1, 2, 3, 4, 5)).ToString)
        Assert.Equal("dia = '2024-01-02'", New FilterCondition("dia", "=", New DateOnly(2024, 1, 2)).ToString)
        Assert.Equal("hora < '13:45:00'", New FilterCondition("hora", "<", New TimeOnly(13, 45)).ToString)
        ' True is written as '1', and decimals use a dot regardless of culture.
        Assert.Equal("activo = '1'", New FilterCondition("activo", "=", True).ToString)
        Assert.Equal("total > '10.5'", New FilterCondition("total", ">", 10.5D).ToString)
        Assert.Equal("id = '11111111-2222-3333-4444-555555555555'", New FilterCondition("id", "=", New Guid("11111111-2222-3333-4444-555555555555")).ToString)
        ' Quotes doubled, control characters dropped, Nothing written as empty text.
        Assert.Equal("nombre = 'O''Brien'", New FilterCondition("nom" & vbTab & "bre", "=", "O'Brien" & vbLf).ToString)
        Assert.Equal("nombre = ''", New FilterCondition("nombre", "=", CType(Nothing, String)).ToString)
    End Sub

    <Fact>
    Public Sub RefusesABadFieldOrOperator()
        ' EnsureValid returns normally for a dotted field path with the "*" operator.
        Call New FilterCondition("cliente.nombre", "*", "x").EnsureValid(False)
        ' A GUID-shaped field name passes only when the argument is True; the next line shows the
        ' same condition refused with False.
        Call New FilterCondition("11111111-2222-3333-4444-555555555555", "=", "x").EnsureValid(True)
        Assert.Throws(Of ArgumentException)(Sub() Call New FilterCondition("11111111-2222-3333-4444-555555555555", "=", "x").EnsureValid(False))
        ' Names with spaces or semicolons, empty segments between dots, and operators outside the
        ' accepted set all throw ArgumentException.
        Assert.Throws(Of ArgumentException)(Sub() Call New FilterCondition("nombre; drop table x", "=", "x").EnsureValid(True))
        Assert.Throws(Of ArgumentException)(Sub() Call New FilterCondition("cliente..nombre", "=", "x").EnsureValid(True))
        Assert.Throws(Of ArgumentException)(Sub() Call New FilterCondition("nombre", "like", "x").EnsureValid(True))
    End Sub

    <Fact>
    Public Sub TakesAGridsLoadRequest()
        ' Starts with one explicit filter so the test can check that loading the grid's settings
        ' keeps it in front.
        Dim p As New ReportRequestParameters("ventas", 0)
        p.AddFilter("pais", "=", "ES")
        ' The loading configuration is translated into paging, sort and filter state, replacing
        ' none of the filters already added.
        p.ApplyLoadingConfiguration(New LoadDataReportC With {
            .Skip = 40, .Top = 20,
            .Sorts = {New OrdenDescriptorC("fecha", OrderModeE.Descendiente), New OrdenDescriptorC("nombre", Nothing)},
            .Filters = {New FilterDescriptorC("[""total""]", 100D, FilterFunctionE.GreaterThan, 500D, FilterFunctionE.LessThanOrEqualTo, LogicalOperatorE.And),
                        New FilterDescriptorC("nombre", "An", FilterFunctionE.StartsWith, "x", FilterFunctionE.Equals, LogicalOperatorE.Or)}})
        Assert.Equal(20, p.ResultsPerPage)
        ' Skip 40 with Top 20 means two full pages were skipped, so the current page is 3.
        Assert.Equal(3, p.CurrentPage)
        ' Order returns False for a descending sort and True when no mode is given, so ascending
        ' is the default.
        Assert.False(p.Order("fecha"))
        Assert.True(p.Order("nombre"))
        ' The bracketed, quoted field name is reduced to "total". The And descriptor adds both of
        ' its conditions, the Or descriptor contributes only its first one, and StartsWith is
        ' written as "=*".
        Assert.Equal({"pais = 'ES'", "total > '100'", "total <= '500'", "nombre =* 'An'"}, p.Expresion.Select(Function(f) f.ToString()).ToArray())
        Assert.True(p.ContainsFilter("total"))
        ' The copy constructor must give the copy its own filter list, so a filter added to the
        ' copy does not reach the original.
        Dim copy As New ReportRequestParameters(p)
        copy.AddFilter("extra", "=", 1)
        Assert.False(p.ContainsFilter("extra"))
    End Sub

End Class

''' <summary>
''' Round trips of the two encryption helpers and how each behaves on a wrong key or empty input.
''' </summary>
Public Class CryptoTests

    <Fact>
    Public Sub CryptRoundTripsWithAFreshIvEachTime()
        Dim a = Crypt.Encrypt("hola mundo ñ", "clave")
        ' Encrypting the same text with the same key twice must give different output because each
        ' call uses a new IV, which is why equality on ciphertext is never expected.
        Dim b = Crypt.Encrypt("hola mundo ñ", "clave")
        Assert.NotEqual(a, b)
        Assert.Equal("hola mundo ñ", Crypt.Decrypt(a, "clave"))
        '--- CBC has no integrity check: another key throws on the padding, or now and then yields other text.
        Dim otra As String = Nothing
        ' A wrong-key decryption that throws leaves otra as Nothing, so the assertion holds
        ' whether it throws or returns other text.
        Try : otra = Crypt.Decrypt(a, "otra clave") : Catch ex As Exception : End Try
        Assert.NotEqual("hola mundo ñ", otra)
    End Sub

    <Fact>
    Public Sub AesGcmRoundTripsAndRefusesAnotherKey()
        Dim secret = "una clave de mas de treinta y dos caracteres"
        Dim c = AesGcmCrypto.Encrypt("secreto", secret)
        Assert.Equal("secreto", AesGcmCrypto.Decrypt(c, secret))
        ' ThrowsAny also accepts subclasses of CryptographicException, the error raised when
        ' authentication of the data fails.
        Assert.ThrowsAny(Of Security.Cryptography.CryptographicException)(Function() AesGcmCrypto.Decrypt(c, "corta"))
        ' Empty text gives empty text, but an empty byte array gives Nothing, so the two overloads
        ' differ on empty input.
        Assert.Equal("", AesGcmCrypto.Encrypt("", secret))
        Assert.Null(AesGcmCrypto.Encrypt(Array.Empty(Of Byte)(), secret))
    End Sub

    <Fact>
    Public Sub AesGcmTakesASecretWithAnEnye()
        ' A secret with a non-ASCII letter must still round-trip.
        Dim c = AesGcmCrypto.Encrypt("secreto", "contraseña")
        Assert.Equal("secreto", AesGcmCrypto.Decrypt(c, "contraseña"))
    End Sub

End Class

''' <summary>
''' Time-based limiters checked with short sleeps that exceed their windows.
''' </summary>
Public Class RateLimitTests

    <Fact>
    Public Sub RateLimiterCountsEachKeyAndClearsAfterItsInterval()
        ' At most two attempts per key within each 500 ms interval.
        Dim rl As New RateLimiter(2, TimeSpan.FromMilliseconds(500))
        Assert.True(rl.TryAttempt("ip1"))
        Assert.True(rl.TryAttempt("ip1"))
        Assert.False(rl.TryAttempt("ip1"))
        ' Keys are counted separately, so a new key still gets through while the first is blocked.
        Assert.True(rl.TryAttempt("ip2"))
        ' 700 ms is longer than the 500 ms interval, leaving a margin for timer granularity.
        Threading.Thread.Sleep(700)
        Assert.True(rl.TryAttempt("ip1"))
    End Sub

    <Fact>
    Public Sub TokenBucketRefillsWithTime()
        Dim tb As New TokenBucket(2, 5)
        Assert.True(tb.TryConsume(2))
        Assert.False(tb.TryConsume())
        ' Asking for three tokens fails right after the bucket is emptied, rather than taking what
        ' is left.
        Assert.False(tb.TryConsume(3))
        Threading.Thread.Sleep(500)
        ' Half a second must refill at least two tokens.
        Assert.True(tb.TryConsume(2))
    End Sub

    <Fact>
    Public Sub SlidingCounterForgetsEventsOutsideItsWindow()
        ' The window slides: events older than 500 ms stop counting, so an add succeeds again
        ' after the 700 ms sleep.
        Dim sc As New SlidingCounter(2, TimeSpan.FromMilliseconds(500))
        Assert.True(sc.TryAdd())
        Assert.True(sc.TryAdd())
        Assert.False(sc.TryAdd())
        Threading.Thread.Sleep(700)
        Assert.True(sc.TryAdd())
    End Sub

End Class

''' <summary>
''' Postal code and municipality lookups over the bundled catalogue files.
''' </summary>
Public Class PostalCodeTests

    <Fact>
    Public Sub FindsTheMunicipalityOfAPostalCode()
        ' Surrounding spaces in the code are trimmed before the lookup.
        Dim m = Assert.Single(CodigosPostales.GetMunicipiosByCP(" 33009 "))
        Assert.Equal("Oviedo", m.Nombre)
        Assert.Equal("33044", m.CodigoINE)
        Assert.Equal("330447", m.CodigoINEConDC)
        ' The single-result lookup must return the same cached instance, not a copy.
        Assert.Same(m, CodigosPostales.GetUnicoMunicipioByCP("33009"))
        Assert.Empty(CodigosPostales.GetMunicipiosByCP("99999"))
        ' An unknown code yields an empty list, while an empty code in the single lookup yields
        ' Nothing.
        Assert.Null(CodigosPostales.GetUnicoMunicipioByCP(""))
        ' The reverse lookup returns every postal code of the INE code, in the order shown.
        Assert.Equal({"33001", "33009"}, CodigosPostales.GetCPsByMunicipioINE("33044").ToArray())
    End Sub

    <Fact>
    Public Sub MatchesAPostalCodeWithANameIgnoringAccentsAndCase()
        ' The name is compared after trimming and ignoring case and accents, and a co-official
        ' name also matches.
        Assert.True(CodigosPostales.IsCPMatchingMunicipio("33009", "  OVIEDO "))
        Assert.True(CodigosPostales.IsCPMatchingMunicipio("33201", "gijon"))
        Assert.True(CodigosPostales.IsCPMatchingMunicipio("03001", "Alacant"))
        ' A real name of a different municipality, or an empty one, does not match.
        Assert.False(CodigosPostales.IsCPMatchingMunicipio("33009", "Gijón"))
        Assert.False(CodigosPostales.IsCPMatchingMunicipio("33009", ""))
    End Sub

    <Fact>
    Public Sub SearchesMunicipalitiesExactlyThenByTypedLetters()
        ' Both CSV files end in "municipios_ine.csv": the catalogue must come from the right one.
        Assert.Equal(9, Municipios.AllMunicipios.Count)
        ' Exact lookups work by INE code, by name without accents, and by alternate name, which
        ' returns the full combined name.
        Assert.Equal("Madrid", Municipios.GetMunicipioByCodigoINE("28079").Nombre)
        Assert.Equal("33024", Municipios.GetMunicipio("GIJON").CodigoINE)
        Assert.Equal("Alicante/Alacant", Municipios.GetMunicipio("alacant").Nombre)
        ' A query made of letters picked from the words of a name still finds that name.
        Assert.Equal({"Santiago de Compostela"}, Municipios.SearchMunicipio("stgo cpst").Select(Function(x) x.Nombre).ToArray())
        ' The second argument restricts results to a province code, so a match in another province
        ' is dropped.
        Assert.Empty(Municipios.SearchMunicipio("Oviedo", "28"))
        Assert.Equal(2, Municipios.GetMunicipiosByProvincia("33").Count)
        Assert.False(Municipios.IsValidMunicipio("Zzz"))
    End Sub

    <Fact>
    Public Sub OnlyAWholeNameIsAValidMunicipality()
        ' Validity needs the whole name, in any case or in its alternate form; a prefix is not
        ' enough.
        Assert.True(Municipios.IsValidMunicipio("oviedo"))
        Assert.True(Municipios.IsValidMunicipio("Alacant"))
        Assert.False(Municipios.IsValidMunicipio("Ovied"))
    End Sub

End Class

''' <summary>
''' Mention extraction from HTML and line price calculation.
''' </summary>
Public Class UtilitiesTests

    <Fact>
    Public Sub FindsEachMentionedUserOnce()
        Dim a = New Guid("11111111-2222-3333-4444-555555555555")
        Dim html = $"<p>Hola <a class=""x dinaupmention"" data-user-id=""{a}"">@ana</a> y <a class=""dinaupmention"" data-user-id=""{a}"">@ana</a>" &
                   "<a class=""dinaupmention"" data-user-id=""no-es-guid"">@x</a><a href=""#"" data-user-id=""22222222-2222-3333-4444-555555555555"">enlace</a></p>"
        ' Only anchors whose class list contains "dinaupmention" count, ids that are not GUIDs are
        ' skipped, and a repeated user comes back once.
        Assert.Equal({a}, Utilities.MentionParser.GetAllMentions(html).ToArray())
        Assert.Empty(Utilities.MentionParser.GetAllMentions("<p>sin menciones</p>"))
    End Sub

    <Fact>
    Public Sub CalculatesALinesPriceWithAndWithoutTax()
        Dim net = Utilities.Pricing.CalculatePrice(2, 100D, 0, 10D, False, 21D)
        Assert.Equal(100D, net.PriceWithoutTax)
        Assert.Equal(121D, net.PriceWithTax)
        ' When the flag says the price already includes 21 percent tax, 121 / 1.21 gives 100
        ' without tax.
        Dim gross = Utilities.Pricing.CalculatePrice(1, 121D, 0, 0, True, 21D)
        Assert.Equal(100D, gross.PriceWithoutTax)
        Assert.Equal(121D, gross.PriceWithTax)
    End Sub

End Class

''' <summary>
''' Validation results of the account forms, one enum value per failing rule.
''' </summary>
Public Class ModelsTests

    <Fact>
    Public Sub ValidatesTheSignInForm()
        Assert.Equal(SignInModelValidationResult.Valid, New SignInModel With {.UserEmail = "ana@example.com", .Password = "Lt4-secreta"}.ValidateInput())
        Assert.Equal(SignInModelValidationResult.InvalidEmailFormat, New SignInModel With {.UserEmail = "ana@", .Password = "Lt4-secreta"}.ValidateInput())
        ' A missing password gets its own result, separate from a password that fails the rules.
        Assert.Equal(SignInModelValidationResult.PasswordMissing, New SignInModel With {.UserEmail = "ana@example.com"}.ValidateInput())
        ' A password of repeated lowercase letters or only capitals is refused.
        Assert.Equal(SignInModelValidationResult.InvalidPassword, New SignInModel With {.UserEmail = "ana@example.com", .Password = "aaaa"}.ValidateInput())
        Assert.Equal(SignInModelValidationResult.InvalidPassword, New SignInModel With {.UserEmail = "ana@example.com", .Password = "ANA"}.ValidateInput())
    End Sub

    <Fact>
    Public Sub ValidatesAccountCreationAndRecovery()
        Dim ok As New AccountCreationModel With {.UserName = "Ana", .UserEmail = "ana@example.com", .UserPassword = "Lt4-secreta", .UserConfirmPassword = "Lt4-secreta"}
        Assert.Equal(AccountCreationValidationResult.Valid, ok.GetValidationReason())
        ' Two characters is too short for the name, while three was accepted above.
        ok.UserName = "An"
        Assert.Equal(AccountCreationValidationResult.NameTooShort, ok.GetValidationReason())
        ' A space in place of "@" fails the email format check.
        ok.UserName = "Ana" : ok.UserEmail = "ana example.com"
        Assert.Equal(AccountCreationValidationResult.InvalidEmailFormat, ok.GetValidationReason())
        Assert.Equal(PasswordRecoveryValidationResult.EmailMissing, New PasswordRecoveryModel().GetValidationReason())
        Assert.Equal(PasswordRecoveryValidationResult.Valid, New PasswordRecoveryModel With {.UserEmail = "ana@example.com"}.GetValidationReason())
        ' FullAddress joins both lines with a comma and a space.
        Assert.Equal("Calle 1, 2ºB", New AddressModel With {.AddressLine1 = "Calle 1", .AddressLine2 = "2ºB"}.FullAddress)
    End Sub

End Class

''' <summary>
''' Loading the service endpoint and keys from a JSON file or a dictionary.
''' </summary>
Public Class SettingsTests

    <Fact>
    Public Sub LoadsTheServiceSettingsFromAFileOrADictionary()
        ' The temp file is removed in Finally even if an assertion fails.
        Dim path = IO.Path.GetTempFileName()
        Try
            IO.File.WriteAllText(path, "{""endPoint"":""https://h.example/api/x"",""publicKey"":""pk"",""secretKey"":""sk"",""defaultUserId"":""u1"",""s3_1"":""s3://a""}")
            Dim ini As New BelvevanServiceIniParams(path)
            ' The "/api/" path segment of the configured endpoint is rewritten to "/v2/".
            Assert.Equal("https://h.example/v2/x", ini.APIEndPoint)
            Assert.Equal("sk", ini.APISecretKey)
            Assert.Equal("s3://a", ini.S3_1)
            ' A key absent from the file gives Nothing for that property.
            Assert.Null(ini.S3_2)
            Dim cfg As New BelvevanConfigClient(path)
            Assert.Equal("https://h.example/v2/x", cfg.endPoint)
            Assert.Equal("u1", cfg.defaultUserId)
        Finally
            IO.File.Delete(path)
        End Try
        Dim fromDic As New BelvevanServiceIniParams(New Dictionary(Of String, String) From {{"endPoint", "http://x/api/"}})
        Assert.Equal("http://x/v2/", fromDic.APIEndPoint)
        ' A missing key in the dictionary gives an empty string, and a Nothing dictionary leaves
        ' endPoint empty instead of throwing.
        Assert.Equal("", fromDic.APIPublicKey)
        Assert.Equal("", New BelvevanConfigClient(CType(Nothing, Dictionary(Of String, String))).endPoint)
    End Sub

End Class
