''' <summary>
''' Attribute carrying a single settable name string given at construction.
''' </summary>
Public Class SimonControlNameAttribute
    Inherits Attribute

    Property Name As String

    Sub New(name As String)
        Me.Name = name
    End Sub

End Class
