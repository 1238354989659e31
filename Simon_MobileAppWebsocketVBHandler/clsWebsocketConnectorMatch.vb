' Builds a connector from an existing one by copying its settings and rebuilding its read and
' write lists with new item objects. It adds a websocket client property that the XML serializer
' skips.
Imports SiMon_Classes

Public Class clsWebsocketConnectorMatch
    Inherits clsHostWebsocketConnector

    Public Sub New(ByVal connectorInfo As clsHostWebsocketConnector)
        Me.Active = connectorInfo.Active
        Me.Channel = connectorInfo.Channel
        Me.ForceRouter = connectorInfo.ForceRouter
        Me.ID = connectorInfo.ID
        Me.IsRemoteConnection = connectorInfo.IsRemoteConnection
        Me.Network = connectorInfo.Network
        Me.Port = connectorInfo.Port
        Me.sName = connectorInfo.sName
        Me.Target = connectorInfo.Target

        ' Each read and write is recreated rather than shared, so later edits to these list items
        ' leave the source connector's items untouched.
        For Each oRead In connectorInfo.Reads
            Dim newRead = New clsHostWebsocketRead
            newRead.Active = oRead.Active
            newRead.DKNewName = oRead.DKNewName
            newRead.refDKSName = oRead.refDKSName
            newRead.ID = oRead.ID
            newRead.RefDK = oRead.RefDK
            newRead.refDKSName = oRead.refDKSName
            newRead.refHost = oRead.refHost
            Me.Reads.Add(newRead)
        Next

        For Each oWrite In connectorInfo.Writes
            Dim newWrite = New clsHostWebsocketWrite
            newWrite.Active = oWrite.Active
            newWrite.DKNewName = oWrite.DKNewName
            newWrite.refDKSName = oWrite.refDKSName
            newWrite.ID = oWrite.ID
            newWrite.RefDK = oWrite.RefDK
            newWrite.refDKSName = oWrite.refDKSName
            newWrite.refHost = oWrite.refHost
            Me.Writes.Add(newWrite)
        Next

    End Sub

    ''' <summary>
    ''' XmlIgnore keeps the live client out of any XML produced from this object.
    ''' </summary>
    <Xml.Serialization.XmlIgnore>
    Public Property WebsocketClient As clsWSClient

End Class
