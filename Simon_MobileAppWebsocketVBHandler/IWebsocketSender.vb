Imports System.Threading
Imports SiMon_Classes

''' <summary>
''' Sends the viewer's requests to the host and waits for their answers.
''' </summary>
Public Interface IWebsocketSender

    ReadOnly Property Socket As IWebsocket

    Event InitRequestDone As EventHandler(Of clsWebsocketRequestArgs)

    ''' <summary>
    ''' The enum overload names the message by clsCacheBase.WebsocketMessageType and returns
    ''' nothing. The String overload takes the method name and returns a String. paramKeyValues
    ''' defaults to Nothing.
    ''' </summary>
    Sub SendWebsocketRequest(request As clsCacheBase.WebsocketMessageType, Optional value As String = "", Optional callBackID As String = "", Optional nameForValue As String = "value", Optional paramKeyValues As Dictionary(Of String, String) = Nothing)
    Function SendWebsocketRequest(method As String, Optional value As String = "", Optional callbackid As String = "", Optional nameforvalue As String = "value", Optional paramKeyValues As Dictionary(Of String, String) = Nothing) As String
    ''' <summary>
    ''' Waits up to waitingInterval (10 by default) for the host to take the data. The host signals
    ''' this with an IncreaseImportCountMessage on the websocket messenger.
    ''' </summary>
    Function SendSaveRequestAndWaitForAnswer(messageType As clsCacheBase.WebsocketMessageType, data As String, token As CancellationToken, Optional waitingInterval As Integer = 10, Optional progress As IProgress(Of String) = Nothing, Optional valueIdentifier As String = "value") As Boolean
    Function CheckLoginDataAndWaitForAnswer(username As String, password As String, token As CancellationToken, Optional waitingInterval As Integer = 10) As Boolean
    ''' <summary>
    ''' The image and DK requests default to a wait of 120 and the reload to 30. The diagram request
    ''' defaults to 60 and takes it as a Double, unlike the Integer intervals elsewhere.
    ''' </summary>
    Function RequestImageBinariesAndWaitForAnswer(images As List(Of clsBilder), token As CancellationToken, Optional waitingInterval As Integer = 120, Optional progress As IProgress(Of String) = Nothing) As Boolean
    Function RequestDKsAndWaitForAnswer(token As CancellationToken, Optional waitingInterval As Integer = 120, Optional progress As IProgress(Of String) = Nothing) As Boolean
    Function SendReloadHostRequestAndWaitUntilFinished(token As CancellationToken, Optional waitingInterval As Integer = 30, Optional progress As IProgress(Of String) = Nothing) As Boolean
    ''' <summary>
    ''' The four overloads name the data config either by its Sname or as a clsDataKonfig, and take
    ''' a Double or String value. The timestamp defaults to empty.
    ''' </summary>
    Sub PostDKToWebsocket(datakonfigSname As String, value As Double, Optional timestamp As String = "")
    Sub PostDKToWebsocket(dk As clsDataKonfig, value As Double, Optional timestamp As String = "")
    Sub PostDKToWebsocket(datakonfigSname As String, value As String, Optional timestamp As String = "")
    Sub PostDKToWebsocket(dk As clsDataKonfig, value As String, Optional timestamp As String = "")
    ''' <summary>
    ''' Returns the series values as clsValueDate items for the range from usedVonDate to
    ''' usedBisDate.
    ''' </summary>
    Function RequestDiagramDataAndWaitForResult(seriesDK As String, usedVonDate As Date, usedBisDate As Date, token As CancellationToken, Optional waitingInterval As Double = 60) As List(Of clsValueDate)
    ''' <summary>
    ''' Only this wait is named in seconds (100 by default), and only it reports through
    ''' ProgressArgs, whose ErrorMessage falls back to the exception's message. The other methods
    ''' report plain strings.
    ''' </summary>
    Function SendInitRequestAndWaitForAnswerAsync(token As CancellationToken, Optional waitingTimeInSeconds As Integer = 100, Optional progress As IProgress(Of ProgressArgs) = Nothing) As Task(Of Boolean)

End Interface
