''' <summary>
''' Mutable holder for country, country code, province, city and postal code, with no validation.
''' </summary>
Public Class NormalizedAddress

    Public Property Country As String
    Public Property CountryCode As String
    Public Property Province As String
    Public Property City As String
    Public Property PostalCode As String

End Class
