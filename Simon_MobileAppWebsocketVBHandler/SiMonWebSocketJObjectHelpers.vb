Imports System.Text
Imports WebSockets.Client
Imports Newtonsoft.Json.Linq
Imports WebSockets.Common
Imports SiMon_Classes

''' <summary>
''' This class implements static functions that are used by the host and the
''' mobile app.
''' </summary>
Public Class SiMonWebSocketJObjectHelpers
    ''' <summary>
    ''' Maps a method name, compared case-insensitively, to a rewrite applied by CheckAndUseSwapper.
    ''' Add an entry here to rewrite another message type.
    ''' </summary>
    Private Shared JSwappers As New List(Of (method As String, changeAction As Func(Of JObject, JObject))) From {
        ("PostDK", New Func(Of JObject, JObject)(AddressOf Swapper_PostDK)),
        ("RealTimeDK", New Func(Of JObject, JObject)(AddressOf Swapper_RealTimeDK))}

    ''' <summary>
    ''' Characters in a DK value that force the Base64 message variants. The same character is used
    ''' as the field separator in "d".
    ''' </summary>
    Private Shared RealTimePostDK_SpecialChars As New List(Of String) From {
        "|"
    }

    ''' <summary>
    ''' Generates the basic JObject for communication with the host in a standardized way
    ''' Replace the members of the message according to your need after receiving it
    ''' </summary>
    ''' <param name="receiverID">currently implemented for clients, may be changed later to net or host level</param>
    ''' <param name="method"></param>
    ''' <param name="value"></param>
    ''' <param name="callbackid"></param>
    ''' <param name="nameforvalue"></param>
    ''' <returns></returns>
    Public Shared Function GenerateJObjectForSiMonWebsocket(receiverID As String, method As String,
                                                      Optional value As String = "", Optional callbackid As String = "",
                                                      Optional nameforvalue As String = "value",
                                                      Optional parameterKeyValues As Dictionary(Of String, String) = Nothing,
                                                      Optional receiver As clsWSBase = Nothing,
                                                      Optional allowNoReceiver As Boolean = False,
                                                      Optional CheckForSwapper As Boolean = False) As JObject
        Dim newmessage As New JObject

        ' Each message gets a callback ID. An empty one is replaced with a new GUID string.
        If String.IsNullOrEmpty(callbackid) Then
            callbackid = Guid.NewGuid.ToString
        End If

        ' An explicit receiverID wins over receiver. With neither given, allowNoReceiver decides
        ' between throwing and sending with an empty clientID.
        If String.IsNullOrEmpty(receiverID) Then
            If receiver Is Nothing Then
                If allowNoReceiver = True Then
                    ' -> no receiver allowed
                Else
                    Throw New ArgumentNullException($"{NameOf(receiverID)}|{NameOf(receiver)}")
                End If
            Else
                receiverID = receiver.activeClient.WebSocketServiceID
            End If
        End If

        newmessage.Add("m", method)
        newmessage.Add("c_id", callbackid)
        newmessage.Add("clientID", receiverID)
        If Not value = "" Then
            newmessage.Add(nameforvalue, value)
        End If

        ' JObject.Add throws on a duplicate key, so parameter keys must not repeat "m", "c_id",
        ' "clientID" or the value name.
        If parameterKeyValues IsNot Nothing Then
            For Each keyPair In parameterKeyValues
                newmessage.Add(keyPair.Key, keyPair.Value)
            Next
        End If

        ' Runs last so the swapper sees the complete message, including parameters.
        If CheckForSwapper Then
            newmessage = CheckAndUseSwapper(newmessage)
        End If

        Return newmessage

    End Function

    ''' <summary>
    ''' Adds or Replaces an ID for a message originally created for AbstractClientID
    ''' --> Replace specific instance with known ID
    ''' </summary>
    ''' <param name="inputObject"></param>
    ''' <param name="receiverClientID"></param>
    ''' <returns></returns>
    Public Shared Function AddOrSwapJObjectInfoForSiMonWebsocket(inputObject As JObject, receiverClientID As String,
                                                                 Optional receiver As clsWSBase = Nothing,
                                                                 Optional additionalChanges As Dictionary(Of String, String) = Nothing) As JObject
        ' Works on a copy; inputObject is left unchanged.
        Dim newmessage As New JObject(inputObject)
        If receiver Is Nothing Then
            ' -> use given ID
        Else
            receiverClientID = receiver.activeClient.WebSocketServiceID
        End If
        ' An empty ID keeps the copied clientID.
        If Not String.IsNullOrEmpty(receiverClientID) Then
            newmessage("clientID") = receiverClientID
        End If

        If additionalChanges IsNot Nothing Then
            For Each keyPair In additionalChanges
                ' The indexer adds or overwrites, so existing keys are replaced rather than
                ' rejected.
                newmessage(keyPair.Key) = keyPair.Value
            Next
        End If

        Return newmessage
    End Function

#Region "JObject Swapper"

    ''' <summary>
    ''' Returns the same instance when there is no "m" field or no matching swapper.
    ''' </summary>
    Private Overloads Shared Function CheckAndUseSwapper(input As JObject) As JObject

        Dim result = input

        If input.ContainsKey("m") Then
            Dim tMessage As String = input("m").ToString

            ' -> JSwapper is in use
            Dim retSwap = JSwappers.Find(Function(x As (method As String, changeAction As Func(Of JObject, JObject))) As Boolean
                                             Return x.method.ToLower = tMessage.ToLower
                                         End Function)

            ' Find returns a default tuple when nothing matches, whose changeAction is Nothing.
            If retSwap.changeAction IsNot Nothing Then
                result = retSwap.changeAction(result)
            End If
        End If

        Return result
    End Function

