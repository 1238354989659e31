' Holds the viewer's client-side state on top of clsCacheBase: the dispatcher, the websocket
' handler and sender, the profile service, the user names and the startup options, together with
' the host log list and the cached data configurations. The two host-log methods here marshal
' their work through DispatcherService and serialize it with _HostLogLock. StartupFunction looks
' up or creates the '@' system entries in NewDKCacheDictionary and subscribes to
' WebsocketHandler's connection event, so WebsocketHandler must be assigned before it runs. From
' then on, WebsocketHandler_ConnectionChanged keeps the host status and connection text current.
' Log and activity messages leave through WebsocketSender, and CheckForGlobalResources merges
' global XAML resources from the cached schemas into the application resources.
Imports OxyPlot
Imports SiMon_Classes
Imports SiMon_Classes.clsLastgang
Imports System.ComponentModel
Imports System.Linq
Imports System.Data.Common
Imports Simon_MobileAppWebsocketVBHandler
Imports PelroVan.WPF.Business
Imports SiMon_Common
Imports SiMon_Common.Interfaces
Imports SiMon_Common.Interfaces.Services
Imports SiMon_Common.Services
Imports MahApps.Metro.IconPacks
Imports System.Collections.Concurrent
Imports System.Windows.Markup
Imports System.Windows

