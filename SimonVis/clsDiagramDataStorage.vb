' Stores sample lists per clsDataKonfig name for subscribed diagrams, fills them from websocket
' range requests and live value-change events, and pushes them into each diagram's control.
' SubscribeWithDiagram registers a diagram under its settings hash and names, then reuses cached
' data or requests its range; UnsubscribeWithDiagram undoes this and stamps a hash for deletion
' once its last diagram leaves. A one-second timer starts due refreshes, and a thirty-second timer
' drops data of long-unsubscribed hashes and trims old samples. Where locks nest, _SubscriberLock
' is taken before _DKLock, and each diagram's UpdateLock guards its request flag and cancellation
' source.
Imports System.Collections.Concurrent
Imports System.Collections.Immutable
Imports System.ComponentModel
Imports System.Text
Imports System.Threading
Imports System.Windows.Threading
Imports SiMon_Classes

Public Class clsDiagramDataStorage

    ''' <summary>
    ''' Used for every timestamp shown in the dump tables, such as next refresh times and cleanup
    ''' limits.
    ''' </summary>
    Private Const _DateTimeFormat = "dd.MM.yyyy HH:mm:ss"

    ''' <summary>
    ''' Guards the three subscription collections and _UnsubscribedDiagramHashes; code that also
    ''' needs _DKLock takes this one first.
    ''' </summary>
    Private ReadOnly _SubscriberLock As New Object
    ''' <summary>
    ''' Every diagram currently subscribed; SubscribeWithDiagram returns early for a diagram already
    ''' in it, so each appears at most once.
    ''' </summary>
    Private ReadOnly _SubscribedDiagrams As List(Of simonDiagramm2)
    ''' <summary>
    ''' Groups subscribed diagrams by settings hash; a count above one on subscribe means another
    ''' diagram with the same hash already has data to reuse.
    ''' </summary>
    Private ReadOnly _SubscribedSettingsHashesDiagramDict As Dictionary(Of Integer, List(Of simonDiagramm2))
    ''' <summary>
    ''' Maps each name to the diagrams showing it, so a value change on one clsDataKonfig reaches
    ''' only those diagrams. Lists stay in place when they become empty.
    ''' </summary>
    Private ReadOnly _SubscribedDKToDiagramDictionary As Dictionary(Of String, List(Of simonDiagramm2))
    ''' <summary>
    ''' Settings hash mapped to the moment its last diagram unsubscribed; the cleanup tick clears
    ''' the hash's data once _DeleteDataTimespan has passed, and a resubscribe before then removes
    ''' the entry and keeps the data.
    ''' </summary>
    Private ReadOnly _UnsubscribedDiagramHashes As Dictionary(Of Integer, Date)
    Private ReadOnly _DeleteDataTimespan As TimeSpan = TimeSpan.FromMinutes(5)

    ''' <summary>
    ''' Diagrams whose settings have a refresh timer; membership follows RefreshTimerHasBeenSet and
    ''' is read as a snapshot on each refresh tick.
    ''' </summary>
    Private ReadOnly _RefreshingDiagrams As New List(Of simonDiagramm2)
    Private ReadOnly _RefreshingDiagramsLock As New Object

    ''' <summary>
    ''' One clsDKDiagramData per name, holding data for every diagram that uses that name; guarded
    ''' by _DKLock.
    ''' </summary>
    Private ReadOnly _DKDataDictionary As Dictionary(Of String, clsDKDiagramData)
    Private ReadOnly _DKLock As New Object
    ''' <summary>
    ''' Supplies the websocket sender used for every range request.
    ''' </summary>
    Private ReadOnly _Cache As clsCache

    ''' <summary>
    ''' DispatcherTimer ticks run on the dispatcher thread that created this object, so the tick
    ''' handlers never run concurrently with each other.
    ''' </summary>
    Private ReadOnly _RefreshTimer As DispatcherTimer
    Private ReadOnly _CleanUpTimer As DispatcherTimer


    ''' <summary>
    ''' Passing True for noDiagramDataStorageTimers builds both timers and wires their handlers but
    ''' never starts them, so no automatic refresh or cleanup happens.
    ''' </summary>
    Public Sub New(cache As clsCache, Optional noDiagramDataStorageTimers As Boolean = False)
        _Cache = cache

        _DKDataDictionary = New Dictionary(Of String, clsDKDiagramData)

        _SubscribedDiagrams = New List(Of simonDiagramm2)
        _SubscribedSettingsHashesDiagramDict = New Dictionary(Of Integer, List(Of simonDiagramm2))
        _SubscribedDKToDiagramDictionary = New Dictionary(Of String, List(Of simonDiagramm2))
        _UnsubscribedDiagramHashes = New Dictionary(Of Integer, Date)

        _RefreshTimer = New DispatcherTimer()
        _RefreshTimer.Interval = TimeSpan.FromSeconds(1)
        AddHandler _RefreshTimer.Tick, AddressOf RefreshTimerTickHandler

        _CleanUpTimer = New DispatcherTimer()
        _CleanUpTimer.Interval = TimeSpan.FromSeconds(30)
        AddHandler _CleanUpTimer.Tick, AddressOf CleanUpTimerTickHandler

        If Not noDiagramDataStorageTimers Then
            _RefreshTimer.Start()
            _CleanUpTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Starts a background range request for each refreshing diagram whose interval has elapsed.
    ''' The list is copied under the lock so subscribe and unsubscribe calls can change it while the
    ''' copy is walked.
    ''' </summary>
    Private Sub RefreshTimerTickHandler(sender As Object, e As EventArgs)
        Dim refreshingList As List(Of simonDiagramm2) = Nothing
        Dim nowDate As Date = Date.Now
        SyncLock _RefreshingDiagramsLock
            If _RefreshingDiagrams Is Nothing OrElse _RefreshingDiagrams.Count = 0 Then
                Return
            Else
                refreshingList = New List(Of simonDiagramm2)(_RefreshingDiagrams)
            End If
        End SyncLock

        If Not refreshingList Is Nothing Then
            For Each viewerDiagram As simonDiagramm2 In refreshingList
                Dim diagramSettings As clsDiagramSettings = viewerDiagram.DiagramSettings
                ' A diagram stays in the list while its timer is disabled; DisableRefreshTimer
                ' only skips it here.
                If Not diagramSettings Is Nothing AndAlso diagramSettings.RefreshTimerHasBeenSet AndAlso Not diagramSettings.DisableRefreshTimer Then
                    Dim refreshTimespan As TimeSpan = diagramSettings.RefreshTimerTimespan
                    Dim lastDataUpdate As Date = diagramSettings.LastDataUpdate
                    ' Example: a ten-second timespan with LastDataUpdate at 12:00:00 is due on the
                    ' first tick after 12:00:10. LastDataUpdate only advances after a successful
                    ' request, so a failed or skipped request is retried on later ticks.
                    If lastDataUpdate + refreshTimespan < nowDate Then
                        Dim refreshBehaviour = diagramsettings.RefreshTimerBehaviour
                        StartUpdateTaskAsync(viewerDiagram, diagramsettings, refreshBehaviour)
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Runs in two phases: every tick removes data of hashes unsubscribed more than five minutes
    ''' ago, and at most once per five minutes it trims old samples from subscribed diagrams.
    ''' </summary>
    Private Sub CleanUpTimerTickHandler(sender As Object, e As EventArgs)
        Dim nowDate As Date = Date.Now
        ' The dump is built on every tick but only written to the log in a debugger build compiled
        ' with DebugCache.
        DumpCurrentStorageInformation()
        Trace.WriteLine(SiMon_Languages.Resources.cleanup_old_data)
        ' Both locks are held so no diagram can subscribe to a hash while its data is being
        ' cleared.
        SyncLock _SubscriberLock
            SyncLock _DKLock

                Dim hashToRemoveList As New List(Of Integer)
                For Each diagramHashEntry As KeyValuePair(Of Integer, Date) In _UnsubscribedDiagramHashes
                    ' Example: a hash unsubscribed at 12:00:00 passes this check on the first tick
                    ' after 12:05:00, so deletion happens up to thirty seconds after the time
                    ' shown in the unsubscriber dump.
                    If diagramHashEntry.Value + _DeleteDataTimespan < nowDate Then
                        Dim hashToRemove As Integer = diagramHashEntry.Key
                        For Each dkdataEntry As KeyValuePair(Of String, clsDKDiagramData) In _DKDataDictionary
                            Dim diagramData As clsDKDiagramData = dkdataEntry.Value
                            ' The hash is cleared from every name's container, not only the names
                            ' the diagram used, since the diagram and its names are no longer
                            ' tracked.
                            diagramData.ClearDataForHash(hashToRemove)
                        Next
                        ' Removal is deferred to the next loop because removing entries from a
                        ' Dictionary while enumerating it throws an InvalidOperationException.
                        hashToRemoveList.Add(hashToRemove)
                    End If
                Next

                For Each removedHash As Integer In hashToRemoveList
                    _UnsubscribedDiagramHashes.Remove(removedHash)
                    Console.WriteLine(String.Format(SiMon_Languages.Resources.cleanup_hash_finished, removedHash))
                Next
            End SyncLock
        End SyncLock
        Trace.WriteLine($"Done cleaning old data")

        Dim cleanUpInterval As TimeSpan = TimeSpan.FromMinutes(5)
        ' _LastCleanUpTick starts at DateTime.MinValue, so the first tick after construction
        ' always runs this phase.
        If nowDate - _LastCleanUpTick > cleanUpInterval Then
            Logging.LogInfo("Initiating diagram cleanup")
            SyncLock _SubscriberLock
                SyncLock _DKLock
                    Dim cleanupInformation As List(Of clsDiagramCleanUpInformation) = CollectCleanupDataForSubscribedDiagrams()
                    If AppSettings._DebuggerVersion Then
                        If Not cleanupInformation Is Nothing AndAlso Not cleanupInformation.Count = 0 Then
                            Dim dumpText As String = GetSubscribedDiagramCleanUpInformationDump(cleanupInformation).ToString
                            Logging.LogInfo(dumpText)
                        End If
                    End If
                    If Not cleanupInformation Is Nothing Then
                        For Each cleanupInfo As clsDiagramCleanUpInformation In cleanupInformation
                            Dim dksname As String = cleanupInfo.DKSName
                            Dim viewerDiagram As simonDiagramm2 = cleanupInfo.Diagram
                            Dim cleanUpTo As Date = cleanupInfo.CleanUpTo

                            Dim dkDiagramData As clsDKDiagramData = Nothing
                            ' Names that were removed from the data cache are skipped rather than
                            ' recreated.
                            If _DKDataDictionary.TryGetValue(dksname, dkDiagramData) Then
                                dkDiagramData.ClearOldDataForDiagram(viewerDiagram, cleanUpTo)
                            End If
                        Next
                    End If
                End SyncLock
            End SyncLock
            Logging.LogInfo($"Daily diagram cleanup has finished")
            _LastCleanUpTick = nowDate
        End If
    End Sub

    ''' <summary>
    ''' Time of the last sample-trimming run; written only at the end of that phase.
    ''' </summary>
    Private _LastCleanUpTick As DateTime

    ''' <summary>
    ''' Builds one cleanup entry per name and settings hash whose samples can be dropped up to two
    ''' minutes before the earliest FromDate among matching diagrams. Diagrams that override their
    ''' ranges or have no FromDate mark their pairs as protected, and any entry matching a protected
    ''' pair is left out, so their data is never trimmed. Matching uses AreEntriesEqual, comparing
    ''' the name and the settings hash instead of the pair objects themselves.
    ''' </summary>
    Private Function CollectCleanupDataForSubscribedDiagrams() As List(Of clsDiagramCleanUpInformation)
        Dim cleanupInfoList As New List(Of clsDiagramCleanUpInformation)
        Dim cleanupInfoDictionary As New Dictionary(Of clsGenericKeyVal(Of String, simonDiagramm2), Date)
        Dim currentContentList As New List(Of clsGenericKeyVal(Of String, simonDiagramm2))
        For Each iDiagram As simonDiagramm2 In _SubscribedDiagrams
            ' Pairs a name with the current diagram; the pair is built and used within the same
            ' loop pass.
            Dim cacheWithDiagram = Function(dksname As String) New clsGenericKeyVal(Of String, simonDiagramm2)(dksname, iDiagram)

            Dim diagramSettings As clsDiagramSettings = iDiagram.DiagramSettings
            If Not diagramSettings Is Nothing Then
                If diagramSettings.OverwriteFromAndToDateRanges Then
                    For Each dksname As String In From x In diagramSettings.DatakonfigCollection Select dkName = x.DKSName
                        currentContentList.Add(cacheWithDiagram(dksname))
                    Next
                Else
                    If Not diagramSettings.FromDateHasBeenSet Then
                        For Each dksname As String In From x In diagramSettings.DatakonfigCollection Select dkName = x.DKSName
                            currentContentList.Add(cacheWithDiagram(dksname))
                        Next
                    Else
                        Dim fromDate As Date = diagramSettings.FromDate
                        ' The two-minute margin keeps samples just before the visible start, so
                        ' the first point of the range still has a neighbour.
                        Dim timeMinus2Min As Date = fromDate.AddMinutes(-2)
                        For Each dksname As String In From x In diagramSettings.DatakonfigCollection Select dkName = x.DKSName
                            Dim cacheDiagramEntry As clsGenericKeyVal(Of String, simonDiagramm2) = cacheWithDiagram(dksname)
                            ' A linear search with AreEntriesEqual is used instead of a key lookup
                            ' so that a diagram with an equal settings hash counts as the same
                            ' entry.
                            Dim uniqueDiagramDkEntry As clsGenericKeyVal(Of String, simonDiagramm2) = cleanupInfoDictionary.Keys.FirstOrDefault(Function(x) AreEntriesEqual(x, cacheDiagramEntry))
                            If uniqueDiagramDkEntry IsNot Nothing Then
                                Dim currentFromDate As Date = cleanupInfoDictionary(uniqueDiagramDkEntry)
                                ' Keeps the earlier of the two limits. Example: matching diagrams
                                ' with FromDate 10:00 and 09:30 end with a limit of 09:28, so
                                ' neither loses samples it still shows.
                                Dim newToDate As Date = If(currentFromDate < timeMinus2Min, currentFromDate, timeMinus2Min)
                                cleanupInfoDictionary(uniqueDiagramDkEntry) = newToDate
                            Else
                                cleanupInfoDictionary.Add(cacheDiagramEntry, timeMinus2Min)
                            End If
                        Next
                    End If
                End If
            End If
        Next

        For Each cleanPairEntry As KeyValuePair(Of clsGenericKeyVal(Of String, simonDiagramm2), Date) In cleanupInfoDictionary
            Dim nextEntry = cleanPairEntry.Key
            Dim dkSName = nextEntry.Key
            Dim viewerDiagram = nextEntry.Value
            Dim cleanupToDate = cleanPairEntry.Value

            ' A pair also present in currentContentList belongs to a diagram whose range is
            ' unrestricted, so no cleanup entry is produced for it.
            Dim foundInCurrentList As clsGenericKeyVal(Of String, simonDiagramm2) = currentContentList.Find(Function(x) AreEntriesEqual(x, nextEntry))
            If foundInCurrentList Is Nothing Then
                Dim cleanentry As New clsDiagramCleanUpInformation(dkSName, viewerDiagram, cleanupToDate)
                cleanupInfoList.Add(cleanentry)
            End If
        Next

        Return cleanupInfoList
    End Function

    ''' <summary>
    ''' Equal when the names match and the diagrams report equal settings hashes; diagram identity
    ''' is not compared.
    ''' </summary>
    Private Shared Function AreEntriesEqual(entry1 As clsGenericKeyVal(Of String, simonDiagramm2), entry2 As clsGenericKeyVal(Of String, simonDiagramm2)) As Boolean
        Return String.Equals(entry1.Key, entry2.Key) AndAlso entry1.Value.SettingsHashEqualTo(entry2.Value)
    End Function

    ''' <summary>
    ''' Formats the cleanup entries as a two-column table of name with diagram hash against the
    ''' cleanup limit, starting with a header pair.
    ''' </summary>
    Private Function GetSubscribedDiagramCleanUpInformationDump(cleanupInfo As List(Of clsDiagramCleanUpInformation)) As StringBuilder
        Dim sb As New StringBuilder()
        sb.AppendLine()
        sb.AppendLine("Subscribed diagram datakonfigs scheduled for cleanup:")
        Dim otherInfoDictionary As New Dictionary(Of String, String) From {
            {"DataKonfig (Diagram)", "Cleaning values up to"}
        }

        ' ToImmutableDictionary throws if two entries produce the same name and hash text, which
        ' would stop the cleanup tick before any trimming.
        Dim infoDictionary As New Dictionary(Of String, String)(otherInfoDictionary.Concat(cleanupInfo.ToImmutableDictionary(Function(x) $"{x.DKSName} ({x.Diagram.GetDiagramHash})", Function(x) x.CleanUpTo.ToString(_DateTimeFormat))))
        sb.Append(DictionaryAsTable(infoDictionary))

        Return sb
    End Function

#Region "Datastorage"

    ''' <summary>
    ''' _DKLock is reentrant for the same thread, so callers that already hold it, such as
    ''' AddDKToDataCache, can call this safely.
    ''' </summary>
    Public Function DataCacheContainsDK(dksname As String) As Boolean
        SyncLock _DKLock
            Return _DKDataDictionary.ContainsKey(dksname)
        End SyncLock
    End Function

    ''' <summary>
    ''' A name already in the cache returns early, which also keeps the ValueChanged handler from
    ''' being attached twice for it.
    ''' </summary>
    Public Sub AddDKToDataCache(dk As clsDataKonfig)
        SyncLock _DKLock
            If DataCacheContainsDK(dk.sName) Then Return

            Dim diagramDataContainer As New clsDKDiagramData(dk)
            _DKDataDictionary.Add(dk.sName, diagramDataContainer)
            ' From here on, every value change of this clsDataKonfig runs DKPropertyChangedHandler
            ' until RemoveDKFromDataCache detaches it.
            AddHandler dk.ValueChanged, AddressOf DKPropertyChangedHandler
        End SyncLock
    End Sub

    ''' <summary>
    ''' Detaches the handler only when the name was present, mirroring AddDKToDataCache; a name not
    ''' in the cache leaves everything unchanged.
    ''' </summary>
    Public Sub RemoveDKFromDataCache(dk As clsDataKonfig)
        SyncLock _DKLock
            Dim dkName As String = dk.sName
            If Not DataCacheContainsDK(dkName) Then Return

            _DKDataDictionary.Remove(dkName)
            RemoveHandler dk.ValueChanged, AddressOf DKPropertyChangedHandler
        End SyncLock
    End Sub

    ''' <summary>
    ''' Empties every container but keeps the names registered, so later value changes and requests
    ''' still find their entries.
    ''' </summary>
    Public Sub ClearDiagramData()
        SyncLock _DKLock
            For Each storageEntry As KeyValuePair(Of String, clsDKDiagramData) In _DKDataDictionary
                Dim diagramDataContainer As clsDKDiagramData = storageEntry.Value
                diagramDataContainer.ClearAllData()
            Next
        End SyncLock
    End Sub

#Region "Diagram specific requests"

    ''' <summary>
    ''' Returns Nothing for a missing diagram or settings; otherwise one entry per configured name,
    ''' with an empty list for names not in the cache. A name listed twice in the collection makes
    ''' Add throw.
    ''' </summary>
    Public Function GetDiagramData(diagram As simonDiagramm2, Optional onlyVisible As Boolean = False) As Dictionary(Of String, List(Of clsValueDate))
        If diagram Is Nothing Then Return Nothing
        Dim diagramSettings = diagram.DiagramSettings
        If diagramSettings Is Nothing Then Return Nothing

        Dim resultDictionary As New Dictionary(Of String, List(Of clsValueDate))
        SyncLock _DKLock
            For Each dkDataEntry As clsDiagramDataKonfig In diagramSettings.DatakonfigCollection
                ' With onlyVisible set, hidden series are left out of the result entirely rather
                ' than returned empty.
                If onlyVisible AndAlso dkDataEntry.IsHidden Then Continue For

                Dim dksname As String = dkDataEntry.DKSName
                Dim datapoints As List(Of clsValueDate) = GetDataCacheData(dksname, diagram)
                resultDictionary.Add(dksname, datapoints)
            Next
        End SyncLock

        Return resultDictionary
    End Function

    ''' <summary>
    ''' Same as <see cref="GetDiagramData"/>, but returns a dictionary of <see cref="clsDiagramDataKonfig"/> as key, used when showing refid names for signals in mobile app
    ''' </summary>
    Public Function GetAdvancedDiagramData(diagram As simonDiagramm2, Optional onlyVisible As Boolean = False) As Dictionary(Of clsDiagramDataKonfig, List(Of clsValueDate))
        If diagram Is Nothing Then Return Nothing
        Dim diagramSettings = diagram.DiagramSettings
        If diagramSettings Is Nothing Then Return Nothing

        Dim resultDictionary As New Dictionary(Of clsDiagramDataKonfig, List(Of clsValueDate))
        SyncLock _DKLock
            For Each dkDataEntry As clsDiagramDataKonfig In diagramSettings.DatakonfigCollection
                If onlyVisible AndAlso dkDataEntry.IsHidden Then Continue For

                Dim dksname As String = dkDataEntry.DKSName
                Dim datapoints As List(Of clsValueDate) = GetDataCacheData(dksname, diagram)
                resultDictionary.Add(dkDataEntry, datapoints)
            Next
        End SyncLock

        Return resultDictionary
    End Function

#End Region

    ''' <summary>
    ''' Never returns Nothing: a name missing from the cache yields a new empty list, which callers
    ''' cannot tell apart from a name with no samples.
    ''' </summary>
    Public Function GetDataCacheData(dksname As String, diagram As simonDiagramm2) As List(Of clsValueDate)
        SyncLock _DKLock
            If _DKDataDictionary.ContainsKey(dksname) Then
                Dim diagramData As clsDKDiagramData = _DKDataDictionary(dksname)
                Return diagramData.GetData(diagram)
            End If
        End SyncLock

        Return New List(Of clsValueDate)
    End Function

    ''' <summary>
    ''' Returns a boolean whether data for a diagram can be reused
    ''' </summary>
    Public Function TryGetDiagramData(diagram As simonDiagramm2, ByRef diagramData As Dictionary(Of String, List(Of clsValueDate))) As Boolean
        If diagram Is Nothing Then Return False
        Dim diagramSettings = diagram.DiagramSettings
        If diagramSettings Is Nothing Then Return False

        Dim resultDictionary As New Dictionary(Of String, List(Of clsValueDate))
        Dim allDataCollected As Boolean = False
        SyncLock _DKLock
            For Each dkDataEntry As clsDiagramDataKonfig In diagramSettings.DatakonfigCollection
                Dim dksname As String = dkDataEntry.DKSName
                Dim datapoints As List(Of clsValueDate) = Nothing
                If TryGetDataCacheData(dksname, diagram, datapoints) Then
                    resultDictionary.Add(dksname, datapoints)
                Else
                    ' Set when a name is missing, which stops the loop and turns the result into a
                    ' failure below.
                    allDataCollected = True
                    Exit For
                End If
            Next
        End SyncLock

        If allDataCollected Then
            diagramData = Nothing
            Return False
        End If

        diagramData = resultDictionary
        Return True
    End Function

    ''' <summary>
    ''' Unlike GetDataCacheData, reports a missing name by returning False with data set to Nothing.
    ''' </summary>
    Public Function TryGetDataCacheData(dksname As String, diagram As simonDiagramm2, ByRef data As List(Of clsValueDate)) As Boolean
        SyncLock _DKLock
            If _DKDataDictionary.ContainsKey(dksname) Then
                Dim diagramData As clsDKDiagramData = _DKDataDictionary(dksname)
                data = diagramData.GetData(diagram)
                Return True
            End If
        End SyncLock
        data = Nothing
        Return False
    End Function

    ''' <summary>
    ''' Reverses SubscribeWithDiagram's registrations. The DK entries stay in the data cache, and
    ''' their data is only removed later by the cleanup tick once the hash has been unsubscribed for
    ''' five minutes.
    ''' </summary>
    Public Sub UnsubscribeWithDiagram(diagram As simonDiagramm2)
        SyncLock _SubscriberLock
            If diagram Is Nothing Then Return
            Dim diagramSettings As clsDiagramSettings = diagram.DiagramSettings
            If diagramSettings Is Nothing Then Return

            Console.WriteLine(String.Format(SiMon_Languages.Resources.unsubscribe_diagram_settings_hash, diagramSettings.SettingsHash))
            ' The handler is detached before the subscription check, so a diagram that was never
            ' subscribed still loses it; removing a handler that is not attached does nothing.
            RemoveHandler diagram.UpdateDataRangeRequest, AddressOf DiagramUpdateRequestHandler

            Dim diagramHash As Integer = diagramSettings.SettingsHash
            If Not _SubscribedDiagrams.Contains(diagram) Then Return
            _SubscribedDiagrams.Remove(diagram)
            ' _RefreshingDiagramsLock is taken inside _SubscriberLock, matching the order used
            ' elsewhere.
            SyncLock _RefreshingDiagramsLock
                _RefreshingDiagrams.Remove(diagram)
            End SyncLock

            For Each dk As clsDiagramDataKonfig In diagramSettings.DatakonfigCollection
                Dim dksname As String = dk.DKSName
                If _SubscribedDKToDiagramDictionary.ContainsKey(dksname) Then
                    _SubscribedDKToDiagramDictionary(dksname).Remove(diagram)

                    Dim currentCount As Integer = _SubscribedDKToDiagramDictionary(dksname).Count
                End If
            Next

            ' The hash is stamped only when no diagram with it remains; with other diagrams still
            ' sharing it, its data stays live.
            If _SubscribedSettingsHashesDiagramDict.ContainsKey(diagramHash) Then
                _SubscribedSettingsHashesDiagramDict(diagramHash).Remove(diagram)
                If _SubscribedSettingsHashesDiagramDict(diagramHash).Count = 0 Then
                    _UnsubscribedDiagramHashes.Add(diagramHash, Date.Now)
                End If
            End If
        End SyncLock
    End Sub

