''' <summary>
''' Pairs a type with the list of its properties reported as unequal, both set only through the
''' constructor. The list reference is stored as given, so caller and structure share one list, and
''' a default instance holds Nothing for both.
''' </summary>
Public Structure UnequalPropertyValueInfo
  Public Sub New(ByVal itemType As System.Type, ByVal unequalProperties As System.Collections.Generic.List(Of System.Reflection.PropertyInfo))
    _ItemType = itemType
    _UnequalProperties = unequalProperties
  End Sub

  Private _ItemType As System.Type
  Public ReadOnly Property ItemType As System.Type
    Get
      Return _ItemType
    End Get
  End Property

  Private _UnequalProperties As System.Collections.Generic.List(Of System.Reflection.PropertyInfo)

  Public ReadOnly Property UnequalProperties As System.Collections.Generic.List(Of System.Reflection.PropertyInfo)
    Get
      Return _UnequalProperties
    End Get
  End Property
End Structure
