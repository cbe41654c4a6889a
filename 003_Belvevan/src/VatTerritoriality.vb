''' <summary>
''' Lists VAT territoriality categories numbered from zero, with Unknown as the default.
''' </summary>
Public Enum VatTerritoriality
    Unknown
    Simplified
    National
    OutOfVatTerritory
    IntraCommunity
    OneStopShop
    Export
End Enum
