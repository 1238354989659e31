Public Module modBoolExtensions
    ''' <summary>
    ''' Returns a string "1" if the given input is true, otherwise "0"
    ''' </summary>
    Public Function BoolToDBString(input As Boolean) As String
        ' Booleans are stored as the strings "1" and "0".
        Return If(input, "1", "0")
    End Function
End Module