Public Class clsCache
    Inherits clsCacheBase

    Public Sub New(dispatcherService As IDispatcherService, Optional noDiagramDataStorageTimers As Boolean = False, Optional hostLogLimit As Integer = 1000)
        ' _DispatcherService is set before the profile service is built, because it receives this
        ' instance while the constructor is still running. The diagram data storage of another
        ' diagram control is left out of the build (see README), so noDiagramDataStorageTimers has
        ' nothing to switch off.
        MyBase.New()
        _DispatcherService = dispatcherService
        ' HostLogLimit sets the trim in AddHostLogMessage, where a value of 0 or below turns
        ' trimming off and keeps every entry.
        Me.HostLogLimit = hostLogLimit
        ProfileInformationService = New SiMon_Common.Services.ProfileInformationService(Me)

    End Sub
    ''' <summary>
    ''' Fixed port text returned by the read-only override; there is no setter, so it cannot change
    ''' for the lifetime of the instance.
    ''' </summary>
    Private _SiMon_UDP_Sender_Port As String = "18977"
    Public Overrides ReadOnly Property SiMon_UDP_Sender_Port As String
        Get
            Return _SiMon_UDP_Sender_Port
        End Get
    End Property


    ''' <summary>
    ''' Thread-safe producer/consumer collection exposed read-only; the instance is created once
    ''' with the cache and never replaced, so consumers may keep a reference to it.
    ''' </summary>
    Private _XamlDebugLogs As New BlockingCollection(Of String)
    Public ReadOnly Property XamlDebugLogs As BlockingCollection(Of String)
        Get
            Return _XamlDebugLogs
        End Get
    End Property

    ''' <summary>
    ''' Assigned only in the constructor and exposed read-only; AddHostLogMessage and
    ''' ClearHostLogMessages call it directly on every invocation.
    ''' </summary>
    Private _DispatcherService As IDispatcherService
    ''' <summary>
    ''' dispatcher service
    ''' </summary>
    Public ReadOnly Property DispatcherService As IDispatcherService
        Get
            Return _DispatcherService
        End Get
    End Property

    ''' <summary>
    ''' StartupFunction reads connection information from this handler and subscribes to its
    ''' connection event, and WebsocketHandler_ConnectionChanged queries it again, so it must be set
    ''' before StartupFunction runs.
    ''' </summary>
    Private _WebsocketHandler As IViewerWebsocketHandler
    ''' <summary>
    ''' websocket handler to verify logged in user and confidential mode of websocket connection
    ''' </summary>
    Public Property WebsocketHandler As IViewerWebsocketHandler
        Get
            Return _WebsocketHandler
        End Get
        Set(value As IViewerWebsocketHandler)
            _WebsocketHandler = value
        End Set
    End Property

    ''' <summary>
    ''' websocket handler to send messages
    ''' </summary>
    Private _WebsocketSender As IViewerWebsocketSender
    ''' <summary>
    ''' Outgoing channel used by TryDKLog, DoActivityLog and both image synchronization methods;
    ''' DoActivityLog has no try block, so a missing sender surfaces to its caller.
    ''' </summary>
    Public Property WebsocketSender As IViewerWebsocketSender
        Get
            Return _WebsocketSender
        End Get
        Set(value As IViewerWebsocketSender)
            _WebsocketSender = value
        End Set
    End Property

    ''' <summary>
    ''' The constructor fills this with a ProfileInformationService built on this cache; the setter
    ''' lets callers replace it afterwards.
    ''' </summary>
    Private _ProfileInformationService As IProfileInformationService
    ''' <summary>
    ''' provides access to user profile information
    ''' </summary>
    Public Property ProfileInformationService As IProfileInformationService
        Get
            Return _ProfileInformationService
        End Get
        Set(value As IProfileInformationService)
            _ProfileInformationService = value
        End Set

    End Property

    Private _LoggedInProfile As clsUserProfile
    ''' <summary>
    ''' user profile of logged in user
    ''' </summary>
    Public Property LoggedInProfile As clsUserProfile
        Get
            Return _LoggedInProfile
        End Get
        Set(value As clsUserProfile)
            _LoggedInProfile = value
        End Set
    End Property


    Private _ConfigUser As Long = 0
    Public Property ConfigUser As Long
        Get
            Return _ConfigUser
        End Get
        Set(value As Long)
            _ConfigUser = value
        End Set
    End Property
    Private _UserName As String = "None"
    Public Property UserName As String
        Get
            Return _UserName
        End Get
        Set(value As String)
            _UserName = value
        End Set
    End Property
    ''' <summary>
    ''' When this is anything other than "None", DoActivityLogDKChange logs it with the "TempU:"
    ''' prefix and ignores UserName.
    ''' </summary>
    Private _TempUserName As String = "None"
    Public Property TempUserName As String
        Get
            Return _TempUserName
        End Get
        Set(value As String)
            _TempUserName = value
        End Set
    End Property

    Private _UserXAMLTag As String = "NOUSERTAG"
    Public Property UserXAMLTag As String
        Get
            Return _UserXAMLTag
        End Get
        Set(value As String)
            _UserXAMLTag = value
        End Set
    End Property


    ''' <summary>
    ''' Created by the field initializer, so constructing the cache also constructs this WPF window
    ''' object, which ties construction to a thread that can create WPF objects.
    ''' </summary>
    Private _InfoWin As New winSimonInfoToolTip
    Public Property InfoWin As winSimonInfoToolTip
        Get
            Return _InfoWin
        End Get
        Set(value As winSimonInfoToolTip)
            _InfoWin = value
        End Set
    End Property
    Private _DataReceivedFromHost As Boolean = False
    Public Property DataReceivedFromHost As Boolean
        Get
            Return _DataReceivedFromHost
        End Get
        Set(value As Boolean)
            _DataReceivedFromHost = value
        End Set
    End Property
    Private _DataReceivedFromHostReconnect As Boolean = False
    Public Property DataReceivedFromHostReconnect As Boolean
        Get
            Return _DataReceivedFromHostReconnect
        End Get
        Set(value As Boolean)
            _DataReceivedFromHostReconnect = value
        End Set
    End Property


    ''' Boolean, set to true if debug input parameter is set
    Private _IsDebugFlagSet As Boolean = False
    ''' <summary>
    ''' Boolean, set to true if debug input parameter is set. 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property IsDebugFlagSet As Boolean
        Get
            Return _IsDebugFlagSet
        End Get
        Set(value As Boolean)
            _IsDebugFlagSet = value
        End Set
    End Property

    ''' input parameter StartUpSchema value
    Private _StartUpSchema As String
    ''' <summary>
    ''' the startup schema set with input parameter -sc
    ''' </summary>
    ''' <returns>string: UND reference delimited with comma (,)</returns>
    ''' <remarks></remarks>
    Public Property StartUpSchema As String
        Get
            ' Returns the raw field, which stays Nothing until it is set or until
            ' CheckForCorrectStartupSchema fills in the fallback.
            Return _StartUpSchema
        End Get
        Set(value As String)
            'if startupSchema has already been read (started with input parameter -sc) do not allow overwrite
            If Not _StartupSchemaHasBeenSet Then _StartUpSchema = value
        End Set
    End Property


    ''' <summary>
    ''' While True, the StartUpSchema setter discards new values; CheckForCorrectStartupSchema
    ''' writes the field directly and is not blocked by this flag.
    ''' </summary>
    Private _StartupSchemaHasBeenSet As Boolean = False

    ''' <summary>
    ''' Unlike the other properties in this class, AutoConnect raises a property change
    ''' notification, so bindings to it refresh when it is set.
    ''' </summary>
    Private _AutoConnect As String
    Public Property AutoConnect As String
        Get
            Return _AutoConnect
        End Get
        Set(value As String)
            _AutoConnect = value
            OnPropertyChanged("AutoConnect")
        End Set
    End Property


    ''' <summary>
    ''' Sends a log line to the host only when the logging-viewer entry exists and the active flag's
    ''' last value equals "1". Any exception raised along the way is logged and swallowed, so a
    ''' logging failure never reaches the caller.
    ''' </summary>
    Public Overrides Sub TryDKLog(LogMessage As String)
        Try
            If Not xNetDKLoggingViewer Is Nothing Then
                If xNetDKLoggingViewerAktiv.LastValue = "1" Then
                    ' The data configuration object itself and the message are posted, with an
                    ' empty custom date.
                    WebsocketSender.PostDKToWebsocket(xNetDKLoggingViewer, LogMessage, "")
                End If
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' adds <see cref="clsHostLogMessage"/> with given content to <see cref="clsCacheBase.HostLogs"/> 
    ''' </summary>
    ''' <param name="logMessage"></param>
    ''' <param name="timestamp"></param>
    ''' <remarks></remarks>
    Public Overrides Sub AddHostLogMessage(logMessage As String, Optional timestamp As DateTime? = Nothing)
        ' The count is read inside the dispatched call and under _HostLogLock, so the computed
        ' remove count cannot be stale. The lock is taken on the dispatcher's thread, never held
        ' while waiting for it.
        DispatcherService.Invoke(Sub()
                                     SyncLock _HostLogLock

                                         Dim msg = New clsHostLogMessage(logMessage, timestamp, "")
                                         Dim currentCount = HostLogs.Count
                                         Dim limitReached As Boolean = (HostLogLimit > 0) AndAlso (currentCount >= HostLogLimit)
                                         ' Worked example: with HostLogLimit 1000 and 1000
                                         ' entries, remove is 1000 + 1 - 1000 = 1, and the list
                                         ' ends at 1000 again. If the limit were lowered to 990
                                         ' while 1000 entries were held, remove would be 11 and
                                         ' the list would shrink to 990 in one call. With a limit
                                         ' of 0 or below, limitReached is False and remove is 0.
                                         Dim remove As Integer = If(limitReached, currentCount + 1 - HostLogLimit, 0)

                                         ' Removal goes from index 0, so the earliest entries go first. Because remove never
                                         ' exceeds currentCount, the message just added always survives the trim.
                                         HostLogs.Add(msg)
                                         ' With remove at 0 the range runs from 0 to -1, so the
                                         ' loop body does not execute.
                                         For index As Integer = 0 To remove - 1
                                             HostLogs.RemoveAt(0)
                                         Next
                                     End SyncLock
                                 End Sub)
    End Sub

    ''' <summary>
    ''' removes all entries of <see cref="clsCacheBase.HostLogs"/>
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub ClearHostLogMessages()
        ' Uses the same lock as AddHostLogMessage, on the dispatcher's thread, so a clear cannot
        ' fall between an add's count read and its trim.
        DispatcherService.Invoke(Sub()
                                     SyncLock _HostLogLock
                                         HostLogs.Clear()
                                     End SyncLock
                                 End Sub)
    End Sub

    ''' <summary>
    ''' checks cached <see cref="clsSchemaXAML"/>, checks if there is a global resource schema "_GlobalResources". If so, creates a new <see cref="ResourceDictionary"/> and 
    ''' adds all entries to <see cref="Application.Resources"/> (replaces entries with new if already exists)
    ''' </summary>
    Public Sub CheckForGlobalResources()

        Try

            ' The schema name is matched case-insensitively with invariant culture; if several
            ' cached schemas match, only the first is used.
            Dim globalResourcesSchema As clsSchemaXAML = CachedSchemaXAML.FirstOrDefault(Function(s) String.Equals(s.sName, "_GlobalResources", StringComparison.InvariantCultureIgnoreCase))
            ' Without a "_GlobalResources" schema, the application resources are left untouched.
            If globalResourcesSchema Is Nothing Then Return

            If AppSettings._DebuggerVersion = True Then Logging.LogInfo(SiMon_Languages.Resources.found_schema_for_global_resources)

            ' The schema's bXAML is inserted as the body of a ResourceDictionary root that
            ' declares the WPF presentation namespace, the XAML namespace and the SimonVis CLR
            ' namespace. The stored text must therefore hold only the dictionary's child
            ' resources, not a root element of its own.
            Dim xamlInput = $"<ResourceDictionary xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation""
                xmlns:x=""http://schemas.microsoft.com/winfx/2006/xaml""
                xmlns:SimonVis=""clr-namespace:SimonVis;assembly=SiMon_ViewerLibrary"">
                    {globalResourcesSchema.bXAML}
                </ResourceDictionary>"

            ' The text is encoded as UTF-8 bytes and wrapped in a memory stream, because
            ' XamlReader.Load takes a stream.
            Dim stream = New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(xamlInput))
            Dim dictionary As ResourceDictionary = Nothing

            Try
                ' A parse error is logged and leaves dictionary as Nothing; a root that parses to
                ' some other type also yields Nothing through TryCast, so both cases take the "not
                ' parsed" branch below.
                dictionary = TryCast(XamlReader.Load(stream), ResourceDictionary)
            Catch ex As Exception
                Logging.LogError(ex)
            End Try

            If Not dictionary Is Nothing Then
                If AppSettings._DebuggerVersion = True Then Logging.LogInfo(SiMon_Languages.Resources.dictionary_successfully_parsed)
                ' ResourceDictionary.Add throws on an existing key, so any existing key is removed
                ' first. The schema's value therefore replaces any application resource of the
                ' same name, and calling this again re-applies the schema.
                For Each key In dictionary.Keys
                    If System.Windows.Application.Current.Resources.Contains(key) Then
                        System.Windows.Application.Current.Resources.Remove(key)
                    End If
                    System.Windows.Application.Current.Resources.Add(key, dictionary(key))
                Next
                ' The count reported is the number of keys in the parsed dictionary, and every one
                ' of them has been written to the application resources at this point.
                If AppSettings._DebuggerVersion = True Then Logging.LogInfo(dictionary.Keys.Count & SiMon_Languages.Resources.resources_added_successfully)

            Else
                If AppSettings._DebuggerVersion = True Then Logging.LogInfo(SiMon_Languages.Resources.dictionary_not_successfully_parsed)
            End If

        Catch ex As Exception
            'do nothing

        End Try


    End Sub

    ''' <summary>
    ''' Returns the name of the input channels
    ''' </summary>
    ''' <param name="DkName">the name of the DK  </param>
    ''' <returns>string with all connections as comma delimited list</returns>
    ''' <remarks></remarks>
    Public Function DKInputChannels(DkName As String) As String
        Dim channels As String = ""

        Try
            If String.IsNullOrEmpty(channels) Then
                channels = SiMon_Languages.Resources.no_entry_channels
            End If

        Catch ex As Exception
            Logging.LogError(ex)
            channels = SiMon_Languages.Resources.error_determining_entry_channels
        End Try

        Return channels

    End Function

    ''' <summary>
    ''' orders <see cref="LocalImageHandler"/> to synchronize cached images. 
    ''' </summary>
    Public Overrides Sub CheckImageCreation()


        ' Any exception, including directory creation failures, is logged and swallowed, so this
        ' method never throws.
        Try
            ' Without a CachedImages collection there is nothing to synchronize, so no directory
            ' is created and the handler is not called.
            If CachedImages Is Nothing Then Return
            Dim path As String = ImagePath
            ' If CachedXNSystem has no entry whose BEZ is "tdb", FirstOrDefault returns Nothing
            ' and reading WERTTEXT throws; the catch logs that, and no synchronization takes
            ' place.
            Dim bpos As String = CachedXNSystem.FirstOrDefault(Function(x) (x.BEZ = "tdb")).WERTTEXT

            ' CreateDirectory creates every missing folder along the path and does nothing if the
            ' folder already exists.
            System.IO.Directory.CreateDirectory(path)

            ' Unlike SynchronizeCachedImages below, this call is not awaited, so the method
            ' returns before synchronization finishes. The token belongs to a new source that
            ' nothing else holds, so this run cannot be cancelled from outside.
            LocalImageHandler.SynchronizeCachedImages(path, Me, WebsocketSender, New System.Threading.CancellationTokenSource().Token)

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' synchronizes cached images and waits for the synchronization to finish
    ''' </summary>
    ''' <param name="token">cancellation token</param>
    Public Async Function SynchronizeCachedImages(token As System.Threading.CancellationToken) As Task
        Try
            If CachedImages Is Nothing Then Return
            Dim path As String = ImagePath
            Dim bpos As String = CachedXNSystem.FirstOrDefault(Function(x) (x.BEZ = "tdb")).WERTTEXT

            System.IO.Directory.CreateDirectory(path)

            Await LocalImageHandler.SynchronizeCachedImages(path, Me, WebsocketSender, token)

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Function

#Region "DK Functions"
    ''' <summary>
    ''' Adds a DK to the DK-Cache if it does not already exist and marks the DK with toRefresh = 1
    ''' </summary>
    ''' <param name="sName">Sname of the DK</param>
    ''' <remarks>This Function does not add the DK to the Database, it only adds the DK in the local cache from SiMon</remarks>
    Public Function AddToDataKCollIfNotExists(ByVal sName As String) As clsDataKonfig
        AddToDataKCollIfNotExists = Nothing
        Dim neuDK As clsDataKonfig = Nothing

        Try
            If String.IsNullOrEmpty(sName) Then Return Nothing

            ' On a hit, TryGetValue fills neuDK with the cached instance, so the refresh mark is
            ' set on the shared cached object.
            If NewDKCacheDictionary.TryGetValue(sName, neuDK) = False Then
                neuDK = New clsDataKonfig
                'add to cache, setActive False
                If neuDK.ID > 0 Then
                    DKCacheAdd(neuDK, False)
                Else ' the new DK created here has no entry in the DB
                    ' The temporary entry uses sName as both bez and sName, with the numeric value
                    ' "0". Returning here means it keeps the ToRefresh = 0 set by
                    ' AddTempDataKonfig and is not marked for refresh.
                    neuDK = AddTempDataKonfig(sName, sName, "0", clsDataKonfig.DataKonfigTyp._Numeric)
                    Return neuDK
                End If
            End If

            'Teste auf änderungen
            neuDK.ToRefresh = 1

        Catch ex As Exception
            Logging.LogError(ex)
        End Try

        ' After an exception, whatever neuDK held at that point is returned, which may be an
        ' object that was never added to the cache.
        Return neuDK
    End Function
    ''' <summary>
    ''' Builds a cache-only data configuration with ID -999, ToRefresh 0 and history off, and
    ''' converts Value according to valtyp. For example, "0" with _Numeric becomes lastvaluenumeric
    ''' 0.0, and "1" with _Bool becomes lastvaluebool 1. CInt, CLng, CDbl and CDate follow
    ''' current-culture rules. A value that cannot be converted is logged and Nothing is returned.
    ''' </summary>
    Public Function AddTempDataKonfig(ByVal Bez As String, sName As String, Value As String, Optional valtyp As clsDataKonfig.DataKonfigTyp = clsDataKonfig.DataKonfigTyp._String) As clsDataKonfig
        Dim neuDK As New clsDataKonfig
        Try
            neuDK.bez = Bez
            neuDK.ID = -999
            neuDK.sName = sName
            neuDK.ToRefresh = 0
            neuDK.history = False
            ' A valtyp not listed in the cases leaves both the value and valuetyp at their
            ' defaults, but the entry is still cached.
            Select Case valtyp
                Case clsDataKonfig.DataKonfigTyp._Bool
                    neuDK.lastvaluebool = CInt(Value)
                    neuDK.valuetyp = clsDataKonfig.DataKonfigTyp._Bool
                Case clsDataKonfig.DataKonfigTyp._Integer
                    neuDK.lastvalueint = CLng(Value)
                    neuDK.valuetyp = clsDataKonfig.DataKonfigTyp._Integer
                Case clsDataKonfig.DataKonfigTyp._String
                    neuDK.lastvaluetext = Value
                    neuDK.valuetyp = clsDataKonfig.DataKonfigTyp._String
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    neuDK.lastvaluenumeric = CDbl(Value)
                    neuDK.valuetyp = clsDataKonfig.DataKonfigTyp._Numeric
                Case clsDataKonfig.DataKonfigTyp._String
                    neuDK.lastvaluetext = Value
                    neuDK.valuetyp = clsDataKonfig.DataKonfigTyp._String
                Case clsDataKonfig.DataKonfigTyp._XAML
                    neuDK.lastvaluetext = Value
                    neuDK.valuetyp = clsDataKonfig.DataKonfigTyp._XAML
                Case clsDataKonfig.DataKonfigTyp._DateTime
                    neuDK.lastvaluedatetime = CDate(Value)
                    neuDK.valuetyp = clsDataKonfig.DataKonfigTyp._DateTime
            End Select

            ' Add the data konfig to the cache
            Me.DKCacheAdd(neuDK, False)

        Catch ex As Exception
            Logging.LogError(ex)
            neuDK = Nothing
        End Try

        Return neuDK
    End Function
