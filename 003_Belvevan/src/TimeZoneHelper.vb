' Converts times between UTC and the wall clock of a named time zone, resolving zone identifiers
' through a module-wide cache of TimeZoneInfo objects. The module initializer fills that cache
' once, before any member is used, with a few IANA-style IDs and with GUID strings mapped to
' Windows zone names, keeping only the zones this host can resolve. GetTimeZone is the single
' lookup path for every other function here: it returns cached zones, caches newly found ones, and
' falls back to the "Romance Standard Time" zone for empty or unknown IDs. Because of that
' fallback, an unrecognised ID gives default-zone results instead of an error.
Imports System
Imports System.Collections.Generic

Public Module TimeZoneHelper

    ''' <summary>
    ''' Keys are the exact strings callers pass. The default Dictionary comparer is case-sensitive
    ''' ordinal, so "europe/madrid" and "Europe/Madrid" are separate keys. The initializer fills
    ''' this cache, and GetTimeZone adds an entry on each successful lookup that was not already
    ''' cached.
    ''' </summary>
    Private ReadOnly timeZoneCache As New Dictionary(Of String, TimeZoneInfo)()
    ''' <summary>
    ''' Field initializers run before the Sub New body. GetTimeZone returns this zone for empty or
    ''' unresolvable IDs. If the host cannot find this ID, the lookup throws during type
    ''' initialization and no member of the module can be used.
    ''' </summary>
    Private ReadOnly DefaultTimeZone As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById("Romance Standard Time")

    ''' <summary>
    ''' A Sub New in a Module is its shared constructor, so this body runs once, before the first
    ''' access to any member, and fills the cache up front.
    ''' </summary>
    Sub New()
        ' Cargar zonas horarias en cache al iniciar
        For Each zoneId In {"Europe/Madrid", "America/New_York", "Asia/Tokyo", "Europe/London", "America/Los_Angeles"}
            ' Each ID is looked up in its own Try, so an ID this host does not know skips only
            ' that entry and the remaining IDs still load.
            Try
                timeZoneCache(zoneId) = TimeZoneInfo.FindSystemTimeZoneById(zoneId)
            Catch
                ' Ignorar errores si el ID no es válido
            End Try
        Next

        ' Diccionario de identificadores de zona a zonas de Windows
        Dim guidToWindows As New Dictionary(Of String, String) From {
            {"2de3ea49-3965-4d55-9f71-1cdc031eb7b4", "Line Islands Standard Time"},
            {"35dcf196-dea0-42da-9c0e-3aca899dc067", "Samoa Standard Time"},
            {"70d8ca47-e81d-41d2-ac59-8d68cf49bfef", "Tonga Standard Time"},
            {"a9326873-cc67-429a-b489-8e83d1f42c45", "UTC+13"},
            {"bb551b2e-a361-489d-91ce-070078f70459", "Chatham Islands Standard Time"},
            {"41f3844d-4e35-48e6-ac4a-5c3227470dff", "Kamchatka Standard Time"},
            {"f3dbb4c7-16e7-4dee-a371-b4131197e212", "UTC+12"},
            {"fb02d494-201f-40ec-bfaf-4650a137e305", "Fiji Standard Time"},
            {"63d1bee9-0f58-437a-9dc8-ff7b978acf40", "Central Pacific Standard Time"},
            {"fd7fbb1b-2988-4f98-a41d-55c1df40a480", "Norfolk Standard Time"},
            {"7ca71bb5-71ee-4937-b9af-0d27b2fb2a35", "New Zealand Standard Time"},
            {"855e6dfc-8967-407a-8d4f-add61b48a18e", "Bougainville Standard Time"},
            {"4aa3e3a9-3675-45fc-8002-7ff7320546ac", "Lord Howe Standard Time"},
            {"504454ab-c754-426d-8db5-28e06b2cda5e", "Russia Time Zone 10"},
            {"563bc40a-42b2-49d4-bd30-f65ece43f581", "Russia Time Zone 11"},
            {"75956181-2fcc-4d74-a549-c09a8b86bf9f", "Sakhalin Standard Time"},
            {"31a60afe-53a3-4138-b9ea-b3950bfbd10f", "Magadan Standard Time"},
            {"bc3b1f26-f07a-4141-b9cb-4efbc5067eee", "AUS Eastern Standard Time"},
            {"8335c4fa-da91-40a1-a4e2-6c87788aac09", "Yakutsk Standard Time"},
            {"22d7727e-5c25-4a2a-be0a-711a766b6f91", "Cen. Australia Standard Time"},
            {"cf8c730f-7517-4a13-a29e-6f15f7935a7c", "AUS Central Standard Time"},
            {"f5a320ef-12e8-436c-a3b0-ca97da87912d", "Vladivostok Standard Time"},
            {"5b73ec28-0aa1-466b-a27c-b10170778249", "Tasmania Standard Time"},
            {"11d6c571-08ad-4243-a36e-6b29865919ec", "West Pacific Standard Time"},
            {"5df6e2a2-642a-48bf-94c5-f09f5ed41e6a", "E. Australia Standard Time"},
            {"563b9469-de92-4b4d-8a32-f0c456adc604", "Aus Central W. Standard Time"},
            {"245669c7-e8ba-4f93-9599-c38f20562e2e", "Korea Standard Time"},
            {"afc18eb9-f72f-4f0a-9b65-28d3423ad13a", "North Korea Standard Time"},
            {"cb9cd748-0b92-45a2-9b1e-2feebb449243", "Tokyo Standard Time"},
            {"dd91e98d-dd6d-4979-a54d-731adc4d3ab5", "Transbaikal Standard Time"},
            {"20deba24-cb32-4749-a18a-4a840932a1ad", "Ulaanbaatar Standard Time"},
            {"397ac36c-0f07-4894-a99f-2a6a80fbd53e", "Taipei Standard Time"},
            {"7f2078af-5251-451e-96c8-dfebfe8522d1", "W. Australia Standard Time"},
            {"2195afb6-3897-4afb-82fd-baf2cecd046e", "SE Asia Standard Time"},
            {"e04d6b75-7dc2-4930-986c-4c15f96960f8", "Singapore Standard Time"},
            {"e8d20b93-13fd-4b2a-ab63-af2af9fecc45", "North Asia East Standard Time"},
            {"9d450998-7043-4527-b8ca-050594d1b120", "China Standard Time"},
            {"2a870518-15b3-4393-a2a5-feb54e446d98", "Tomsk Standard Time"},
            {"284bf8c2-25d2-44c0-a500-0e585d948bfc", "N. Central Asia Standard Time"},
            {"00a34b81-a2eb-4c8c-b2c8-fe08991a7816", "North Asia Standard Time"},
            {"2c7b2291-9c18-4e4e-8b71-bf7386f27946", "W. Mongolia Standard Time"},
            {"8dcce67f-d3a4-44e8-a0dc-b87f8cbe75a3", "Altai Standard Time"},
            {"f73628d7-4d67-49fc-8755-eb9171799312", "India Standard Time"},
            {"f5f98f1a-f886-461e-871a-42566e45632b", "Myanmar Standard Time"},
            {"7a23a9dd-6e18-445c-8c46-8d3f0cfd0e04", "Omsk Standard Time"},
            {"eb2771f4-c4b6-4262-ab72-5aa3a5d81785", "Bangladesh Standard Time"},
            {"c3ae0dd7-bcae-412b-a6ab-9332459eef1f", "Central Asia Standard Time"},
            {"9141f27a-5e9b-4268-af4d-864b0d9bcb99", "Nepal Standard Time"},
            {"52ee7888-f97f-43bc-8928-f3aa8249060b", "Sri Lanka Standard Time"},
            {"e951a9f1-ffe7-4f60-8cef-b2712a8ce48c", "Pakistan Standard Time"},
            {"96e8d8f2-60c3-47a4-92d5-9e9b19175e82", "Mauritius Standard Time"},
            {"60605740-2179-4886-b2e9-01a04d4c6981", "Ekaterinburg Standard Time"},
            {"bde74479-60f8-484c-8b34-ba6f3b173760", "Qyzylorda Standard Time"},
            {"a7150313-6d21-4e71-ac47-6c8d079f760e", "West Asia Standard Time"},
            {"ce9c380f-5761-4ec6-b59c-13685b6f942e", "Afghanistan Standard Time"},
            {"371eda1a-3d37-4931-9103-bf9ffd494859", "Georgian Standard Time"},
            {"3b0656e9-77bc-497b-a5bf-aeb781700cc4", "Saratov Standard Time"},
            {"804f045a-6fb0-442d-a1d5-2932ab4bfda5", "Russia Time Zone 3"},
            {"347b4a00-8962-4c43-aef8-4f69ad5f73d6", "Iran Standard Time"},
            {"dfa224f1-2ecd-476d-86f2-ee69bfea92d5", "Volgograd Standard Time"},
            {"5c3b83b5-ad38-4631-ad98-79dc9bd8f2c7", "E. Africa Standard Time"},
            {"6fb5d1ea-e15e-4dfe-a6e1-ad3850afc93c", "Russian Standard Time"},
            {"57c243ed-4b5d-4148-a04a-48867f81c3bd", "Caucasus Standard Time"},
            {"916973b0-1798-461f-bc64-e7e2cb30f59a", "Azerbaijan Standard Time"},
            {"5f4c3bbe-1249-47fa-a879-79c2ea5619ea", "Astrakhan Standard Time"},
            {"fc4311a3-fa2a-4ffe-af8d-0e9b7a19af03", "Arabian Standard Time"},
            {"1e8784fc-d2e2-46cb-a14f-8608fa302228", "Belarus Standard Time"},
            {"ecf50462-243b-4360-8053-aec1fd7b4af2", "Namibia Standard Time"},
            {"5f58d4dc-4f5c-4204-b825-abbf9f47dced", "Libya Standard Time"},
            {"e0305806-127e-4484-9040-093620e71ace", "South Sudan Standard Time"},
            {"762e959b-72b3-4584-92c0-4cb62c9360fd", "Jordan Standard Time"},
            {"d86b9080-d724-4298-b5f5-65dde61862fd", "Arabic Standard Time"},
            {"1c46911b-7fe4-4c50-aa30-05fd731c5f57", "Syria Standard Time"},
            {"b7a035c9-8689-4727-b510-e675354dd1a3", "Turkey Standard Time"},
            {"228647d9-0b47-48c0-8ed7-0bf9547bafe9", "Arab Standard Time"},
            {"65ff4998-f1e9-4031-94c0-1cd5cd1fb344", "Kaliningrad Standard Time"},
            {"04fad11c-b3df-47f7-8ca1-7c902435ce80", "Israel Standard Time"},
            {"2c336cfa-c277-4c8b-aafe-b55f6e42924a", "Sudan Standard Time"},
            {"1576860f-9181-4f95-a990-19d827dea2fd", "FLE Standard Time"},
            {"14581296-cce0-4343-a6d4-4d8c4740a0c2", "South Africa Standard Time"},
            {"a587ac65-8293-4f2c-be07-64dcc2c6515d", "West Bank Standard Time"},
            {"df8d426e-9e7d-4fe2-a0cb-1cde7b39702e", "Egypt Standard Time"},
            {"6d373ab0-fee1-4fb3-b13f-5091d5e2ad21", "E. Europe Standard Time"},
            {"e87e5b96-2421-4f52-894b-f58c68df0b47", "Greenwich Standard Time"},
            {"8de20eef-165a-4cc8-9059-e6d8296178dc", "Sao Tome Standard Time"},
            {"4e545d3a-eb94-4a3b-ab7a-24f6bad73297", "Middle East Standard Time"},
            {"ca9cc157-d760-4ef4-947b-27da2961f182", "GTB Standard Time"},
            {"5dde9abd-94e3-4fd6-855b-621c3ad80c82", "W. Central Africa Standard Time"},
            {"589a3991-96fc-485f-a2fd-654aed52844c", "Central European Standard Time"},
            {"1edc3cde-ae28-400b-9345-606d9d3a161b", "Central Europe Standard Time"},
            {"1c33d4b2-9090-48df-b4ea-db4d9514127b", "W. Europe Standard Time"},
            {"2f2a1f09-e563-4ce6-887e-fd8434c39939", "Morocco Standard Time"},
            {"4cc4deb5-d8cf-494e-88d6-fa203d90a896", "Mid-Atlantic Standard Time"},
            {"d5f327c6-5ac7-47e4-a39d-ef4abca90f01", "GMT Standard Time"},
            {"91c6b57d-f1e0-4ddd-a1d8-0e14e3c0ef63", "UTC"},
            {"fe331761-1b0d-46d5-8345-bd66d04d0717", "Cape Verde Standard Time"},
            {"e0127d82-e7d9-475a-b591-581cd6e8401b", "Azores Standard Time"},
            {"60ae87c2-bc8b-4722-a93c-96761a4addb3", "UTC-02"},
            {"9bf43ebd-8490-4a09-b213-4d51a137b678", "Greenland Standard Time"},
            {"67abcb57-cacc-40e0-ac77-9f98cec9c4b9", "Saint Pierre Standard Time"},
            {"1b191d0c-f881-404e-882f-ecb9e00737ab", "Newfoundland Standard Time"},
            {"9c77b50b-ca00-4646-9edf-32828073b62a", "Bahia Standard Time"},
            {"1de9df37-e981-4579-bde3-f836d316a1f1", "Magallanes Standard Time"},
            {"9b66efc2-4120-4062-b4f3-fbd53978557f", "Montevideo Standard Time"},
            {"f84cdc2e-fddc-4281-8763-75b1851376aa", "Argentina Standard Time"},
            {"f1231e11-84d7-492c-9ece-c6171ea05667", "SA Eastern Standard Time"},
            {"fb0e1090-a58a-4f04-88b5-9cc317ded071", "E. South America Standard Time"},
            {"92d4a7dd-76bb-426f-bbac-ed374b051690", "Tocantins Standard Time"},
            {"5b01e961-8f58-4cab-ba93-67d2b75dc920", "Pacific SA Standard Time"},
            {"849aa51c-e939-4cc7-aa27-a40605fb5840", "US Eastern Standard Time"},
            {"38c95280-c6ca-42d9-b8b8-d52d6228fa35", "Atlantic Standard Time"},
            {"6c3b5445-8d9e-4320-a43f-cd0af21a61b8", "SA Western Standard Time"},
            {"5a332649-bb2a-4efa-b87e-2b7dfe022cd8", "Central Brazilian Standard Time"},
            {"6eae3be0-cffe-4028-80b8-dd25ab9ea2c5", "Venezuela Standard Time"},
            {"219b076f-144c-4510-8ae7-5b544ebaaeda", "Paraguay Standard Time"},
            {"501ca6c5-274c-4891-9a26-a6b35dff3be6", "Cuba Standard Time"},
            {"511fbe19-373b-4930-a432-95dce99dac52", "Turks And Caicos Standard Time"},
            {"adb41e30-1c52-4b39-b069-78bb98f0f1ef", "Easter Island Standard Time"},
            {"2e12c0a4-862f-4fa7-9e43-d3f2a2b264ad", "Central Standard Time (Mexico)"},
            {"ce2f22a0-54ec-4184-8077-5365bfba267e", "Eastern Standard Time"},
            {"ef1bcc1b-4ef8-451c-a21b-750322cf9375", "Haiti Standard Time"},
            {"a09513df-01b9-420a-901a-522c5db25c8c", "Eastern Standard Time (Mexico)"},
            {"21bd1466-c08b-4b08-9604-8d3700ac5f8d", "SA Pacific Standard Time"},
            {"c0282242-8d55-442e-9c8d-1c23ec86058d", "Canada Central Standard Time"},
            {"b8bcaef0-455d-449f-904c-9591d0fd5f87", "Central Standard Time"},
            {"de1f04ab-da47-4759-b7fe-785c2324e540", "UTC-08"},
            {"622db9ff-544a-4e2d-b84d-e6f9c9e8f6f2", "Pacific Standard Time (Mexico)"},
            {"9dd5c125-768e-402e-a145-5160f26db759", "Central America Standard Time"},
            {"cec4d960-523f-409e-acb4-c8336a3f2c75", "Yukon Standard Time"},
            {"2cf6565a-bbab-4a5b-88ae-e7f3fe8b3b60", "Mountain Standard Time (Mexico)"},
            {"c3807383-1d41-4020-939c-d1895b5a370e", "Mountain Standard Time"},
            {"51aef391-a589-4d9e-8fe3-8a42eaea9fb4", "US Mountain Standard Time"},
            {"61f30d70-2718-4f82-8e4e-e5ce9b6312db", "Pacific Standard Time"},
            {"bcbf0ad0-48f6-458b-a5ef-5e990e36ff5f", "UTC-11"},
            {"ad33edb9-6bb7-49ac-a59d-240bafd62d63", "Hawaiian Standard Time"},
            {"4ccad277-08f9-4865-9f54-274d3dc7efaa", "Marquesas Standard Time"},
            {"abd034bb-494f-421a-8ec9-fffaa3668cc1", "Aleutian Standard Time"},
            {"69ce6286-42e3-4cfc-a099-c10ade938dbd", "UTC-09"},
            {"0461b3f4-374d-487e-88e4-6d7bac786e5e", "Alaskan Standard Time"},
            {"5bbb0195-5631-473b-9bea-86ff582f8851", "Dateline Standard Time"},
            {"7f2cfad2-f006-49a1-90ae-b8c52814aef3", "Romance Standard Time"}
        }

        ' Resolver las zonas de Windows y almacenarlas en el cache
        For Each pair In guidToWindows
            ' Each pair is resolved separately; a Windows name missing on this host leaves out
            ' both its GUID key and its name key, and lookups for them later fall through to
            ' GetTimeZone's system lookup or default.
            Try
                Dim tz = TimeZoneInfo.FindSystemTimeZoneById(pair.Value)
                ' The GUID string key is always written, overwriting any earlier value, so a GUID
                ' resolves to its zone without another system lookup.
                timeZoneCache(pair.Key) = tz
                ' Also registers the Windows name itself, so callers that pass the name hit the
                ' cache. The check keeps any entry already stored under that name. For example,
                ' the last pair produces two keys, its GUID string and "Romance Standard Time",
                ' both pointing to the same TimeZoneInfo instance.
                If Not timeZoneCache.ContainsKey(pair.Value) Then
                    timeZoneCache(pair.Value) = tz
                End If
            Catch ex As Exception
                ' Manejar error si la zona no se encuentra
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Never returns Nothing on the paths shown. Null or empty gives the default zone, a cached key
    ''' gives the stored zone, an ID the system finds is cached and returned, and anything else
    ''' gives the default zone.
    ''' </summary>
    Public Function GetTimeZone(zoneId As String) As TimeZoneInfo
        If String.IsNullOrEmpty(zoneId) Then Return DefaultTimeZone

        Dim timeZone As TimeZoneInfo = Nothing
        ' Fast path: cached IDs, including every GUID string loaded by the initializer, return
        ' without a system lookup.
        If timeZoneCache.TryGetValue(zoneId, timeZone) Then Return timeZone

        Try
            timeZone = TimeZoneInfo.FindSystemTimeZoneById(zoneId)
            ' Caching the result makes the next call with the same string succeed at the
            ' TryGetValue check above.
            timeZoneCache(zoneId) = timeZone
            Return timeZone
        Catch
            ' Failures are not cached, so each call with the same unknown ID repeats the system
            ' lookup and its exception before falling back to the default zone.
            Return DefaultTimeZone
        End Try
    End Function

    ''' <summary>
    ''' Extension method on a nullable Date that treats the value as UTC and returns the wall-clock
    ''' time in the given zone; Nothing in gives Nothing out. ConvertTimeFromUtc treats an
    ''' Unspecified Kind as UTC and throws ArgumentException when the Kind is Local.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function ToLocalTime_PN(elstr As Date?, timeZoneId As String) As Date?
        If Not elstr.HasValue Then Return Nothing

        Dim timeZone As TimeZoneInfo = GetTimeZone(timeZoneId)

        If timeZone Is Nothing Then
            Return elstr.Value.ToLocalTime()
        Else
            ' For example, 12:00 UTC in a zone whose offset at that instant is UTC+2 returns
            ' 14:00. Daylight saving is applied through the zone's own rules for that date.
            Return TimeZoneInfo.ConvertTimeFromUtc(elstr.Value, timeZone)
        End If
    End Function

    ''' <summary>
    ''' The inverse of ToLocalTime_PN: reads localDateTime as wall-clock time in the resolved zone
    ''' and returns UTC. ConvertTimeToUtc throws ArgumentException for a time that falls in a
    ''' daylight-saving gap, or when the value's Kind is Utc or Local and does not match the zone.
    ''' </summary>
    Public Function ToUtcTime(localDateTime As Date, timeZoneId As String) As Date
        Dim timeZone As TimeZoneInfo = GetTimeZone(timeZoneId)

        If timeZone Is Nothing Then
            Throw New ArgumentException("Invalid timezone ID", NameOf(timeZoneId))
        End If

        Return TimeZoneInfo.ConvertTimeToUtc(localDateTime, timeZone)
    End Function

    ''' <summary>
    ''' Current wall-clock time in the zone, taken from UtcNow so the result does not depend on the
    ''' server's own zone setting.
    ''' </summary>
    Public Function GetLocalDateTime(timeZoneId As String) As Date
        Dim timeZone As TimeZoneInfo = GetTimeZone(timeZoneId)
        Return TimeZoneInfo.ConvertTimeFromUtc(Date.UtcNow, timeZone)
    End Function

    ''' <summary>
    ''' Takes the date part of the zone's current wall-clock time, which can differ from the UTC
    ''' date. For example, at 23:30 UTC on a given day, a zone at UTC+1 reads 00:30 the next day, so
    ''' this returns the following date.
    ''' </summary>
    Public Function GetLocalDateOnly(timeZoneId As String) As DateOnly
        Return DateOnly.FromDateTime(GetLocalDateTime(timeZoneId))
    End Function

    ''' <summary>
    ''' Same as the string overload. The Guid passes through STR and then through GetTimeZone, which
    ''' yields the default zone when the resulting text matches neither a cache key nor a system
    ''' zone.
    ''' </summary>
    Public Function GetLocalDateOnly(timeZoneId As Guid) As DateOnly
        Return DateOnly.FromDateTime(GetLocalDateTime(STR(timeZoneId)))
    End Function
End Module
