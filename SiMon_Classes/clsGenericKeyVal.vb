''' <summary>
''' Pairs a key with a value, and the constructor sets both once.
''' </summary>
Public Class clsGenericKeyVal(Of TKey, TValue)

    Public ReadOnly Key As TKey
    Public ReadOnly Value As TValue

    Public Sub New(key As TKey, value As TValue)
        Me.Key = key
        Me.Value = value
    End Sub

End Class
