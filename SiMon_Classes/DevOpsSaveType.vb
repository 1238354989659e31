''' <summary>
''' Kind of configuration item that a DevOps change saves.
''' </summary>
Public Enum DevOpsSaveType
    Datakonfigs = 0
    Exports
    FilterIN
    Formulas
    HTML
    XNSystem
    XNSystemHistory
    CommonMacroCode
    HostWebSocketConnector
    BACNetTransport
    Macros
    MacroTemplates
End Enum
