''' <summary>
''' Field attribute that stores one read-only string given to its constructor.
''' </summary>
<AttributeUsage(AttributeTargets.Field)>
Public Class XNSystemInfoAttribute
    Inherits Attribute

    Public ReadOnly Property bezString As String

    Public Sub New(_bezString As String)
        Me.bezString = _bezString
    End Sub

End Class