#End Region

#Region "Import/Export"


    ''' <summary>
    ''' Asks the user for the decryption password in a modal InputBox and passes it to StartImport.
    ''' InputBox returns an empty string when the dialog is cancelled, so the import still starts
    ''' with an empty password.
    ''' </summary>
    Public Overrides Sub InitDatenImport(DirPath As String, Optional DontEncrypt As Boolean = False)
        Dim DecPW As String

        Try

            'Abfrage nach PW
            DecPW = InputBox(SiMon_Languages.Resources.please_enter_decrypt_password, SiMon_Languages.Resources.decrypt_password)
            StartImport(DirPath, DontEncrypt, DecPW, Nothing, "", Nothing)

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

#End Region

#Region "optional code part"
    Public Overrides Sub StartupFunction()


        Try
            ' check for system datakonfigs and create them if they are not yet in the cache, so we can handle them
            If Not NewDKCacheDictionary.TryGetValue("@HostStatus", xNetDKHostStatus) Then
                xNetDKHostStatus = New clsDataKonfig With {.ID = -999, .ToRefresh = 0, .history = False, .bez = "HostStatus", .sName = "@HostStatus"}
                xNetDKHostStatus.lastvaluebool = DateTime.Now.Year
                xNetDKHostStatus.valuetyp = clsDataKonfig.DataKonfigTyp._Bool
                Me.DKCacheAdd(xNetDKHostStatus, False)
            End If
            ' Set on every startup, whether the entry was found or created, so the host status
            ' reads 1 until WebsocketHandler_ConnectionChanged reports otherwise.
            xNetDKHostStatus.LastValue = 1

            If Not NewDKCacheDictionary.TryGetValue("@USERNAME", xNetDKUserName) Then
                ' The user name is copied only when the entry is created; an entry that is already
                ' cached keeps its old text.
                xNetDKUserName = New clsDataKonfig With {.ID = -999, .ToRefresh = 0, .history = False, .bez = "USERNAME", .sName = "@USERNAME"}
                xNetDKUserName.lastvaluetext = UserName
                xNetDKUserName.valuetyp = clsDataKonfig.DataKonfigTyp._String
                Me.DKCacheAdd(xNetDKUserName, False)
            End If

            If Not NewDKCacheDictionary.TryGetValue("@WSConnectionInformation", xNetDKWSConnectionInformation) Then
                xNetDKWSConnectionInformation = New clsDataKonfig With {.ID = -999, .ToRefresh = 0, .history = False, .bez = "WSConnectionInformation", .sName = "@WSConnectionInformation"}
                ' WebsocketHandler is dereferenced here. If it is Nothing, the exception skips the
                ' lookups below and the AddHandler call, so connection changes are never tracked.
                xNetDKWSConnectionInformation.lastvaluetext = WebsocketHandler.GetConnectionInformation
                xNetDKWSConnectionInformation.valuetyp = clsDataKonfig.DataKonfigTyp._String
                Me.DKCacheAdd(xNetDKWSConnectionInformation, False)
            End If

            ' These entries are only looked up, never created, so any that are not cached stay
            ' without a value; TryDKLog checks xNetDKLoggingViewer for Nothing before using it.
            NewDKCacheDictionary.TryGetValue("@OnStartUp", xNetDKOnStartUp)
            NewDKCacheDictionary.TryGetValue("@LoggingViewerAktiv", xNetDKLoggingViewerAktiv)
            NewDKCacheDictionary.TryGetValue("@LoggingViewer", xNetDKLoggingViewer)
            NewDKCacheDictionary.TryGetValue("Push", xNetDKPush)
            NewDKCacheDictionary.TryGetValue("@xNetManualMacroInvoke", xNetDKManualMacroInvoke)
            NewDKCacheDictionary.TryGetValue("wetter_latitude", xNetDKWetterLat)
            NewDKCacheDictionary.TryGetValue("wetter_longitude", xNetDKWetterLong)
            NewDKCacheDictionary.TryGetValue("xNetDKSiMonAlert", xNetDKSiMonAlert)
            ' The alert entry is always present after startup, created with empty text if the
            ' cache had none.
            If xNetDKSiMonAlert Is Nothing Then
                xNetDKSiMonAlert = New clsDataKonfig With {.ID = -999, .ToRefresh = 0, .history = False, .bez = "viewer created variable", .sName = "xNetDKSiMonAlert"}
                xNetDKSiMonAlert.lastvaluetext = ""
                xNetDKSiMonAlert.valuetyp = clsDataKonfig.DataKonfigTyp._String
                DKCacheAdd(xNetDKSiMonAlert, False)
            End If

            ' Attached on each call, so running StartupFunction twice would make
            ' WebsocketHandler_ConnectionChanged run twice for every connection change.
            AddHandler WebsocketHandler.WebsocketConnectionChanged, AddressOf WebsocketHandler_ConnectionChanged
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub

#Region "Private Methods"
    ''' <summary>
    ''' Maps the event's Boolean to host status 1 or 0 and refreshes the connection text. It relies
    ''' on StartupFunction having filled both fields; otherwise the exception is logged and the
    ''' entries stay unchanged.
    ''' </summary>
    Private Sub WebsocketHandler_ConnectionChanged(sender As Object, e As Boolean)
        Try
            If e Then
                xNetDKHostStatus.LastValue = 1
            Else
                xNetDKHostStatus.LastValue = 0
            End If
            xNetDKWSConnectionInformation.LastValue = WebsocketHandler.GetConnectionInformation()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub
