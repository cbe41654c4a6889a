' Declares the culture-dependent services the program relies on. It exposes the active culture,
' time zone and country and region codes, and the current local time and date. It converts between
' UTC and local date-times and between date-times and date-only values. It also turns money and
' decimal amounts into display strings. Nullable overloads sit beside the plain ones.
Namespace CultureService
Public Interface ICultureService
    ReadOnly Property Culture As Globalization.CultureInfo
    ReadOnly Property CurrentTimeZone As TimeZoneInfo
    ReadOnly Property CountryCode As String
    ReadOnly Property RegionCode As String
    Function ToLocalFriendlyDate(dateValue As DateOnly) As String
    Function ToLocalFriendlyDate(utcDateTime As DateTime) As String
    Function ToLocalFriendlyDateTime(utcDateTime As DateTime) As String
    Function ToDateOnly(ByVal utcDateTime As DateTime?) As DateOnly?
    Function ToDateOnly(ByVal utcDateTime As DateTime) As DateOnly
    Function ToLocal(utcDateTime As DateTime) As DateTime
    Function ToUtc(ByVal localDateTime As DateTime) As DateTime
    Function ToStringMoney(amount As Decimal) As String
    Function ToStringMoney(amount As Decimal?) As String
    Function ToStringDecimal(ByVal number As Decimal) As String
    Function ToStringDecimal(ByVal number As Decimal?) As String
    Function LocalNow() As DateTime
    Function DateOnlyNow() As DateOnly

End Interface
End Namespace
