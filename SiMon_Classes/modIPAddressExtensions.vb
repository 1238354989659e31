' Extension helpers for IP addresses: broadcast calculation forwards to modNetwork, and ToIP
' parses text.
Imports System.Net

Public Module modIPAddressExtensions
    <Runtime.CompilerServices.Extension()>
    Public Function GetBroadcastAddress(address As IPAddress, subnetMaskAddress As IPAddress) As IPAddress
        Return modNetwork.GetBroadcastAddress(address, subnetMaskAddress)
    End Function

    ''' <summary>
    ''' Returns Nothing for blank or unparsable text instead of throwing; IPAddress.TryParse accepts
    ''' both IPv4 and IPv6.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function ToIP(stringAddress As String) As IPAddress
        If String.IsNullOrWhiteSpace(stringAddress) Then
            Return Nothing
        End If

        Dim parsedIPAddress As IPAddress = Nothing
        If Not (IPAddress.TryParse(stringAddress, parsedIPAddress)) Then
            Return Nothing
        End If

        Return parsedIPAddress
    End Function
End Module
