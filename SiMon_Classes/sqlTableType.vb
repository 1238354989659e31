''' <summary>
''' Table kinds numbered from zero in declared order; datapoint is the default.
''' </summary>
Public Enum sqlTableType
    [datapoint]
    [checklistcheck]
    [type_of]
    [CSV_LINX]
    [KKS]
End Enum
