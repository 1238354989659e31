' Sends pipe-delimited, encrypted UDP packets out of each local IPv4 address and finds those
' addresses in a platform-specific way: a DNS lookup of the host name on Windows, an
' ifconfig-based list on Linux. BroadcastHelloRequest passes a fixed payload to BroadcastUDP,
' which sends to the limited broadcast address through SendUDP, and SendUDP loops over
' GetLocalIPv4Addresses. Except for GetBroadcastAddress, errors are logged through LogError and
' swallowed, so callers get an empty list or Nothing, never an exception. GetBroadcastAddress
' works out a subnet broadcast address from an address and its mask.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports GeneralTools.Models

Public Module modNetwork
    Public Sub BroadcastHelloRequest(ByVal senderName As String, encryption As CryptoLib.ICrypt, _
                                     Optional ByVal port As Integer = 18977)
        Try
            Dim responseData As New List(Of String)
            responseData.Add("@requesthello")
            responseData.Add("SiMon")

            BroadcastUDP(senderName, clsSiMonInstanz.InstanzTyp._Viewer, port, responseData, encryption)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Broadcast message to all devices on the network.
    ''' </summary>
    ''' <param name="senderName"></param>
    ''' <param name="senderType"></param>
    ''' <param name="port"></param>
    ''' <param name="data">Any data to be send.  Delimite one value by a |.  First will be ID of package type (i.e. @Hello)</param>
    Public Sub BroadcastUDP(ByVal senderName As String, ByVal senderType As clsSiMonInstanz.InstanzTyp, ByVal port As Integer,
                            ByVal data As List(Of String), encryption As CryptoLib.ICrypt)
        Try
            SendUDP(senderName, senderType, IPAddress.Broadcast, port, data, encryption)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends data to all devies within network.  Sends multiple messages since it uses all available endpoints.
    ''' </summary>
    ''' <param name="senderName"></param>
    ''' <param name="senderType"></param>
    ''' <param name="ip"></param>
    ''' <param name="port"></param>
    ''' <param name="data">Any data to be send.  Delimite one value by a |.  First will be ID of package type (i.e. @Hello)</param>
    Public Sub SendUDP(ByVal senderName As String, ByVal senderType As clsSiMonInstanz.InstanzTyp, _
                       ByVal ip As IPAddress, ByVal port As Integer,
                       ByVal data As List(Of String), encryption As CryptoLib.ICrypt)

        ' Characters outside ASCII in the encrypted text would be sent as '?'.
        Dim asciiEncoding As System.Text.ASCIIEncoding = New System.Text.ASCIIEncoding()

        Dim delimiter As String = "|"

        Try
            '***************************************************************************
            ' Be sure to send to all available endpoints.  
            '***************************************************************************
            For Each localAddress In GetLocalIPv4Addresses()

                ' The inner Try lets a failure on one interface be logged while the remaining
                ' interfaces are still tried.
                Try
                    ' Binding to the local address with port 0 lets the system pick a free port
                    ' and makes the packet leave through that interface.
                    Using client As UdpClient = New UdpClient(New IPEndPoint(localAddress, 0))

                        client.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Broadcast, 1)
                        ' DontRoute keeps the packet off the routing tables, so it goes only to
                        ' directly attached networks.
                        client.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.DontRoute, 1)
                        ' The Boolean overload passes True as 1, so the packet's time-to-live is 1
                        ' hop.
                        client.Client.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.IpTimeToLive, True)

                        client.EnableBroadcast = True

                        Dim dataString As New StringBuilder()

                        dataString.Append(senderName).Append(delimiter)
                        dataString.Append(senderType.ToString)
                        ' An empty list sends only the sender name and type, e.g. "name|_Viewer".
                        If data.Count > 0 Then
                            ' The comparison is exact and case-sensitive; a first item of "@hello"
                            ' always sends "@hello|SiMon" and ignores any other items.
                            If String.Equals(data(0), "@hello") Then
                                dataString.Append(delimiter).Append("@hello").Append(delimiter).Append("SiMon")
                            Else
                                For Each subItem As String In data
                                    ' The first blank or Nothing item ends the list, so {"@x", "",
                                    ' "y"} sends only "|@x" after the sender fields.
                                    If String.IsNullOrWhiteSpace(subItem) Then Exit For
                                    dataString.Append(delimiter).Append(subItem)
                                Next
                            End If
                        End If

                        Dim dataToSend As String = dataString.ToString
                        ' The whole delimited string is encrypted as one unit, then encoded to
                        ' bytes.
                        Dim dataToSendEncrypted As String = encryption.Encrypt(dataToSend)

                        Dim sendBytes As [Byte]() = asciiEncoding.GetBytes(dataToSendEncrypted)

                        client.Send(sendBytes, sendBytes.Length, New IPEndPoint(ip, port))

                    End Using

                Catch ex As Exception
                    LogError(ex)
                End Try
            Next

        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' On Windows each entry carries the limited broadcast address and no second value; on Linux
    ''' the entries come from GetLocalIPv4AddressInfoForLinux with loopback removed.
    ''' </summary>
    Public Function GetBroadcastAddressInformation() As List(Of IPAddressInfo)
        Dim result As New List(Of IPAddressInfo)

        If modOSPlatform.IsLinux Then
            result.AddRange(GetLocalIPv4AddressInfoForLinux())
        Else
            result.AddRange(GetLocalIPv4AddressInfoForWindows())
        End If

        Return result
    End Function

    ''' <summary>
    ''' Retrieves the IPAddress for all network cards on the device.
    ''' </summary>
    Public Function GetLocalIPv4Addresses(ipFilter As String) As List(Of System.Net.IPAddress)

        ' A blank filter means no filtering, so every local IPv4 address is returned.
        If String.IsNullOrWhiteSpace(ipFilter) Then Return GetLocalIPv4Addresses()

        Return GetLocalIPv4Addresses(New List(Of String) From {ipFilter})
    End Function

    ''' <summary>
    ''' Retrieves the IPAddress for all network cards on the device.
    ''' </summary>
    Public Function GetLocalIPv4Addresses(Optional ipFilter As IEnumerable(Of String) = Nothing) As List(Of System.Net.IPAddress)
        Dim adresses As New List(Of System.Net.IPAddress)

        Try
            Dim localIPs As New List(Of IPAddress)

            If modOSPlatform.IsLinux Then
                localIPs.AddRange(GetLocalIPv4AddressesForLinux())
            Else
                localIPs.AddRange(GetLocalIPv4AddressesForWindows())
            End If

            Dim resultToAdd As IEnumerable(Of System.Net.IPAddress) = If(ipFilter Is Nothing,
                                                                 localIPs,
                                                                 localIPs.Where(Function(x) ipFilter.Contains(x.ToString)))

            If resultToAdd IsNot Nothing AndAlso resultToAdd.Any Then
                adresses.AddRange(resultToAdd)
            End If


        Catch ex As Exception
            LogError(ex)
        End Try

        Return adresses
    End Function

    ''' <summary>
    ''' Retrieves the IPAddress for all network cards on the device.
    ''' </summary>
    Public Function GetLocalIPv4AddressesForWindows() As List(Of System.Net.IPAddress)
        Dim adresses As New List(Of System.Net.IPAddress)

        Try

            'For here: https://stackoverflow.com/a/1069748
            Dim host As IPHostEntry
            ' The result depends on what the resolver returns for this machine's own name; only
            ' IPv4 entries that are not loopback are kept.
            host = Dns.GetHostEntry(Dns.GetHostName())

            ' The null-conditional chain leaves result as Nothing if the host entry or its list is
            ' missing, and the check below turns that into an empty list.
            Dim result As IEnumerable(Of IPAddress) = host?.AddressList?.
                Where(Function(ip) ip.AddressFamily = AddressFamily.InterNetwork _
                      AndAlso Not IPAddress.IsLoopback(ip))

            If result IsNot Nothing AndAlso result.Any Then
                adresses.AddRange(result)
            End If

        Catch ex As Exception
            LogError(ex)
        End Try

        Return adresses
    End Function


    Public Function GetLocalIPv4AddressesForLinux() As List(Of System.Net.IPAddress)
        Dim adresses As New List(Of System.Net.IPAddress)

        Try
            ' On other platforms an empty list is returned without calling the Linux tooling.
            If Not modOSPlatform.IsLinux Then Return adresses

            Dim addressInfo = GetLocalIPv4AddressInfoForLinux()
            Dim resultToAdd = addressInfo.Select(Function(x) x.IP)

            If resultToAdd IsNot Nothing AndAlso resultToAdd.Any Then
                adresses.AddRange(resultToAdd)
            End If

        Catch ex As Exception
            LogError(ex)
        End Try

        Return adresses

    End Function

    Public Function GetLocalIPv4AddressInfoForLinux() As List(Of IPAddressInfo)
        Dim adresses As New List(Of IPAddressInfo)

        Try
            If Not modOSPlatform.IsLinux Then Return adresses

            Dim addressInfo = Cli.ExecuteIfConfig()
            ' Loopback entries are removed from whatever ExecuteIfConfig returns; on failure the
            ' empty list below is returned.
            Return addressInfo.Where(Function(x) Not System.Net.IPAddress.IsLoopback(x.IP)).ToList
        Catch ex As Exception
            LogError(ex)
        End Try

        Return adresses

    End Function

    Public Function GetLocalIPv4AddressInfoForWindows() As List(Of IPAddressInfo)
        Dim result As New List(Of IPAddressInfo)

        Try
            Dim addresses As List(Of IPAddress) = GetLocalIPv4AddressesForWindows()

            For Each adr In addresses
                Dim item As New IPAddressInfo(adr, Nothing, IPAddress.Broadcast)
                result.Add(item)
            Next
        Catch ex As Exception
            LogError(ex)
        End Try

        Return result

    End Function


    ''' <summary>
    ''' Gets teh ip address of our local device.
    ''' </summary>
    ''' <remarks>Doesn't work on all devices.  Use GetLocalIPv4Addresses()</remarks>
    Public Function GetLocalIPv4AddressesUsingGoogleDNS() As System.Net.IPAddress
        Dim result As System.Net.IPAddress = Nothing

        Try
            Using probeSocket = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Dgram, 0)
                probeSocket.Connect("8.8.8.8", 65530)
                Dim localEndPoint As System.Net.IPEndPoint = probeSocket.LocalEndPoint
                ' Returning inside Using still closes the socket.
                Return localEndPoint.Address
            End Using

        Catch ex As Exception
            LogError(ex)
        End Try

        Return result
    End Function


    Public Function GetBroadcastAddress(address As IPAddress, subnetMask As IPAddress) As IPAddress
        Dim adressBytes = address.GetAddressBytes()
        Dim subnetMaskBytes = subnetMask.GetAddressBytes()

        If (adressBytes.Length <> subnetMaskBytes.Length) Then
            Throw New ArgumentException("Lengths of IP address and subnet mask do not match.")
        End If

        Dim broadcastAddress As Byte() = New Byte(adressBytes.Length - 1) {}

        For i As Integer = 0 To broadcastAddress.Length - 1
            broadcastAddress(i) = adressBytes(i) Or ((subnetMaskBytes(i)) Xor 255)
        Next i

        Return New IPAddress(broadcastAddress)
    End Function

End Module
