''' <summary>
''' Finds the data points that trigger a macro or macro template.
''' </summary>
Public Interface IMacroTriggerParserService
    Function HasTriggers(item As clsMacro) As Boolean
    Function HasTriggers(item As clsMacroVorlage) As Boolean
    Function GetTriggers(item As clsMacro) As List(Of String)
    Function GetTriggers(item As clsMacroVorlage) As List(Of String)
    Function GetTriggers(itemName As String, macroType As ManualMacroInvokeType) As List(Of String)
End Interface
