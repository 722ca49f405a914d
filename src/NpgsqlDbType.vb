''' <summary>
''' PostgreSQL type names with fixed codes. Array, at Integer.MinValue, sets only the sign bit, so
''' it shares no bit with the others, which all lie between 1 and 34.
''' </summary>
Public Enum NpgsqlDbType
    Abstime = 33
    Array = Integer.MinValue
    Bigint = 1
    Bit = 25
    [Boolean] = 2
    Box = 3
    Bytea = 4
    [Char] = 6
    Circle = 5
    [Date] = 7
    [Double] = 8
    Inet = 24
    [Integer] = 9
    Interval = 30
    Line = 10
    LSeg = 11
    MacAddr = 34
    Money = 12
    Name = 32
    Numeric = 13
    Oidvector = 29
    Path = 14
    Point = 15
    Polygon = 16
    Real = 17
    Refcursor = 23
    Smallint = 18
    Text = 19
    Time = 20
    Timestamp = 21
    TimestampTZ = 26
    TimeTZ = 31
    Uuid = 27
    Varchar = 22
    Xml = 28
End Enum
