''' <summary>
''' A configuration item that DevOps change tracking can identify, compare and save.
''' </summary>
Public Interface IDevOpsChangeable
    Function GetIdentifier() As String
    Sub SetIdentifier(ParamArray identifierValues() As String)
    Function GetDevOpsSaveType() As DevOpsSaveType
End Interface

Public Interface IDevOpsChangeable(Of T)
    Inherits IDevOpsChangeable, IShallowEquatable(Of T)
End Interface
