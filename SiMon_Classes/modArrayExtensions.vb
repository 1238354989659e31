Imports System.Text
Imports Newtonsoft.Json

Public Module modArrayExtensions
    ''' <summary>
    ''' Converts array of 2-dimensional array to a printable string in the format {{x1,x2,...},{y1,y2,...},...},
    ''' where the n-th element of a row belongs to the same node.
    ''' </summary>
    ''' <param name="data">2-dimensional array of type T</param>
    ''' <returns>A string containing the array of the form {{x1,x2,...},{y1,y2,...},...}.</returns>
    Public Function ToPrintableString(Of TArrayType)(data As TArrayType(,)) As String
        ' Elements are grouped by the second dimension. A (2,3) array prints as three groups of
        ' two, and element i of every group belongs to node i. Elements must not be Nothing
        ' because ToString is called on each.
        Dim builder As New StringBuilder()

        Dim nodeSize As Integer = data.GetLength(0)
        Dim dimension As Integer = data.GetLength(1)
        builder.Append("{"c)
        For j As Integer = 0 To dimension - 1
            If j > 0 Then builder.Append(","c)

            builder.Append("{"c)
            For i As Integer = 0 To nodeSize - 1
                If i > 0 Then builder.Append(","c)
                builder.Append(data(i, j).ToString())
            Next
            builder.Append("}"c)
        Next
        builder.Append("}"c)

        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Converts the given 2-dimensional array structured by nodes to a JSON string.
    ''' </summary>
    ''' <param name="data">2-dimensional array of type T</param>
    ''' <returns>A JSON string representing the array.</returns>
    Public Function ToJsonString(Of TArrayType)(data As TArrayType(,)) As String
        Try
            ' Json.NET writes the first dimension as the outer array, which is transposed compared
            ' to ToPrintableString. Any serialisation error gives an empty string.
            Return JsonConvert.SerializeObject(data)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Converts the given JSON string into a 2-dimensional array of type TArrayType.
    ''' The data given must be an array of arrays representing the rows and columns.
    ''' </summary>
    ''' <param name="data">JSON string representing an array of arrays.</param>
    Public Function ToMultiDimensionalArray(Of TArrayType)(data As String) As TArrayType(,)
        Try
            ' Malformed JSON or rows of unequal length give Nothing instead of an exception.
            Return JsonConvert.DeserializeObject(Of TArrayType(,))(data)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Module
