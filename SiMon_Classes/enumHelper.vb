Public Module modEnumHelper
    ''' <summary>
    ''' Gets all values and description of an ENUM.
    ''' The underlying ENUM must be given by Type
    '''  i.e. use GetAllValuesAndDescriptions(GetType(enumType))
    ''' </summary>
    ''' <returns>list of ENUM value and description pairs as EnumValueDescription</returns>
    Public Function GetAllValuesAndDescriptions(type As Type) As IEnumerable(Of EnumValueDescription)
        ' A non-enum type gives an empty sequence rather than an exception.
        If Not type.IsEnum Then
            Return Enumerable.Empty(Of EnumValueDescription)()
        End If

        ' The query is lazy, so descriptions are read again on every enumeration. EnumValue holds
        ' the boxed enum value.
        Return [Enum].GetValues(type).OfType(Of [Enum]).Select(Function(e) New EnumValueDescription() With {.EnumValue = e, .EnumDescription = e.GetEnumDescription()})
    End Function

End Module

Public Class EnumValueDescription
    Public Property EnumValue As Object
    Public Property EnumDescription As String

End Class