#Region "RealTimeDK"
    ''' <summary>
    ''' Expects "d" as "name|value" or "name|value|time", where the value may itself contain "|".
    ''' Only when the value contains a special character does it turn into RealTimeDKBase64, with
    ''' the value Base64-encoded in "d", the name in "dk" and the parsed time in "dt". A missing "d"
    ''' fails before any of this.
    ''' </summary>
    Private Shared Function Swapper_RealTimeDK(input As JObject) As JObject
        Dim newswap As New JObject(input)

        ' -> d-field with pipe "|" | base64 d-field | change m-field to RealTimeDKBase64
        Dim d_field = "d"
        Dim d_Value As String = newswap(d_field).ToString

        Dim dk_time As Date
        Dim dk_time_available As Boolean = False
        Dim dk_name As String
        Dim dk_value As String

        ' StringSplitOptions.None keeps empty parts, so part positions stay aligned with the
        ' separators.
        Dim dparts() = d_Value.Split(New String() {"|"}, StringSplitOptions.None)

        ' dk or value contain pipes -> check counts
        dk_name = dparts(0)
        ' Example: "Name|a|b" where "b" is not a date gives value "a|b". If the last part parses
        ' as a date, it is dropped from the value and kept as the time.
        If dparts.Count >= 3 Then
            ' last is datetime and one before is maybe pipe
            dk_time_available = Date.TryParse(dparts.Last, dk_time)
            Dim value_end_offset As Integer = dparts.Length - 1
            If dk_time_available Then
                value_end_offset = value_end_offset - 1
            End If
            dk_value = String.Join("|", dparts, 1, value_end_offset)
        ElseIf dparts.Count = 2 Then
            dk_value = dparts(1)
        Else
            ' no separator between dk and value...this should not happen
            Throw New Exception
        End If

        Dim anySpecialSign = False
        For Each sign In RealTimePostDK_SpecialChars
            If dk_value.ToString.Contains(sign) Then
                anySpecialSign = True
                Exit For
            End If
        Next

        If anySpecialSign Then
            ' change message
            newswap("m") = "RealTimeDKBase64"

            ' change d to base64
            If dk_time_available Then
                newswap("dt") = dk_time
            End If
            newswap(d_field) = ToBase64(dk_value)

            ' add dk name
            newswap("dk") = dk_name
        End If

        Return newswap
    End Function
#End Region

#Region "PostDK"
    ''' <summary>
    ''' Same parsing and rules as Swapper_RealTimeDK, but the message becomes PostDKBase64. A change
    ''' here usually belongs in both.
    ''' </summary>
    Private Shared Function Swapper_PostDK(input As JObject) As JObject
        Dim newswap As New JObject(input)

        ' -> d-field with pipe "|" | base64 d-field | change m-field to PostDKBase64
        Dim d_field = "d"
        Dim d_Value As String = newswap(d_field).ToString

        Dim dk_time As Date
        Dim dk_time_available As Boolean = False
        Dim dk_name As String
        Dim dk_value As String

        Dim dparts() = d_Value.Split(New String() {"|"}, StringSplitOptions.None)

        ' dk or value contain pipes -> check counts
        dk_name = dparts(0)
        ' Example: "Name|a|b" where "b" is not a date gives value "a|b". If the last part parses
        ' as a date, it is dropped from the value and kept as the time.
        If dparts.Count >= 3 Then
            ' last is datetime and one before is maybe pipe
            dk_time_available = Date.TryParse(dparts.Last, dk_time)
            Dim value_end_offset As Integer = dparts.Length - 1
            If dk_time_available Then
                value_end_offset = value_end_offset - 1
            End If
            dk_value = String.Join("|", dparts, 1, value_end_offset)
        ElseIf dparts.Count = 2 Then
            dk_value = dparts(1)
        Else
            ' no separator between dk and value...this should not happen
            Throw New Exception
        End If

        Dim anySpecialSign = False
        For Each sign In RealTimePostDK_SpecialChars
            If dk_value.ToString.Contains(sign) Then
                anySpecialSign = True
                Exit For
            End If
        Next

        If anySpecialSign Then
            ' change message
            newswap("m") = "PostDKBase64"

            ' change d to base64
            If dk_time_available Then
                newswap("dt") = dk_time
            End If
            newswap(d_field) = ToBase64(dk_value)

            ' add dk name
            newswap("dk") = dk_name
        End If

        Return newswap
    End Function
#End Region

    ''' <summary>
    ''' Must stay paired with FromBase64. Both use Encoding.Default, so text round-trips only where
    ''' both ends agree on that encoding.
    ''' </summary>
    Public Shared Function ToBase64(ByVal sText As String) As String
        Dim bytes As Byte() = System.Text.Encoding.Default.GetBytes(sText)
        Return Convert.ToBase64String(bytes)
    End Function

    Public Shared Function FromBase64(ByVal sText As String) As String
        ' Throws FormatException when sText is not valid Base64.
        Dim bytes As Byte() = Convert.FromBase64String(sText)
        Return System.Text.Encoding.Default.GetString(bytes)
    End Function

#End Region
End Class