#End Region

    ''' <summary>
    ''' Turns a clsDataKonfig value change into one sample and forwards it to each subscribed
    ''' diagram that shows live changes or only the last value. Exceptions are logged and swallowed
    ''' so an event raiser never sees them.
    ''' </summary>
    Private Sub DKPropertyChangedHandler(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        Try
            If Not TypeOf sender Is clsDataKonfig Then Return
            Dim senderDataKonfig As clsDataKonfig = sender
            Dim changedPropertyName As String = senderDataKonfig.sName

            Dim currentValue As Double = 0
            ' The value field read depends on the value type; every kind is stored as a Double in
            ' WertNumeric, with the original type kept in DataType.
            Select Case senderDataKonfig.valuetyp
                Case clsDataKonfig.DataKonfigTyp.ganzzahl
                    currentValue = senderDataKonfig.lastvalueint
                Case clsDataKonfig.DataKonfigTyp.[boolean]
                    currentValue = senderDataKonfig.lastvaluebool
                Case Else
                    currentValue = senderDataKonfig.lastvaluenumeric
            End Select
            Dim timestamp As DateTime = senderDataKonfig.lastvalueupdate
            Dim currentValueDate = New clsValueDate With {
             .Datum = timestamp,
             .refID = senderDataKonfig.ID,
             .WertNumeric = currentValue,
             .DataType = senderDataKonfig.valuetyp
         }

            ' The subscriber list is copied under _SubscriberLock and the lock is released before
            ' updating, so diagram updates never run while holding it.
            Dim subscribedDiagrams As New List(Of simonDiagramm2)
            SyncLock _SubscriberLock
                If _SubscribedDKToDiagramDictionary.ContainsKey(changedPropertyName) Then
                    subscribedDiagrams.AddRange(_SubscribedDKToDiagramDictionary(changedPropertyName))
                End If
            End SyncLock

            For Each iDiagram As simonDiagramm2 In subscribedDiagrams
                Dim diagramSettings = iDiagram.DiagramSettings
                If diagramSettings Is Nothing Then Continue For
                ' Diagrams showing a fixed range without live changes ignore new values; their
                ' data only changes through range requests.
                If Not diagramSettings.ShowLiveChanges AndAlso Not diagramSettings.OnlyLastValue Then Continue For

                UpdateNewLastValue(iDiagram, senderDataKonfig, currentValueDate)
            Next
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private Sub HandleDiagramBehaviourChanges(diagram As simonDiagramm2, settings As clsDiagramSettings)
        If settings Is Nothing OrElse diagram Is Nothing Then Return
        HandleDiagramRefreshTimerSetting(diagram, settings)
    End Sub

    ''' <summary>
    ''' Adds or removes the diagram from the refresh list according to RefreshTimerHasBeenSet; the
    ''' Contains checks keep each diagram in the list at most once.
    ''' </summary>
    Private Sub HandleDiagramRefreshTimerSetting(diagram As simonDiagramm2, settings As clsDiagramSettings)
        If settings Is Nothing OrElse diagram Is Nothing Then Return

        SyncLock _RefreshingDiagramsLock
            If settings.RefreshTimerHasBeenSet Then
                If Not _RefreshingDiagrams.Contains(diagram) Then
                    _RefreshingDiagrams.Add(diagram)
                End If
            Else
                If _RefreshingDiagrams.Contains(diagram) Then
                    _RefreshingDiagrams.Remove(diagram)
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Appends the sample to the diagram's stored data, then sends the whole stored series for that
    ''' name to the control. Holds _DKLock throughout, so the control update also runs under it.
    ''' </summary>
    Private Sub UpdateNewLastValue(diagram As simonDiagramm2, dk As clsDataKonfig, dataItem As clsValueDate)
        If diagram Is Nothing OrElse dk Is Nothing OrElse dataItem Is Nothing Then Return

        SyncLock _DKLock
            If _DKDataDictionary.ContainsKey(dk.sName) Then
                Dim diagramData As clsDKDiagramData = _DKDataDictionary(dk.sName)
                If Not diagramData Is Nothing Then
                    diagramData.AddSingleDataItem(diagram, dataItem)
                    Dim diagramUpdatedData As List(Of clsValueDate) = diagramData.GetData(diagram)
                    UpdateDiagramControl(diagram, dk.sName, diagramUpdatedData)
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Updates one named series; without settings or data nothing is sent, and the series is capped
    ''' by AdjustMaxDataCount first.
    ''' </summary>
    Private Sub UpdateDiagramControl(diagram As simonDiagramm2, Optional dksname As String = Nothing, Optional data As List(Of clsValueDate) = Nothing)
        If diagram Is Nothing Then Return
        Dim diagramControl = diagram.CurrentDiagramControl
        If diagramControl Is Nothing Then Return
        Dim diagramSettings As clsDiagramSettings = diagram.DiagramSettings
        If Not diagramSettings Is Nothing AndAlso Not data Is Nothing Then
            Dim dataAdjusted As List(Of clsValueDate) = AdjustMaxDataCount(data, diagramSettings)
            diagramControl.UpdateData(dksname, dataAdjusted, False)
        End If
    End Sub

    ''' <summary>
    ''' Updates several series at once, each capped by AdjustMaxDataCount.
    ''' </summary>
    Private Sub UpdateDiagramControl(diagram As simonDiagramm2, values As Dictionary(Of String, List(Of clsValueDate)))
        If diagram Is Nothing Then Return
        Dim diagramControl = diagram.CurrentDiagramControl
        If diagramControl Is Nothing Then Return
        Dim diagramSettings As clsDiagramSettings = diagram.DiagramSettings
        If diagramSettings Is Nothing Then Return

        Dim adjustedDataDictionary As Dictionary(Of String, List(Of clsValueDate)) = values.ToDictionary(Of String, List(Of clsValueDate))(Function(x) x.Key, Function(x) AdjustMaxDataCount(x.Value, diagramSettings))
        diagramControl.UpdateData(adjustedDataDictionary)
    End Sub

    ''' <summary>
    ''' Keeps the last MaxDataLimit samples in their original order. Example: five samples with a
    ''' limit of three keep the third, fourth and fifth. Without a limit, or with a limit below one,
    ''' the same list instance is returned.
    ''' </summary>
    Private Function AdjustMaxDataCount(values As List(Of clsValueDate), settings As clsDiagramSettings) As List(Of clsValueDate)
        If settings Is Nothing Then Return values
        If Not settings.MaxDataLimitHasBeenSet Then Return values
        If settings.MaxDataLimit < 1 Then Return values

        Return values.AsEnumerable().Reverse().Take(settings.MaxDataLimit).Reverse().ToList()
    End Function

    ''' <summary>
    ''' Replaces the stored samples of each configured name that appears in both the request result
    ''' and the cache. DiagramSettings is not checked for Nothing here; RequestDiagramValuesAsync
    ''' has already done so.
    ''' </summary>
    Private Sub UpdateLastDiagramData(diagram As simonDiagramm2, data As Dictionary(Of String, List(Of clsValueDate)))
        If Not diagram Is Nothing AndAlso Not data Is Nothing Then
            Dim dkList As List(Of clsDiagramDataKonfig) = (From x In diagram.DiagramSettings.DatakonfigCollection).ToList()
            SyncLock _DKLock
                For Each dk As clsDiagramDataKonfig In dkList
                    Dim dksname As String = dk.DKSName
                    If data.ContainsKey(dksname) AndAlso _DKDataDictionary.ContainsKey(dksname) Then
                        Dim dataPoints As List(Of clsValueDate) = data(dksname)
                        Dim diagramData As clsDKDiagramData = _DKDataDictionary(dksname)
                        If Not diagramData Is Nothing Then
                            diagramData.ReplaceDataItems(diagram, dataPoints)
                        End If
                    End If
                Next
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Collects refreshing diagrams, stored settings hashes and pending deletions into one text
    ''' block; the log write needs both a debugger build and the DebugCache compile constant.
    ''' </summary>
    Private Sub DumpCurrentStorageInformation()
        Dim sb As New StringBuilder()
        Const buftext = "-"c
        Const buflen As Integer = 50
        Dim buffer As String = New String(buftext, buflen)
        sb.AppendLine(SiMon_Languages.Resources.dump_current_diagram_storage)
        sb.AppendLine()
        sb.Append(GetRefreshingDiagramDump)
        sb.Append(GetStoredDiagramSettingHashesDump)
        sb.Append(GetUnsubscriberDump)
        If AppSettings._DebuggerVersion Then
