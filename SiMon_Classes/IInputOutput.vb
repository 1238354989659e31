''' <summary>
''' Marks a connection definition to field devices (an input/output transport).
''' </summary>
Public Interface IInputOutput
End Interface
