''' <summary>
''' Read-only carrier for a schema name, a target grid name and an array of replace strings, all set
''' once by the constructor.
''' </summary>
Public Class SimonButtonClickData

    Public ReadOnly Property SchemaName As String
    Public ReadOnly Property TargetGrid As String
    Public ReadOnly Property Replaces As String()

    Public Sub New(schemaName As String, targetGrid As String, replaces As String())
        Me.SchemaName = schemaName
        Me.TargetGrid = targetGrid
        ' The array is kept by reference, so changes the caller makes to its elements stay visible
        ' here.
        Me.Replaces = replaces
    End Sub

    ''' <summary>
    ''' Should be used in debugging, not for actual processing.
    ''' </summary>
    Public Overrides Function ToString() As String
        ' Replace entries are joined with "|" into one quoted string.
        Return $"TargetSchema: '{Me.SchemaName}', TargetGrid: '{Me.TargetGrid}', Replaces: '{String.Join("|", Me.Replaces)}'"
    End Function

End Class