#If DebugCache Then
            Logging.LogInfo(sb.ToString())
#End If
        End If
    End Sub

    ''' <summary>
    ''' Lists each refreshing diagram's hash with its next due time, computed as LastDataUpdate plus
    ''' the refresh timespan.
    ''' </summary>
    Private Function GetRefreshingDiagramDump() As StringBuilder
        Dim sb As New StringBuilder
        sb.AppendLine(SiMon_Languages.Resources.diagram_refresh)
        Dim refreshingDiagrams As List(Of simonDiagramm2) = Nothing
        SyncLock _RefreshingDiagramsLock
            If _RefreshingDiagrams Is Nothing OrElse _RefreshingDiagrams.Count = 0 Then
                sb.AppendLine(SiMon_Languages.Resources.has_no_refreshing_diagrams)
                sb.AppendLine()
                Return sb
            Else
                refreshingDiagrams = New List(Of simonDiagramm2)(_RefreshingDiagrams)
            End If
        End SyncLock

        Dim dumpDictionary As New Dictionary(Of String, String)
        dumpDictionary.Add(SiMon_Languages.Resources.diagram_hash, SiMon_Languages.Resources.next_refresh)
        If Not refreshingDiagrams Is Nothing Then
            For Each diagram As simonDiagramm2 In refreshingDiagrams
                Dim diagramSettings As clsDiagramSettings = diagram.DiagramSettings
                If Not diagramSettings Is Nothing Then
                    Dim timeSpan As TimeSpan = diagramSettings.RefreshTimerTimespan
                    Dim nextRefresh As Date = diagramSettings.LastDataUpdate + timeSpan
                    Dim hashKey As String = diagram.GetDiagramHash.ToString
                    ' Diagrams reporting the same hash share one row; the first one in the list
                    ' wins.
                    If Not dumpDictionary.ContainsKey(hashKey) Then
                        dumpDictionary.Add(hashKey, nextRefresh.ToString(_DateTimeFormat))
                    End If
                End If
            Next
        End If

        sb.Append(DictionaryAsTable(dumpDictionary))
        Return sb
    End Function

    ''' <summary>
    ''' Lists each settings hash with its diagram count and the Guid of every diagram; a hash whose
    ''' list has emptied shows a count of zero.
    ''' </summary>
    Private Function GetStoredDiagramSettingHashesDump() As StringBuilder
        Dim sb As New StringBuilder()
        sb.AppendLine(SiMon_Languages.Resources.stored_diagram_hashes)
        Dim dumpDictionary As New Dictionary(Of String, String) From {
            {SiMon_Languages.Resources.settings_hash, SiMon_Languages.Resources.no_subscribed_diagram_count}
        }
        SyncLock _SubscriberLock
            If _SubscribedSettingsHashesDiagramDict.Count = 0 Then
                sb.AppendLine(SiMon_Languages.Resources.no_stored_hashes)
                sb.AppendLine()
                Return sb
            Else
                For Each kvp As KeyValuePair(Of Integer, List(Of simonDiagramm2)) In _SubscribedSettingsHashesDiagramDict
                    Dim diagramSettingsHash As Integer = kvp.Key
                    Dim diagramGuidList As List(Of simonDiagramm2) = kvp.Value
                    Dim diagramGuidListText As String = If(diagramGuidList.Count = 0, "", String.Join(" ", diagramGuidList.Select(Function(x) $"[{x.Guid}]")))
                    dumpDictionary.Add(diagramSettingsHash.ToString, $"{diagramGuidList.Count} {diagramGuidListText}")
                Next
            End If
        End SyncLock

        sb.Append(DictionaryAsTable(dumpDictionary))
        Return sb
    End Function

    ''' <summary>
    ''' The date shown is the unsubscribe time plus five minutes; actual deletion happens on the
    ''' first cleanup tick after that.
    ''' </summary>
    Private Function GetUnsubscriberDump() As StringBuilder
        Dim sb As New StringBuilder
        sb.AppendLine(SiMon_Languages.Resources.unsubscribed_diagram_hashes)
        Dim dumpDictionary As New Dictionary(Of String, String)
        dumpDictionary.Add(SiMon_Languages.Resources.diagram_hash, SiMon_Languages.Resources.next_cleanup)
        SyncLock _SubscriberLock
            SyncLock _DKLock
                If _UnsubscribedDiagramHashes.Count = 0 Then
                    sb.AppendLine(SiMon_Languages.Resources.no_unsubscribed_diagrams)
                    sb.AppendLine()
                    Return sb
                Else
                    For Each unsubscribedEntry As KeyValuePair(Of Integer, Date) In _UnsubscribedDiagramHashes
                        Dim unsubscribeHash As Integer = unsubscribedEntry.Key
                        Dim unsubscribeCleanupDate As Date = unsubscribedEntry.Value + _DeleteDataTimespan
                        dumpDictionary.Add(unsubscribeHash.ToString, unsubscribeCleanupDate.ToString(_DateTimeFormat))
                    Next
                End If
            End SyncLock
        End SyncLock

        sb.Append(DictionaryAsTable(dumpDictionary))
        Return sb
    End Function

    ''' <summary>
    ''' Rows are sorted by key, so the dash separator follows whichever row sorts first, not
    ''' necessarily the header pair.
    ''' </summary>
    Private Function DictionaryAsTable(infoDict As Dictionary(Of String, String)) As StringBuilder
        Dim result As New StringBuilder()
        Dim columnsSize = GetSuggestedDumpColumnSize(infoDict)
        Dim col1width = columnsSize.Item1
        Dim col2width = columnsSize.Item2

        Dim first As Boolean = False
        For Each kvp As KeyValuePair(Of String, String) In infoDict.OrderBy(Function(x) x.Key)
            Dim col1Text = kvp.Key.SizeStringToLength(col1width)
            Dim col2Text = kvp.Value.SizeStringToLength(col2width)
            If Not first Then
                result.AppendLine($" {col1Text} | {col2Text}")
                ' Example: with a first column ten wide, twelve dashes match the space, ten
                ' characters and space before the bar.
                result.AppendLine($"{New String("-"c, col1width + 2)}| {New String("-"c, col2width + 5)}")
                first = True
            Else
                result.AppendLine($" {col1Text} | {col2Text}")
            End If

        Next
        result.AppendLine()

        Return result
    End Function

    ''' <summary>
    ''' Max throws on an empty dictionary; every caller adds a header pair first, so there is always
    ''' at least one row.
    ''' </summary>
    Private Function GetSuggestedDumpColumnSize(valueDictionary As Dictionary(Of String, String)) As ValueTuple(Of Integer, Integer)
        Dim col1width As Integer = valueDictionary.Select(Function(x) x.Key).Max(Function(x) x.Length)
        Dim col2width As Integer = valueDictionary.Select(Function(x) x.Value).Max(Function(x) x.Length)
        Return New ValueTuple(Of Integer, Integer)(col1width, col2width)
    End Function

    ''' <summary>
    ''' RefreshUpdateAsync is an Async Sub, so the task from Task.Run completes when it reaches its
    ''' first Await; this method does not wait for the request to finish.
    ''' </summary>
    Private Async Sub StartUpdateTaskAsync(diagram As simonDiagramm2, settings As clsDiagramSettings, refreshBehaviour As RefreshBehaviour)
        Await Task.Run(Sub() RefreshUpdateAsync(diagram, settings, refreshBehaviour))
    End Sub

    Private Async Sub RefreshUpdateAsync(diagram As simonDiagramm2, settings As clsDiagramSettings, refreshBehaviour As RefreshBehaviour)
        If diagram Is Nothing Then Return
        ' Only All starts a request; Missing and any other value do nothing.
        Select Case refreshBehaviour
            Case RefreshBehaviour.Missing
                Return
            Case RefreshBehaviour.All
                Try
                    Dim updateSucceeded As Boolean = Await UpdateAllDiagramValuesAsync(diagram, settings)
                Catch ex As Exception
                    Logging.LogError(ex)
                End Try
        End Select
    End Sub

    ''' <summary>
    ''' Registers the diagram, then fills it either from cached data or with a request for its
    ''' configured range, and only after that registers its refresh timer. A diagram already
    ''' subscribed returns immediately without touching anything.
    ''' </summary>
    Public Async Sub SubscribeWithDiagram(diagram As simonDiagramm2)
        If diagram Is Nothing Then Return
        Dim diagramSettings As clsDiagramSettings = diagram.DiagramSettings
        If diagramSettings Is Nothing Then Return
        Dim diagramHash As Integer = diagramSettings.SettingsHash
        Console.WriteLine(String.Format(SiMon_Languages.Resources.subscribe_diagram_settings_hash, diagramHash))

        Dim hasExistingData As Boolean = False
        Dim hasBeenUnsubscribedRecently As Boolean = False
        SyncLock _SubscriberLock
            If _SubscribedDiagrams.Contains(diagram) Then Return
            ' A resubscribe within five minutes cancels the pending deletion, so data stored for
            ' this hash is kept and may be reused.
            If _UnsubscribedDiagramHashes.ContainsKey(diagramHash) Then
                Console.WriteLine(SiMon_Languages.Resources.diagram_already_subscribed)
                hasBeenUnsubscribedRecently = True
                _UnsubscribedDiagramHashes.Remove(diagramHash)
            End If

            _SubscribedDiagrams.Add(diagram)
            If _SubscribedSettingsHashesDiagramDict.ContainsKey(diagramHash) Then
                _SubscribedSettingsHashesDiagramDict(diagramHash).Add(diagram)
                If _SubscribedSettingsHashesDiagramDict(diagramHash).Count > 1 Then
                    hasExistingData = True
                End If
            Else
                _SubscribedSettingsHashesDiagramDict.Add(diagramHash, New List(Of simonDiagramm2) From {diagram})
            End If

            AddHandler diagram.UpdateDataRangeRequest, AddressOf DiagramUpdateRequestHandler

            ' The first diagram to use a name also adds its clsDataKonfig to the data cache; that
            ' call takes _DKLock inside _SubscriberLock.
            For Each dk As clsDiagramDataKonfig In diagramSettings.DatakonfigCollection
                Dim dksname As String = dk.DKSName
                Dim dkSource As clsDataKonfig = dk.DK
                If _SubscribedDKToDiagramDictionary.ContainsKey(dksname) Then
                    _SubscribedDKToDiagramDictionary(dksname).Add(diagram)
                Else
                    _SubscribedDKToDiagramDictionary.Add(dksname, New List(Of simonDiagramm2) From {diagram})
                    AddDKToDataCache(dkSource)
                End If
            Next
        End SyncLock

        Dim needsToRequestFromHost As Boolean = True
        Dim validDiagramData As Dictionary(Of String, List(Of clsValueDate)) = Nothing
        ' Reuse is tried only when another diagram already shares the hash or the hash was
        ' recently unsubscribed; a brand-new hash always requests from the host.
        If hasExistingData OrElse hasBeenUnsubscribedRecently Then
            If TryGetDiagramData(diagram, validDiagramData) Then
                needsToRequestFromHost = False
            End If
        End If

        If needsToRequestFromHost Then
            Console.WriteLine(SiMon_Languages.Resources.request_host_data)
            Await UpdateAllDiagramValuesAsync(diagram, diagramSettings)
        Else
            Console.WriteLine(SiMon_Languages.Resources.reuse_existing_data)
            UpdateDiagramControl(diagram, validDiagramData)
        End If

        ' Placed after the initial load so the refresh tick does not start a second request for a
        ' diagram that is still loading.
        HandleDiagramRefreshTimerSetting(diagram, diagramSettings)
    End Sub

    ''' <summary>
    ''' Reacts to a diagram's own request: Behaviour only updates refresh timer membership, Data
    ''' requests the range given in the event, and Unset and DataAndBehaviour do nothing.
    ''' </summary>
    Private Async Sub DiagramUpdateRequestHandler(sender As Object, e As DiagramUpdateRequestEventArgs)
        Dim diagramSettings As clsDiagramSettings = e.DiagramSettings
        If diagramSettings Is Nothing OrElse Not TypeOf sender Is simonDiagramm2 Then Return
        Dim diagram As simonDiagramm2 = sender
        Dim updateBehaviour As DiagramDataUpdateBehaviour = e.UpdateBehaviour
        Select Case updateBehaviour
            Case DiagramDataUpdateBehaviour.Unset
                Return
            Case DiagramDataUpdateBehaviour.Behaviour
                HandleDiagramBehaviourChanges(diagram, diagramSettings)
            Case DiagramDataUpdateBehaviour.DataAndBehaviour
                Return
            Case DiagramDataUpdateBehaviour.Data
                Dim updateAfterDate As Date = e.UpdateFromDate
                Dim updateBeforeDate As Date = e.UpdateToDate

                Dim updateSucceeded As Boolean = Await UpdateAllDiagramValuesAsync(diagram, diagramSettings, updateAfterDate, updateBeforeDate)
        End Select
    End Sub

    ''' <summary>
    ''' Diagrams set to only the last value return True without a request, since they are fed by
    ''' value-change events alone.
    ''' </summary>
    Private Async Function UpdateAllDiagramValuesAsync(diagram As simonDiagramm2, settings As clsDiagramSettings) As Task(Of Boolean)
        If settings Is Nothing OrElse diagram Is Nothing Then
            Return False
        End If
        If settings.OnlyLastValue Then
            Return True
        End If

        ' Uses the range stored in the settings; the other overload takes the range from the
        ' caller.
        Dim fromDate As Date = settings.FromDate
        Dim toDate As Date = settings.ToDate
        Dim result As Boolean = Await RequestDiagramValuesAsync(diagram, fromDate, toDate)
        Return result
    End Function

    Private Async Function UpdateAllDiagramValuesAsync(diagram As simonDiagramm2, settings As clsDiagramSettings, fromDate As Date, toDate As Date) As Task(Of Boolean)
        If settings Is Nothing OrElse diagram Is Nothing Then
            Return False
        End If
        If settings.OnlyLastValue Then
            Return True
        End If

        Dim result As Boolean = Await RequestDiagramValuesAsync(diagram, fromDate, toDate)
        Return result
    End Function

    ''' <summary>
    ''' Requests every configured name in parallel, stores the results and pushes them into the
    ''' control. Returns False without requesting when the diagram has no control or settings, the
    ''' websocket sender is missing, or a request for this diagram is already running.
    ''' </summary>
    Private Async Function RequestDiagramValuesAsync(diagram As simonDiagramm2, fromDate As Date, toDate As Date) As Task(Of Boolean)
        If diagram Is Nothing Then Return False
        Dim diagramSettings As clsDiagramSettings = diagram.DiagramSettings
        If diagramSettings Is Nothing Then Return False
        Dim diagramControl = diagram.CurrentDiagramControl
        If diagramControl Is Nothing Then Return False

        Dim cancelSource As New CancellationTokenSource()
        Dim cancelToken As CancellationToken = cancelSource.Token

        Dim wsHandler As IViewerWebsocketSender = _Cache.WebsocketSender
        If wsHandler Is Nothing Then
            Logging.LogInfo($"{NameOf(RequestDiagramValuesAsync)}: Websocket sender was null")
            Return False
        End If

        SyncLock diagram.UpdateLock
            ' A second call while a request is active is dropped rather than queued, so
            ' overlapping refresh ticks or update requests cause no duplicate work.
            If diagram.DataUpdateActive Then Return False

            'Refpoint 1: We now point the current diagrams update cancellation source to our newest token source to enable tasks that used the previous cancellation tokens to stop and exit (without updating the diagram)
            If Not diagram.DataUpdateCancellationTokenSource Is Nothing Then
                ' Any older token source still attached is cancelled so tasks created with its
                ' token stop.
                diagram.DataUpdateCancellationTokenSource.Cancel()
            End If
            diagram.DataUpdateCancellationTokenSource = cancelSource
            diagram.DataUpdateActive = True
        End SyncLock

        Try
            Dim keyAsyncList As New Dictionary(Of String, Task(Of List(Of clsValueDate)))
            For Each dataKonfig As clsDiagramDataKonfig In diagramSettings.DatakonfigCollection
                ' Each name gets its own task; if the token is already cancelled when Task.Run is
                ' called, the task is cancelled and the Await below throws.
                Dim requestTask = Task.Run(Function() wsHandler.RequestDiagramDataAndWaitForResult(dataKonfig.DKSName, fromDate, toDate, cancelToken, 60), cancelToken)
                keyAsyncList.Add(dataKonfig.DKSName, requestTask)
            Next

            ' Waits for all names; any failed or cancelled request makes this Await throw, so
            ' nothing is stored or displayed and Finally still runs.
            Await Task.WhenAll(keyAsyncList.Select(Function(x) x.Value))
            ' Reading Result cannot block here because WhenAll has already completed every task.
            Dim lastDiagramDataResult As Dictionary(Of String, List(Of clsValueDate)) = keyAsyncList.ToDictionary(Of String, List(Of clsValueDate))(Function(x) x.Key, Function(x) x.Value.Result)

            ' Stored data is updated before the control so later live values append to the new
            ' series.
            UpdateLastDiagramData(diagram, lastDiagramDataResult)
            UpdateDiagramControl(diagram, lastDiagramDataResult)

            ' Set only on success, which the refresh tick uses to decide when the next request is
            ' due.
            diagramSettings.LastDataUpdate = Date.Now
            Return True
        Finally
            SyncLock diagram.UpdateLock
                ' Only the request that still owns the current token source clears the active
                ' flag, so a superseded request cannot mark the diagram idle while a newer one
                ' runs.
                If diagram.DataUpdateCancellationTokenSource Is cancelSource Then
                    'Corresponds to Refpoint 1, if we have run into a cancellation we can avoid resetting the Active bool to prevent any diagram update tasks from updating the diagram
                    'Otherwise the wrong call might reset it and then start updating from current stored data
                    diagram.DataUpdateActive = False
                End If
            End SyncLock
        End Try
    End Function

End Class
