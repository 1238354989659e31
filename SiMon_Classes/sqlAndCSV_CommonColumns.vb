''' <summary>
''' Column identifiers shared by SQL and CSV data, numbered from zero in declared order.
''' </summary>
Public Enum sqlAndCSV_CommonColumns
    [oid]
    [name]
    [dataobject]
    [updatechecksum]
    [kks]
End Enum
