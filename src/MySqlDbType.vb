''' <summary>
''' Codes of the MySQL driver's ProviderType schema column. Char shares String's code, which
''' MySQL reports for CHAR columns.
''' </summary>
Public Enum MySqlDbType
    Binary = 600
    Bit = 16
    [Byte] = 1
    [Char] = 254
    [Date] = 10
    DateTime = 12
    [Decimal] = 0
    [Double] = 5
    [Enum] = 247
    Float = 4
    Guid = 800
    Int16 = 2
    Int24 = 9
    Int32 = 3
    Int64 = 8
    LongText = 751
    MediumText = 750
    NewDecimal = 246
    Newdate = 14
    [String] = 254
    Text = 752
    Time = 11
    Timestamp = 7
    UByte = 501
    UInt16 = 502
    UInt24 = 509
    UInt32 = 503
    UInt64 = 508
    VarChar = 253
    VarString = 15
    Year = 13
End Enum
