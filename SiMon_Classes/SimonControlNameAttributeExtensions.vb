Public Module SimonControlNameAttributeExtensions

    ''' <summary>
    ''' Gets the associated XAML name of a control type.
    ''' </summary>
    Public Function GetSimonControlName(simonControl As XamlControlType) As String
        ' Returns an empty string, never Nothing, for control types without the attribute.
        Dim attribute = simonControl.GetEnumAttribute(Of SimonControlNameAttribute)()
        If attribute Is Nothing Then
            Return ""
        End If
        Return attribute.Name
    End Function
End Module
