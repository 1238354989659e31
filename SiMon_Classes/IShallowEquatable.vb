''' <summary>
''' Compares the ShallowEqualProperty-marked properties of two items (see ShallowCompareHelper).
''' </summary>
Public Interface IShallowEquatable(Of T)
    Function ShallowEquals(other As T) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo)
End Interface
