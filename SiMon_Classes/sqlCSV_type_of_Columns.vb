''' <summary>
''' Column identifiers for type_of data, numbered from zero in declared order.
''' </summary>
Public Enum sqlCSV_type_of_Columns
    [name]
    [type]
    [oid]
End Enum