#End Region

#Region "DB functions"

    ''' <summary>
    ''' Returns the cached entry, or Nothing when the name is absent. If NewDKCacheDictionary itself
    ''' is Nothing, the ?. call yields a null Boolean, Not keeps it null, and If treats null as
    ''' False, so the Else branch returns cdk, which is still Nothing.
    ''' </summary>
    Public Overrides Function GetDKFromCacheBySname(_sname As String) As clsDataKonfig
        Dim cdk As clsDataKonfig = Nothing
        If Not NewDKCacheDictionary?.TryGetValue(_sname, cdk) Then
            Return Nothing
        Else
            Return cdk
        End If
    End Function

    ''' <summary>
    ''' Add the activity log message to the cache log-file
    ''' </summary>
    ''' <param name="_Wert">Text of log message</param>
    ''' <param name="_CustomDate">Custom date if needed</param>
    Public Overrides Sub DoActivityLog(_Wert As String, Optional _CustomDate As String = "")
        'am Host die Meldung loggen
        WebsocketSender.PostDKToWebsocket("@ActivityLog", _Wert, _CustomDate)
    End Sub

    ''' <summary>
    ''' Builds the activity text from whichever user is active. For example, with TempUserName
    ''' "None", UserName "op", DK "Temp1" and values 20 to 21, the text is "U: op Dp: Temp1 20 -&gt;
    ''' 21". When both names are "None", "U: Autostart" is used. A temporary user always takes
    ''' precedence. _CustomDate is not forwarded; an empty date is passed.
    ''' </summary>
    Public Overrides Sub DoActivityLogDKChange(_DKName As String, _fromValue As String, _toValue As String, Optional _CustomDate As String = "")
        'am Host die Meldung loggen
        If (TempUserName = "None") Then
            If (UserName = "None") Then
                DoActivityLog("U: Autostart Dp: " & _DKName & " " & _fromValue & " -> " & _toValue, "")
            Else
                DoActivityLog("U: " & UserName & " Dp: " & _DKName & " " & _fromValue & " -> " & _toValue, "")
            End If
        Else
            DoActivityLog("TempU: " & TempUserName & " Dp: " & _DKName & " " & _fromValue & " -> " & _toValue, "")
        End If
    End Sub

