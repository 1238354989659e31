Imports System.Net
Imports System.Net.Sockets
Imports SiMon_Classes

Public Class NetworkTests

    Private Shared Function SendAndReceive(data As List(Of String)) As String
        Dim crypt As New CryptoLib.CryptWithSalt("test pass", "test salt")
        Using listener As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Dim port = CType(listener.Client.LocalEndPoint, IPEndPoint).Port
            modNetwork.SendUDP("PC1", clsSiMonInstanz.InstanzTyp._Viewer, IPAddress.Loopback, port, data, crypt)
            Dim receive = listener.ReceiveAsync()
            Assert.True(receive.Wait(5000), "no hello arrived on 127.0.0.1")
            Return crypt.Decrypt(Text.Encoding.ASCII.GetString(receive.Result.Buffer))
        End Using
    End Function

    <Fact>
    Public Sub HelloPayloadArrivesEncryptedOnLoopback()
        Assert.Equal("PC1|_Viewer|@hello|SiMon", SendAndReceive(New List(Of String) From {"@hello", "ignored"}))
    End Sub

    <Fact>
    Public Sub PayloadEndsAtTheFirstBlankItem()
        Assert.Equal("PC1|_Viewer|@requesthello|SiMon", SendAndReceive(New List(Of String) From {"@requesthello", "SiMon", "", "dropped"}))
    End Sub
End Class
