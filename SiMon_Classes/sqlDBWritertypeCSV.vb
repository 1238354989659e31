''' <summary>
''' Writer target kinds; all is zero, the default, ahead of the specific tables.
''' </summary>
Public Enum sqlDBWritertypeCSV
    all
    [datapoint]
    [checklistcheck]
    [type_of]
    [KKS]
End Enum