#End Region

    ''' <summary>
    ''' An empty or whitespace-only schema becomes "Main". The field is written directly, so this
    ''' works even when the StartUpSchema setter would ignore a new value.
    ''' </summary>
    Friend Sub CheckForCorrectStartupSchema()
        If (String.IsNullOrWhiteSpace(_StartUpSchema)) Then _StartUpSchema = _FallBackSchemaName
    End Sub

    Private Const _FallBackSchemaName As String = "Main"


#End Region

#Region "To be overwritten"

#Region "clsCacheLib"
    Default Public Overrides ReadOnly Property DKBeforeLastValue(_sName As String) As Object
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Overrides Property MacroWert(_sName As String, Optional CreateDK As Boolean = True, Optional asTemp As Boolean = True, Optional history As Boolean = True, Optional timePeriod As Integer = 0, Optional valuetyp As Integer = clsDataKonfig.DataKonfigTyp._Numeric, Optional einheit As String = "", Optional basicValue As String = "", Optional maxValue As Double = 0, Optional minValue As Double = 0, Optional valueChangeRange As Double = 0, Optional valueChangeTimeRange As Long = 0, Optional onlyOnChange As Boolean = True, Optional MaxHistoryCount As Long = 0, Optional bez As String = "", Optional dezimalen As Integer = 0, Optional ViewerDK As Boolean = False, Optional [ReadOnly] As Boolean = False, Optional WriteLastValue As Boolean = True, Optional Revisionssicher As Integer = 0, Optional IsConfigDK As Boolean = False) As Object
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Object)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Overrides Property RegelWert(_sName As String, Optional CreateDK As Boolean = True, Optional asTemp As Boolean = True, Optional history As Boolean = True, Optional timePeriod As Integer = 0, Optional valuetyp As Integer = clsDataKonfig.DataKonfigTyp._Numeric, Optional einheit As String = "", Optional basicValue As String = "", Optional maxValue As Double = 0, Optional minValue As Double = 0, Optional valueChangeRange As Double = 0, Optional valueChangeTimeRange As Long = 0, Optional onlyOnChange As Boolean = True, Optional MaxHistoryCount As Long = 0, Optional bez As String = "", Optional dezimalen As Integer = 0) As Object
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Object)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Overrides Property MacroWert(_inputDK As clsDataKonfig) As Object
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Object)
            Throw New NotImplementedException()
        End Set
    End Property
    Public Overrides Function MeldungTextReplace(meldungsText As String) As String
        Throw New NotImplementedException()
    End Function
    Public Overrides Function Wert(sName As String) As Object
        Throw New NotImplementedException()
    End Function
    Public Overrides Sub MacroWetter(sName As String, longitude As String, latitude As String)
        Throw New NotImplementedException()
    End Sub

    Public Overrides Sub ErrorLogForMacros(myEx As Exception)
        Throw New NotImplementedException()
    End Sub
    Public Overrides Sub LogMacro(myS As String)
        Throw New NotImplementedException()
    End Sub
    Public Overrides Sub UDPSend(stringToSend As String, targetport As Integer, targetIP As String, Optional LocalIP As String = "255.255.255.255", Optional Crypt As Integer = 0, Optional SourcePort As Integer = 0)
        Throw New NotImplementedException()
    End Sub
    Public Overrides Sub UDPSend(stringToSend As String, targetip As String, sname As String)
        Throw New NotImplementedException()
    End Sub
    Public Overrides Sub UPDEmfaengerAnlegen(sname As String, ip As String, port As Integer, Optional refnames As String = "", Optional aktiv As Integer = 1, Optional crypt As Integer = 0)
        Throw New NotImplementedException()
    End Sub
    Public Overrides Sub SendMacroMail(bodyText As String, [to] As String, Optional subject As String = "Kein Betreff")
        Throw New NotImplementedException()
    End Sub
    Public Overrides Function Sonnenaufgang(day As Date, longitude As Double, latitude As Double, Optional timezone As System.TimeZoneInfo = Nothing) As Date
        Throw New NotImplementedException()
    End Function
    Public Overrides Function Sunrise(day As Date, longitude As Double, latitude As Double, Optional timezone As System.TimeZoneInfo = Nothing) As Date
        Throw New NotImplementedException()
    End Function
    Public Overrides Function Sonnenuntergang(day As Date, longitude As Double, latitude As Double, Optional timezone As System.TimeZoneInfo = Nothing) As Date
        Throw New NotImplementedException()
    End Function
    Public Overrides Function Sunset(day As Date, longitude As Double, latitude As Double, Optional timezone As System.TimeZoneInfo = Nothing) As Date
        Throw New NotImplementedException()
    End Function
    Public Overrides Function Mittagszeit(day As Date, longitude As Double, latitude As Double, Optional timezone As System.TimeZoneInfo = Nothing) As Date
        Throw New NotImplementedException()
    End Function
    Public Overrides Function Noon(day As Date, longitude As Double, latitude As Double, Optional timezone As System.TimeZoneInfo = Nothing) As Date
        Throw New NotImplementedException()
    End Function
    Public Overrides Function Sonnenhoehe(time As Date, longitude As Double, latitude As Double, Optional timezone As System.TimeZoneInfo = Nothing) As Double
        Throw New NotImplementedException()
    End Function
    Public Overrides Function SunHeight(time As Date, longitude As Double, latitude As Double, Optional timezone As System.TimeZoneInfo = Nothing) As Double
        Throw New NotImplementedException()
    End Function
    Public Overrides Function Sonnenrichtung(time As Date, longitude As Double, latitude As Double, Optional timezone As System.TimeZoneInfo = Nothing) As Double
        Throw New NotImplementedException()
    End Function
    Public Overrides Function SunDirection(time As Date, longitude As Double, latitude As Double, Optional timezone As System.TimeZoneInfo = Nothing) As Double
        Throw New NotImplementedException()
    End Function
    Public Overrides Sub ErzeugeLastgang(lastgangSName As String, refSName As String, Optional bez As String = "", Optional mode As CalculationMode = clsLastgang.CalculationMode.interval, Optional von As Date = Nothing, Optional bis As Date = Nothing, Optional autocalc As Integer = 0)
        Throw New NotImplementedException()
    End Sub
    Public Overrides Sub BerechneLastgang(lastgangSName As String)
        Throw New NotImplementedException()
    End Sub
    Public Overrides Function LastgangWert(lastgangSName As String, abfrageDatum As Date) As Double
        Throw New NotImplementedException()
    End Function
    Public Overrides Sub ErstelleDiagramm(lastgangSName As String, diagrammDKSName As String)
        Throw New NotImplementedException()
    End Sub
    Public Overrides Function GetFormelErg(_sname As String) As Object
        Throw New NotImplementedException()
    End Function
