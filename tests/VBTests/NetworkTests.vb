Imports System.Net
Imports System.Net.Sockets
Imports SiMon_Classes

Public Class NetworkTests

    <Fact>
    Public Sub PayloadEndsAtTheFirstBlankItem()
        Dim crypt As New CryptoLib.CryptWithSalt("test pass", "test salt")
        ' Port 0 lets the system pick a free loopback port, which is then read back from
        ' LocalEndPoint.
        Using listener As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Dim port = CType(listener.Client.LocalEndPoint, IPEndPoint).Port
            modNetwork.SendUDP("PC1", clsSiMonInstanz.InstanzTyp._Viewer, IPAddress.Loopback, port, New List(Of String) From {"@requesthello", "SiMon", "", "dropped"}, crypt)
            Dim receive = listener.ReceiveAsync()
            Assert.True(receive.Wait(5000), "no hello arrived on 127.0.0.1")
            ' The received datagram is decrypted with the same pass and salt. It is the sender
            ' name, the instance type and the items joined by "|", stopping at the first empty
            ' item, so "dropped" never arrives.
            Assert.Equal("PC1|_Viewer|@requesthello|SiMon", crypt.Decrypt(Text.Encoding.ASCII.GetString(receive.Result.Buffer)))
        End Using
    End Sub
End Class
