''' <summary>
''' Checks whether a text can be stored as the value of a data point of a given type. Numbers and
''' dates are read in the current culture, as SetLastValueBasedOnValueType reads them.
''' </summary>
Public Module modValuePlausibility
    Public Function HasDKValueCorrectFormat(valuetyp As clsDataKonfig.DataKonfigTyp, value As String) As Boolean
        Select Case valuetyp
            Case clsDataKonfig.DataKonfigTyp._Bool
                Return Integer.TryParse(value, New Integer)
            Case clsDataKonfig.DataKonfigTyp._Integer
                Return Long.TryParse(value, New Long)
            Case clsDataKonfig.DataKonfigTyp._Numeric
                Return Double.TryParse(value, New Double)
            Case clsDataKonfig.DataKonfigTyp._DateTime
                Return Date.TryParse(value, New Date)
            Case clsDataKonfig.DataKonfigTyp._String, clsDataKonfig.DataKonfigTyp._XAML
                Return value IsNot Nothing
            Case Else
                Return False
        End Select
    End Function
End Module
