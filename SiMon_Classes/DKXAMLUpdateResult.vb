''' <summary>
''' Six sequential outcomes, NoChange being zero and therefore the default value.
''' </summary>
Public Enum DKXAMLUpdateResult
    NoChange
    Update
    UpdateandValidate
    NewDK
    ReuseDK
    RemoveDK
End Enum
