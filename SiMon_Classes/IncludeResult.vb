''' <summary>
''' An immutable pair whose two values are set only in the constructor.
''' </summary>
Public Class IncludeResult
    Public ReadOnly Property Schema As String
    Public ReadOnly Property Replaces As String

    Public Sub New(ByVal schema As String, ByVal replaces As String)
        Me.Schema = schema
        Me.Replaces = replaces
    End Sub

End Class
