' Shows a schema object in a window by setting it as the data context for binding.
Imports SiMon_Classes

Public Class winSchemaXAML
    Sub New(schema As clsSchemaXAML)

        InitializeComponent()
        Me.DataContext = schema
    End Sub
End Class
