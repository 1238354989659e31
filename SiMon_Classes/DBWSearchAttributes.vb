''' <summary>
''' Flag bits combinable with Or; Value is bit 4, worth 16.
''' </summary>
<Flags()>
Public Enum DBWSearchAttributes
    None = 0
    Name = 1
    Unit = 1 << 1
    Value = 1 << 4
End Enum
