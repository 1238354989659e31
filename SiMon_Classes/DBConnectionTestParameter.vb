''' <summary>
''' Immutable bundle of database type, server, location or alias, user and port for a connection
''' test; the constructor sets each read-only field once.
''' </summary>
Public Class DBConnectionTestParameter
    Public Sub New(dBType As enumDBType, dBServer As String, dBLocationOrAlias As String, user As String, port As Integer)
        Me.DBType = dBType
        Me.DBServer = dBServer
        Me.DBLocationOrAlias = dBLocationOrAlias
        Me.User = user
        Me.Port = port
    End Sub

    Public ReadOnly DBServer As String
    Public ReadOnly DBLocationOrAlias As String
    Public ReadOnly User As String
    Public ReadOnly Port As Integer
    Public ReadOnly DBType As enumDBType

End Class
