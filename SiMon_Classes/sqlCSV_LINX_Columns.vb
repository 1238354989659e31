''' <summary>
''' Column identifiers for LINX CSV data, numbered from zero in declared order.
''' </summary>
Public Enum sqlCSV_LINX_Columns
    [scontainer]
    [sequipment]
    [sub1]
    [sub2]
    [maschinenbezeichnung]
    [referencemaschinenbezeichnung]
    [abteilung]
End Enum
