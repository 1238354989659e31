''' <summary>
''' Dictionary whose indexer returns Nothing, the default of TValue, for a missing key instead of
''' throwing; the setter adds or overwrites.
''' </summary>
Public Class clsMacroDictionary(Of TKey, TValue)
    Inherits Dictionary(Of TKey, TValue)

    Default Public Overloads Property Item(key As TKey) As TValue
        Get
            Dim v As TValue
            If Not TryGetValue(key, v) Then Return Nothing
            Return v
        End Get
        Set
            MyBase.Item(key) = Value
        End Set
    End Property

End Class
