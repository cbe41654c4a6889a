' Lists PostgreSQL column types with fixed integer values; Unknown is zero, so an unset value
' reads as Unknown.
Namespace Database.Definitions
Public Enum PGColumnType
    Unknown = 0
    SmallInt = 1
    [Integer] = 2
    BigInt = 3
    Real = 4
    [Double] = 5
    Numeric = 6
    [Boolean] = 7
    Varchar = 8
    Text = 9
    Uuid = 10
    [Date] = 11
    Time = 12
    Timestamp = 13
    TimestampTz = 14
    Jsonb = 15
    Bytea = 16
    Inet = 17
    Array = 18
End Enum
End Namespace