#End Region

#Region "clsDBWrapper"
    Public Overrides Function DBWHTTPRequest(_uri As String, Optional _method As String = "GET", Optional _header As List(Of (key As String, value As String)) = Nothing, Optional _stream As Byte() = Nothing, Optional _contentType As String = "application/x-www-form-urlencoded") As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function DBWgetFullInitInfo() As clsIniOutput
        Throw New NotImplementedException()
    End Function

    Public Overrides Sub LogErrorForRegeln(myex As Exception)
        Throw New NotImplementedException()
    End Sub

    Public Overrides Sub DBWSQLDeleteAllFromTable(tablename As String, Optional ConnType As DBConnectionType = DBConnectionType.normal)
        Throw New NotImplementedException()
    End Sub

    Public Overrides Function DBWSQLExecuteReader(_statement As String, ByRef commandobj As DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.normal) As DbDataReader
        Throw New NotImplementedException()
    End Function

    Public Overrides Function DBWSQLExecuteNonQuery(_statement As String, Optional ConnType As DBConnectionType = DBConnectionType.normal, Optional SQLParameters As List(Of DbParameter) = Nothing) As Integer
        Throw New NotImplementedException()
    End Function
    Public Overrides Function DBWSQLExecuteNonQuery(ByRef commandobj As DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.normal) As Integer
        Throw New NotImplementedException()
    End Function

    Public Overrides Function DBWSQLExecuteScalar(_statement As String, Optional ConnType As DBConnectionType = DBConnectionType.normal, Optional SQLParameters As List(Of DbParameter) = Nothing) As Integer
        Throw New NotImplementedException()
    End Function

    Public Overrides Function DBWSQLExecuteScalar(ByRef commandobj As DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.normal) As Integer
        Throw New NotImplementedException()
    End Function

    Public Overrides Function DBWGetDBCommand() As DbCommand
        Throw New NotImplementedException()
    End Function

    Public Overrides Sub DBWReleaseDBObject(ByRef someConnection As DbConnection)
        Throw New NotImplementedException()
    End Sub

    Public Overrides Sub DBWReleaseDBObject(ByRef someCommand As DbCommand)
        Throw New NotImplementedException()
    End Sub

    Public Overrides Sub DBWReleaseDBObject(ByRef someReader As DbDataReader)
        Throw New NotImplementedException()
    End Sub

    Public Overrides Function DBWDKSetProperty(ByRef dkobj As clsDataKonfig, ByRef ChangeDict As Dictionary(Of clsDataKonfig.enumDKProperties, Object)) As Integer
        Throw New NotImplementedException()
    End Function

    Public Overrides Function DBWSendOneSignalNotification(Headers As Dictionary(Of String, String), Contents As Dictionary(Of String, String), Optional Tags As List(Of String) = Nothing, Optional Users As List(Of String) = Nothing, Optional Segments As List(Of String) = Nothing) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overrides Sub DBWCancelMacros()
        Throw New NotImplementedException()
    End Sub
    Public Overrides Sub DBWCancelSingleMacro(sName As String)
        Throw New NotImplementedException()
    End Sub
    Public Overrides Function ReturnExportFirstOrDefault(sName As String) As clsExport
        Throw New NotImplementedException()
    End Function
    Public Overrides Sub DoExport(export As clsExport)
        Throw New NotImplementedException()
    End Sub
    Public Overrides Function DBWFTPStream(_uri As String, _user As String, _pass As String) As IO.Stream
        Throw New NotImplementedException()
    End Function

    Public Overrides Function DBWregisterMacroTrigger(dk As String, macro As String, Optional skipIfRegistered As Boolean = True) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overrides Function DBWregisterMacroTrigger(dk As clsDataKonfig, macro As clsMacro, Optional skipIfRegistered As Boolean = True) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overrides Function DBWregisterMacroTrigger(dk As clsDataKonfig, macro As String, Optional skipIfRegistered As Boolean = True) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overrides Function DBWregisterMacroTrigger(dk As String, macro As clsMacro, Optional skipIfRegistered As Boolean = True) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overrides Function DBWderegisterMacroTrigger(dk As clsDataKonfig, macro As clsMacro) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overrides Function DBWderegisterMacroTrigger(dk As String, macro As clsMacro) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overrides Function DBWderegisterMacroTrigger(dk As clsDataKonfig, macro As String) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overrides Function DBWderegisterMacroTrigger(dk As String, macro As String) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overrides Function DBWUpdateOrCreateSiMonUser(UserObj As clsUser, Optional UserPass As String = "") As strctDBWResult
        Throw New NotImplementedException()
    End Function
    Public Overrides Function DBWVerifyUser(username As String, userpass As String) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Overrides Function DBWGetDBParameter(paramName As String, paramValue As Object) As DbParameter
        Throw New NotImplementedException()
    End Function
    Public Overrides Function DBWSendPushNotification(header As String, content As String, targets As PushTarget) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overrides Function DBWGetXNSystemValue(input As XNSystemValue) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function DBWFTPUpload(_uri As String, _user As String, _pass As String, _remotepath As String, _data As Byte()) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overrides Function DBWFTPUpload(_uri As String, _user As String, _pass As String, _remotepath As String, _localfile As String) As Boolean
        Throw New NotImplementedException()
    End Function

#End Region

#End Region

End Class
