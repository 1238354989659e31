''' <summary>
''' Parses a pipe-separated real-time message into its cached DK, value and timestamp. The first
''' part is the dictionary key, and the last part counts as a date only when it parses. Everything
''' in between is rejoined as the value.
''' </summary>
Public Class WebsocketDKParser
    ''' <summary>
    ''' Fails early when there is no cache or its DK dictionary is empty, before the input is
    ''' examined.
    ''' </summary>
    Public Shared Function ParseRealTimeDK(input As String, cacheobj As clsCacheBase, ByRef outputDK As clsDataKonfig, ByRef outputValue As String, ByRef outputDate As Date, ByRef outputSplittedData As String()) As Boolean
        If cacheobj Is Nothing Then
            Return False
        End If

        If cacheobj.NewDKCacheDictionary.IsEmpty = True Then
            Return False
        End If

        Return ParseRealTimeDK(input, cacheobj.NewDKCacheDictionary, outputDK, outputValue, outputDate, outputSplittedData)
    End Function

    Public Shared Function ParseRealTimeDK(input As String, mydict As clsObservableConcurrentDictionary(Of String, clsDataKonfig), ByRef outputDK As clsDataKonfig, ByRef outputValue As String, ByRef outputDate As Date, ByRef outputSplittedData As String()) As Boolean
        If String.IsNullOrEmpty(input) Then
            Return False
        End If

        outputSplittedData = input.Split(New String() {"|"}, StringSplitOptions.None)

        If outputSplittedData.Length < 2 Then
            Return False
        End If

        ' First Entry is always the key
        If mydict.TryGetValue(outputSplittedData(0), outputDK) = False Then
            Return False
        End If

        ' Without a parsable trailing date, the timestamp is the time of receipt.
        outputDate = Date.Now
        outputValue = outputSplittedData(1)

        If outputSplittedData.Length >= 3 Then
            Dim strDate As String = outputSplittedData(outputSplittedData.Length - 1)

            Dim amountJoinedParts As Integer = outputSplittedData.Length - 1
            Dim tmpOutputDate As Date

            ' Date.TryParse uses the current culture. For example, "key|a|b|c" with an unparsable
            ' c yields the value "a|b|c", while a parsable c yields "a|b".
            If Date.TryParse(strDate, tmpOutputDate) Then
                amountJoinedParts -= 1
                outputDate = tmpOutputDate
            End If

            outputValue = String.Join("|", outputSplittedData, 1, amountJoinedParts)
        End If

        Return True
    End Function
End Class
