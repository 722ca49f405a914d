''' <summary>
''' Bit-flag data categories whose values overlap; Text, for example, contains all of Bit's &amp;H8.
''' </summary>
<Flags()> _
Public Enum DataCategory
    None = &H0
    Numeric = &H83
    Text = &HC8
    DateTime = &H87
    Bit = &H8
    GUID = &H10
    LongText = &HC9
    Time = &H86
    All = &HDF
    NumericList = &H400
    TextList = &H800
End Enum
