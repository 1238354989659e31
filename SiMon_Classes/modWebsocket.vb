Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports Newtonsoft.Json.Linq

''' <summary>
''' Helpers for websocket messages shared by host and viewers. A field of a message is read as text;
''' collections travel as JSON that is GZip-compressed and Base64-encoded (CompressString).
''' </summary>
Public Module modWebsocket

    ''' <summary>
    ''' Returns the field's text, or Nothing when the message or the field is missing.
    ''' </summary>
    Public Function TryReadData(dataItem As JObject, dataIdentifier As String) As String
        Dim token As JToken = Nothing
        If dataItem Is Nothing OrElse Not dataItem.TryGetValue(dataIdentifier, token) OrElse token Is Nothing Then Return Nothing
        Return token.ToString()
    End Function

    Public Function CompressString(text As String) As String
        Dim bytes = Encoding.UTF8.GetBytes(text)
        Using output As New MemoryStream()
            Using zip As New GZipStream(output, CompressionLevel.Optimal, True)
                zip.Write(bytes, 0, bytes.Length)
            End Using
            Return Convert.ToBase64String(output.ToArray())
        End Using
    End Function

    Public Function DecompressString(compressedText As String) As String
        Using input As New MemoryStream(Convert.FromBase64String(compressedText)),
              zip As New GZipStream(input, CompressionMode.Decompress),
              reader As New StreamReader(zip, Encoding.UTF8)
            Return reader.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' Reads a compressed JSON field (see CompressString). A missing or empty field gives Nothing.
    ''' </summary>
    Public Function TryReadDataDecompressAndDeserialize(Of TOut)(dataItem As JObject, dataIdentifier As String) As TOut
        Dim data = TryReadData(dataItem, dataIdentifier)
        If String.IsNullOrEmpty(data) Then Return Nothing
        Return DeserializeJson(Of TOut)(DecompressString(data))
    End Function

    Public Sub UpdateCollectionIfKeyExists(Of T)(targetCollection As ObservableCollection(Of T), dataObject As JObject, dataIdentifier As String, Optional logger As ILogger = Nothing)
        UpdateCollectionIfKeyExists(targetCollection, dataObject, dataIdentifier, ToLoggingAction(logger))
    End Sub

    ''' <summary>
    ''' Replaces the content of the collection with the field's items. Nothing changes when the
    ''' field is missing.
    ''' </summary>
    Public Sub UpdateCollectionIfKeyExists(Of T)(targetCollection As ObservableCollection(Of T), dataObject As JObject, dataIdentifier As String, loggingAction As Action(Of String))
        Dim source = TryReadDataDecompressAndDeserialize(Of ObservableCollection(Of T))(dataObject, dataIdentifier)
        If source Is Nothing Then Return
        targetCollection.Clear()
        For Each item In source
            targetCollection.Add(item)
        Next
        loggingAction?.Invoke($"{dataIdentifier}: {source.Count} items")
    End Sub

    Public Sub UpdateCollectionIfKeyExists(targetCollection As ConcurrentDictionary(Of String, clsDataKonfig), dataObject As JObject, dataIdentifier As String, Optional logger As ILogger = Nothing, Optional isSecondDictionary As Boolean = False)
        UpdateCollectionIfKeyExists(targetCollection, dataObject, dataIdentifier, ToLoggingAction(logger), isSecondDictionary)
    End Sub

    Public Sub UpdateCollectionIfKeyExists(targetCollection As ConcurrentDictionary(Of String, clsDataKonfig), dataObject As JObject, dataIdentifier As String, loggingAction As Action(Of String), Optional isSecondDictionary As Boolean = False)
        Dim source = TryReadDataDecompressAndDeserialize(Of ObservableCollection(Of clsDataKonfig))(dataObject, dataIdentifier)
        If source Is Nothing Then Return
        UpdateMyCollection(targetCollection, source, isSecondDictionary)
        loggingAction?.Invoke($"{dataIdentifier}: {source.Count} items")
    End Sub

    ''' <summary>
    ''' Fills each dictionary with the field's items, keyed by the tuple's function of the sName
    ''' (the sName itself when the function is Nothing). Other entries stay.
    ''' </summary>
    Public Sub UpdateCollectionsIfKeyExists(targetCollectionFuncTuples As List(Of (ConcurrentDictionary(Of String, clsDataKonfig), Func(Of String, String))), dataObject As JObject, dataIdentifier As String, Optional logger As ILogger = Nothing)
        Dim source = TryReadDataDecompressAndDeserialize(Of ObservableCollection(Of clsDataKonfig))(dataObject, dataIdentifier)
        If source Is Nothing Then Return
        For Each target In targetCollectionFuncTuples
            For Each dk In source
                target.Item1(If(target.Item2 Is Nothing, dk.sName, target.Item2(dk.sName))) = dk
            Next
        Next
        logger?.LogInfo($"{dataIdentifier}: {source.Count} items")
    End Sub

    Public Sub UpdateMyCollection(Of T)(myTargetCollection As BlockingCollection(Of T), mySourceCollection As ObservableCollection(Of T))
        Dim removed As T = Nothing
        While myTargetCollection.TryTake(removed)
        End While
        For Each item In mySourceCollection
            myTargetCollection.Add(item)
        Next
    End Sub

    ''' <summary>
    ''' The dictionary is keyed by sName. A second dictionary also holds entries of another source,
    ''' so it is not cleared first; items with the same sName are replaced.
    ''' </summary>
    Public Sub UpdateMyCollection(myTargetCollection As ConcurrentDictionary(Of String, clsDataKonfig), mySourceCollection As ObservableCollection(Of clsDataKonfig), Optional isSecondDictionary As Boolean = False)
        If Not isSecondDictionary Then myTargetCollection.Clear()
        For Each dk In mySourceCollection
            myTargetCollection(dk.sName) = dk
        Next
    End Sub

    Private Function ToLoggingAction(logger As ILogger) As Action(Of String)
        If logger Is Nothing Then Return Nothing
        Return AddressOf logger.LogInfo
    End Function

End Module
