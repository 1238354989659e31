''' <summary>
''' Clone gives a shallow copy, DeepClone a copy that shares no mutable parts.
''' </summary>
Public Interface ICloneable(Of T)
    Function Clone() As Object
    Function DeepClone() As T
End Interface
