Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Security

''' <summary>
''' The cache of one connection to a host: its data points, schemas, macros, users, images, logs and
''' pending callbacks. The viewer derives from it (clsCache). The members in the region "Host
''' functions" are the macro and database interface of the SiMon host, which is not part of this
''' repository; here they raise NotSupportedException and a deriving cache overrides them.
''' </summary>
Public Class clsCacheBase
    Implements INotifyPropertyChanged

#Region "Settings"
    ''' <summary>
    ''' Key and salt of the LAN discovery and websocket encryption (CryptWithSalt). They come from
    ''' the environment variables SIMON_AES_PASS and SIMON_AES_SALT; no value is built in.
    ''' </summary>
    Public Shared Property AES_Pass As String = Environment.GetEnvironmentVariable("SIMON_AES_PASS")
    ''' <summary>
    ''' Both values are read once, when the class is first used, and all caches share them.
    ''' GetEnvironmentVariable gives Nothing when a variable is not set, so nothing here replaces a
    ''' missing value.
    ''' </summary>
    Public Shared Property AES_Salt As String = Environment.GetEnvironmentVariable("SIMON_AES_SALT")

    ''' <summary>
    ''' Login name of the host's built-in administrator, from the environment variable
    ''' SIMON_ADMIN_USER; empty when it is not set.
    ''' </summary>
    Public Shared Property AdminUser As SecureString = CryptoLib.SecureStrings.ConvertToSecureString(If(Environment.GetEnvironmentVariable("SIMON_ADMIN_USER"), ""))

    ''' <summary>
    ''' The encryption of this connection, set once the key is known.
    ''' </summary>
    Public Property xNetAES As CryptoLib.ICrypt

    ''' <summary>
    ''' The port is given as text, not as a number. A deriving cache can override this property to
    ''' report another port.
    ''' </summary>
    Public Overridable ReadOnly Property SiMon_UDP_Sender_Port As String
        Get
            ' The base class always returns this fixed text.
            Return "18977"
        End Get
    End Property

    ''' <summary>
    ''' Folder in which the host's images are kept.
    ''' </summary>
    Public Property ImagePath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "prinomex", "simonimages")
#End Region

#Region "Message types"
    ''' <summary>
    ''' Requests a client sends to a host. The member name is the method ("m") on the wire.
    ''' </summary>
    Public Enum WebsocketMessageType
        ''' <summary>
        ''' The values have no explicit numbers, so they count up from 0 in declaration order.
        ''' Inserting or reordering members renumbers every member after the change. Renaming a
        ''' member changes the method name it stands for on the wire.
        ''' </summary>
        REQUESTVIEWERINIT
        REQUESTVIEWERXAMLS
        REQUESTVERSION
        REQUESTTEMPLATE
        REQUESTSHORTTIMECHANGEDPW
        SHORTTIMECHANGEPW
        CALLVIEWERMACRO
        GETLIMITEDVALUELIST
        GetDKs
        GetDKValue
        GetValue
        GetBinaries
        PostDK
        readDK
        ReloadHost
        CheckSinglePointForDirective
        CheckExportForDirectives
    End Enum
#End Region

#Region "Cached data"
    ''' <summary>
    ''' The host's data points by sName.
    ''' </summary>
    Public Property NewDKCacheDictionary As New clsObservableConcurrentDictionary(Of String, clsDataKonfig)
    ''' <summary>
    ''' Data points of other networks, looked up after NewDKCacheDictionary.
    ''' </summary>
    Public Property NewDKCacheDictionaryX As New clsObservableConcurrentDictionary(Of String, clsDataKonfig)

    ''' <summary>
    ''' These are ObservableCollections, so bound views are notified of each change. OrderCache
    ''' reorders them in place with Move, so views see single moves rather than a reset.
    ''' </summary>
    Public Property CachedSchemaXAML As New ObservableCollection(Of clsSchemaXAML)
    Public Property CachedMacros As New ObservableCollection(Of clsMacro)
    Public Property CachedMacroVorlagen As New ObservableCollection(Of clsMacroVorlage)
    Public Property CachedUser As New ObservableCollection(Of clsUser)
    Public Property CachedImages As New ObservableCollection(Of clsBilder)
    ''' <summary>
    ''' TDB is read from this collection.
    ''' </summary>
    Public Property CachedXNSystem As New ObservableCollection(Of clsXNSystem)

    ''' <summary>
    ''' Requests waiting for their answer, by callback id ("c_id").
    ''' </summary>
    Public Property CachedCallBacks As New ConcurrentDictionary(Of String, clsCallBackHandler)

    ''' <summary>
    ''' Network name of the host: the value of its system setting "tdb".
    ''' </summary>
    Public ReadOnly Property TDB As String
        Get
            ' The property searches the collection on every read; the result is not stored and no
            ' PropertyChanged is raised for it. The match on "tdb" is case-sensitive. With no such
            ' setting, FirstOrDefault gives Nothing and the ?. operator turns that into a Nothing
            ' result instead of an exception.
            Return CachedXNSystem.FirstOrDefault(Function(x) x.BEZ = "tdb")?.WERTTEXT
        End Get
    End Property

    ' System data points, looked up by StartupFunction.
    Public xNetDKHostStatus As clsDataKonfig
    ''' <summary>
    ''' These fields start as Nothing. The base StartupFunction is empty, so in the base cache they
    ''' stay Nothing, and code that reads them must allow for that.
    ''' </summary>
    Public xNetDKUserName As clsDataKonfig
    Public xNetDKWSConnectionInformation As clsDataKonfig
    Public xNetDKOnStartUp As clsDataKonfig
    Public xNetDKLoggingViewerAktiv As clsDataKonfig
    Public xNetDKLoggingViewer As clsDataKonfig
    Public xNetDKPush As clsDataKonfig
    Public xNetDKManualMacroInvoke As clsDataKonfig
    Public xNetDKWetterLat As clsDataKonfig
    Public xNetDKWetterLong As clsDataKonfig
    Public xNetDKSiMonAlert As clsDataKonfig
    Public xNetDKRedundanzIsMaster As clsDataKonfig

    ''' <summary>
    ''' Adds the data point under its sName, replacing an entry of the same name. setActive marks it
    ''' online.
    ''' </summary>
    Public Sub DKCacheAdd(dk As clsDataKonfig, setActive As Boolean)
        ' A missing data point or a missing sName is ignored without an error.
        If dk Is Nothing OrElse dk.sName Is Nothing Then Return
        ' This changes the caller's object itself, before it is stored.
        If setActive Then dk.istOnline = 1
        ' TryAdd fails only when the name is already present; the indexer then overwrites that
        ' entry, so the last call wins. The replaced object is left as it was, so references to it
        ' do not see the new settings. OverrideDKProperties is the way to update an existing
        ' object in place.
        If Not NewDKCacheDictionary.TryAdd(dk.sName, dk) Then NewDKCacheDictionary(dk.sName) = dk
    End Sub

    ''' <summary>
    ''' Only NewDKCacheDictionary is searched here; NewDKCacheDictionaryX is not consulted. The
    ''' method is overridable, and the default property below goes through it, so an override
    ''' changes both lookups.
    ''' </summary>
    Public Overridable Function GetDKFromCacheBySname(_sname As String) As clsDataKonfig
        Dim cdk As clsDataKonfig = Nothing
        ' TryGetValue gives existence and value in one lookup. A Nothing name returns Nothing
        ' before the dictionary is touched.
        If _sname Is Nothing OrElse Not NewDKCacheDictionary.TryGetValue(_sname, cdk) Then Return Nothing
        Return cdk
    End Function

    ''' <summary>
    ''' The value before the last one of the named data point, or Nothing when it is not cached.
    ''' </summary>
    Default Public Overridable ReadOnly Property DKBeforeLastValue(_sName As String) As Object
        Get
            ' This is the class's default property, so cache("name") gives the named point's
            ' BeforeLastValue. A point that is not cached gives Nothing through the ?. operator.
            Return GetDKFromCacheBySname(_sName)?.BeforeLastValue
        End Get
    End Property

    ''' <summary>
    ''' Copies the data point properties (those marked clsAttDKPropType) of source onto target, so
    ''' that references to target see the host's new settings. Values are not touched.
    ''' </summary>
    Public Sub OverrideDKProperties(target As clsDataKonfig, source As clsDataKonfig)
        ' If either argument is Nothing, the call does nothing.
        If target Is Nothing OrElse source Is Nothing Then Return
        ' GetProperties is called again on every call and returns the public instance properties.
        For Each prop In GetType(clsDataKonfig).GetProperties()
            ' A property is copied only if it carries clsAttDKPropType, has a setter and is not
            ' excluded by ShouldSkipDuringReflection. All other properties of target keep their
            ' values.
            If Not Attribute.IsDefined(prop, GetType(clsAttDKPropType)) OrElse Not prop.CanWrite OrElse ShouldSkipDuringReflection(prop) Then Continue For
            ' Values are assigned as they are. For reference-typed properties, target and source
            ' then point to the same object.
            prop.SetValue(target, prop.GetValue(source))
        Next
    End Sub

    ''' <summary>
    ''' Sorts the cached schemas, macros, templates and users by name.
    ''' </summary>
    Public Sub OrderCache()
        ' All four collections sort with StringComparer.OrdinalIgnoreCase. Under that comparer a
        ' Nothing name sorts before any text. OrderBy is stable, so items whose names differ only
        ' in case keep their relative order.
        SortBy(CachedSchemaXAML, Function(x) x.sName)
        SortBy(CachedMacros, Function(x) x.sName)
        SortBy(CachedMacroVorlagen, Function(x) x.sName)
        SortBy(CachedUser, Function(x) x.Benutzername)
    End Sub

    ''' <summary>
    ''' The method sorts without clearing the collection. First it computes the sorted order. Then,
    ''' for each position i, it moves the item that belongs there from its current index. Positions
    ''' below i are already final, so each Move places one item. Example: [c,a,b] sorts to [a,b,c].
    ''' At i=0, a is at 1, and Move(1,0) gives [a,c,b]. At i=1, b is at 2, and Move(2,1) gives
    ''' [a,b,c]. At i=2, c is already in place, so nothing moves.
    ''' </summary>
    Private Shared Sub SortBy(Of T)(collection As ObservableCollection(Of T), key As Func(Of T, String))
        Dim sorted = collection.OrderBy(key, StringComparer.OrdinalIgnoreCase).ToList()
        For i As Integer = 0 To sorted.Count - 1
            ' IndexOf searches the whole list on every step, so the cost grows with the square of
            ' the count.
            Dim oldIndex = collection.IndexOf(sorted(i))
            If oldIndex <> i Then collection.Move(oldIndex, i)
        Next
    End Sub

    ''' <summary>
    ''' Modules built on this cache; each adds itself when it is constructed.
    ''' </summary>
    Public Property CreatedModules As New ConcurrentBag(Of SiMonModuleBase)

    ''' <summary>
    ''' This does nothing in the base class. A deriving cache overrides it to look up the system
    ''' data points in the fields above.
    ''' </summary>
    Public Overridable Sub StartupFunction()
    End Sub
#End Region

#Region "Logs"
    ''' <summary>
    ''' This lock guards HostLogs in AddHostLogMessage and ClearHostLogMessages. It is Protected, so
    ''' overrides can take the same lock.
    ''' </summary>
    Protected ReadOnly _HostLogLock As New Object

    Public Property HostLogs As New ObservableCollection(Of clsHostLogMessage)
    ''' <summary>
    ''' BackgroundLogs is not guarded by _HostLogLock; it is only cleared here.
    ''' </summary>
    Public Property BackgroundLogs As New ObservableCollection(Of clsDateString)

    ''' <summary>
    ''' Most host log entries kept; 0 or less keeps all.
    ''' </summary>
    Public Property HostLogLimit As Integer = 1000

    ''' <summary>
    ''' Adds the message and drops the oldest entries beyond HostLogLimit.
    ''' </summary>
    Public Overridable Sub AddHostLogMessage(logMessage As String, Optional timestamp As DateTime? = Nothing)
        ' Holding the lock makes the add and the trim one step with respect to the other locked
        ' calls, so two adders cannot interleave their trimming.
        SyncLock _HostLogLock
            ' A timestamp of Nothing is passed through unchanged to clsHostLogMessage.
            HostLogs.Add(New clsHostLogMessage(logMessage, timestamp, ""))
            ' The loop trims to the limit that is in force at this moment. Example: the limit is
            ' lowered from 1000 to 10 while the list holds 1000 entries. The next add makes 1001
            ' entries and then removes 991 of them. With a limit of 0 or less the loop never runs
            ' and the list grows without bound.
            While HostLogLimit > 0 AndAlso HostLogs.Count > HostLogLimit
                ' Add appends at the end, so index 0 is always the oldest entry. Each RemoveAt
                ' raises its own collection change.
                HostLogs.RemoveAt(0)
            End While
        End SyncLock
    End Sub

    Public Overridable Sub ClearHostLogMessages()
        ' Clearing takes the same lock, so it cannot run in the middle of an add and its trim.
        SyncLock _HostLogLock
            HostLogs.Clear()
        End SyncLock
    End Sub

    Public Sub ClearBackgroundLogMessage()
        ' This clear runs without a lock.
        BackgroundLogs.Clear()
    End Sub

    ''' <summary>
    ''' Writes a message to the logging data point; the base cache has none.
    ''' </summary>
    Public Overridable Sub TryDKLog(LogMessage As String)
    End Sub

    ''' <summary>
    ''' Records a user action in the host log.
    ''' </summary>
    Public Overridable Sub DoActivityLog(_Wert As String, Optional _CustomDate As String = "")
        ' Date.TryParse uses the current culture. Text that does not parse leaves customDate
        ' unused, and the message gets no timestamp.
        Dim customDate As Date
        ' The CType to Date? is needed. Without it, If would infer the type Date, and Nothing
        ' would become the default date (01/01/0001) instead of "no timestamp".
        AddHostLogMessage(_Wert, If(Date.TryParse(_CustomDate, customDate), customDate, CType(Nothing, Date?)))
    End Sub

    Public Overridable Sub DoActivityLogDKChange(_DKName As String, _fromValue As String, _toValue As String, Optional _CustomDate As String = "")
        ' Example: "Temp", "20", "21" logs "Dp: Temp 20 -> 21". The message goes through the
        ' overridable DoActivityLog, so an override of that method also handles these entries.
        DoActivityLog("Dp: " & _DKName & " " & _fromValue & " -> " & _toValue, _CustomDate)
    End Sub
#End Region

#Region "INotifyPropertyChanged"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' When called from inside a property, CallerMemberName fills in that property's name, so
    ''' callers need not pass it.
    ''' </summary>
    Protected Sub OnPropertyChanged(<Runtime.CompilerServices.CallerMemberName> Optional propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

#Region "Host functions"
    ''' <summary>
    ''' The helper returns the exception instead of throwing it, so each stub writes Throw
    ''' HostOnly(). Each call makes a new exception whose stack trace starts at that stub.
    ''' </summary>
    Private Shared Function HostOnly() As NotSupportedException
        Return New NotSupportedException("Runs on the SiMon host only.")
    End Function

    Public Overridable Sub CheckImageCreation()
        Throw HostOnly()
    End Sub
    Public Overridable Sub InitDatenImport(DirPath As String, Optional DontEncrypt As Boolean = False)
        Throw HostOnly()
    End Sub
    Public Overridable Sub StartImport(dirPath As String, dontEncrypt As Boolean, decryptPassword As String, Optional progress As IProgress(Of String) = Nothing, Optional tableName As String = "", Optional threadContext As Threading.SynchronizationContext = Nothing)
        Throw HostOnly()
    End Sub
    ''' <summary>
    ''' Both the getter and the setter throw, and every optional argument is ignored here. An
    ''' override must repeat the full parameter list with the same defaults.
    ''' </summary>
    Public Overridable Property MacroWert(_sName As String, Optional CreateDK As Boolean = True, Optional asTemp As Boolean = True, Optional history As Boolean = True, Optional timePeriod As Integer = 0, Optional valuetyp As Integer = clsDataKonfig.DataKonfigTyp._Numeric, Optional einheit As String = "", Optional basicValue As String = "", Optional maxValue As Double = 0, Optional minValue As Double = 0, Optional valueChangeRange As Double = 0, Optional valueChangeTimeRange As Long = 0, Optional onlyOnChange As Boolean = True, Optional MaxHistoryCount As Long = 0, Optional bez As String = "", Optional dezimalen As Integer = 0, Optional ViewerDK As Boolean = False, Optional [ReadOnly] As Boolean = False, Optional WriteLastValue As Boolean = True, Optional Revisionssicher As Integer = 0, Optional IsConfigDK As Boolean = False) As Object
        Get
            Throw HostOnly()
        End Get
        Set(value As Object)
            Throw HostOnly()
        End Set
    End Property
    Public Overridable Property RegelWert(_sName As String, Optional CreateDK As Boolean = True, Optional asTemp As Boolean = True, Optional history As Boolean = True, Optional timePeriod As Integer = 0, Optional valuetyp As Integer = clsDataKonfig.DataKonfigTyp._Numeric, Optional einheit As String = "", Optional basicValue As String = "", Optional maxValue As Double = 0, Optional minValue As Double = 0, Optional valueChangeRange As Double = 0, Optional valueChangeTimeRange As Long = 0, Optional onlyOnChange As Boolean = True, Optional MaxHistoryCount As Long = 0, Optional bez As String = "", Optional dezimalen As Integer = 0) As Object
        Get
            Throw HostOnly()
        End Get
        Set(value As Object)
            Throw HostOnly()
        End Set
    End Property
    ''' <summary>
    ''' This overload takes the data point object instead of its name. It throws independently, so
    ''' overriding the other MacroWert overloads does not make this one work.
    ''' </summary>
    Public Overridable Property MacroWert(_inputDK As clsDataKonfig) As Object
        Get
            Throw HostOnly()
        End Get
        Set(value As Object)
            Throw HostOnly()
        End Set
    End Property
    Public Overridable Function MeldungTextReplace(meldungsText As String) As String
        Throw HostOnly()
    End Function
    Public Overridable Function Wert(sName As String) As Object
        Throw HostOnly()
    End Function
    Public Overridable Sub MacroWetter(sName As String, longitude As String, latitude As String)
        Throw HostOnly()
    End Sub
    Public Overridable Sub ErrorLogForMacros(myEx As Exception)
        Throw HostOnly()
    End Sub
    Public Overridable Sub LogMacro(myS As String)
        Throw HostOnly()
    End Sub
    Public Overridable Sub UDPSend(stringToSend As String, targetport As Integer, targetIP As String, Optional LocalIP As String = "255.255.255.255", Optional Crypt As Integer = 0, Optional SourcePort As Integer = 0)
        Throw HostOnly()
    End Sub
    Public Overridable Sub UDPSend(stringToSend As String, targetip As String, sname As String)
        Throw HostOnly()
    End Sub
    Public Overridable Sub UPDEmfaengerAnlegen(sname As String, ip As String, port As Integer, Optional refnames As String = "", Optional aktiv As Integer = 1, Optional crypt As Integer = 0)
        Throw HostOnly()
    End Sub
    Public Overridable Sub SendMacroMail(bodyText As String, [to] As String, Optional subject As String = "Kein Betreff")
        Throw HostOnly()
    End Sub
    ''' <summary>
    ''' The German and English sun functions are separate stubs; neither forwards to the other. A
    ''' deriving cache must override each name that macros can call, or the other one still throws.
    ''' </summary>
    Public Overridable Function Sonnenaufgang(day As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Date
        Throw HostOnly()
    End Function
    Public Overridable Function Sunrise(day As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Date
        Throw HostOnly()
    End Function
    Public Overridable Function Sonnenuntergang(day As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Date
        Throw HostOnly()
    End Function
    Public Overridable Function Sunset(day As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Date
        Throw HostOnly()
    End Function
    Public Overridable Function Mittagszeit(day As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Date
        Throw HostOnly()
    End Function
    Public Overridable Function Noon(day As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Date
        Throw HostOnly()
    End Function
    Public Overridable Function Sonnenhoehe(time As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Double
        Throw HostOnly()
    End Function
    Public Overridable Function SunHeight(time As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Double
        Throw HostOnly()
    End Function
    Public Overridable Function Sonnenrichtung(time As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Double
        Throw HostOnly()
    End Function
    Public Overridable Function SunDirection(time As Date, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Double
        Throw HostOnly()
    End Function
    ''' <summary>
    ''' The default values of von and bis are Nothing, which for Date parameters is the default
    ''' date.
    ''' </summary>
    Public Overridable Sub ErzeugeLastgang(lastgangSName As String, refSName As String, Optional bez As String = "", Optional mode As clsLastgang.CalculationMode = clsLastgang.CalculationMode.interval, Optional von As Date = Nothing, Optional bis As Date = Nothing, Optional autocalc As Integer = 0)
        Throw HostOnly()
    End Sub
    Public Overridable Sub BerechneLastgang(lastgangSName As String)
        Throw HostOnly()
    End Sub
    Public Overridable Function LastgangWert(lastgangSName As String, abfrageDatum As Date) As Double
        Throw HostOnly()
    End Function
    Public Overridable Sub ErstelleDiagramm(lastgangSName As String, diagrammDKSName As String)
        Throw HostOnly()
    End Sub
    Public Overridable Function GetFormelErg(_sname As String) As Object
        Throw HostOnly()
    End Function
    Public Overridable Function DBWHTTPRequest(_uri As String, Optional _method As String = "GET", Optional _header As List(Of (key As String, value As String)) = Nothing, Optional _stream As Byte() = Nothing, Optional _contentType As String = "application/x-www-form-urlencoded") As String
        Throw HostOnly()
    End Function
    Public Overridable Function DBWgetFullInitInfo() As clsIniOutput
        Throw HostOnly()
    End Function
    Public Overridable Sub LogErrorForRegeln(myex As Exception)
        Throw HostOnly()
    End Sub
    Public Overridable Sub DBWSQLDeleteAllFromTable(tablename As String, Optional ConnType As DBConnectionType = DBConnectionType.normal)
        Throw HostOnly()
    End Sub
    ''' <summary>
    ''' The command comes back through the ByRef parameter, so the caller holds both reader and
    ''' command. Each must later be given to the matching DBWReleaseDBObject overload.
    ''' </summary>
    Public Overridable Function DBWSQLExecuteReader(_statement As String, ByRef commandobj As DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.normal) As DbDataReader
        Throw HostOnly()
    End Function
    Public Overridable Function DBWSQLExecuteNonQuery(_statement As String, Optional ConnType As DBConnectionType = DBConnectionType.normal, Optional SQLParameters As List(Of DbParameter) = Nothing) As Integer
        Throw HostOnly()
    End Function
    Public Overridable Function DBWSQLExecuteNonQuery(ByRef commandobj As DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.normal) As Integer
        Throw HostOnly()
    End Function
    Public Overridable Function DBWSQLExecuteScalar(_statement As String, Optional ConnType As DBConnectionType = DBConnectionType.normal, Optional SQLParameters As List(Of DbParameter) = Nothing) As Integer
        Throw HostOnly()
    End Function
    Public Overridable Function DBWSQLExecuteScalar(ByRef commandobj As DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.normal) As Integer
        Throw HostOnly()
    End Function
    Public Overridable Function DBWGetDBCommand() As DbCommand
        Throw HostOnly()
    End Function
    ''' <summary>
    ''' The three DBWReleaseDBObject overloads have the same ByRef signatures as the delegates in
    ''' DelegateReleaseDBObject. That lets clsDBCommandHolder be given them as its release
    ''' functions.
    ''' </summary>
    Public Overridable Sub DBWReleaseDBObject(ByRef someConnection As DbConnection)
        Throw HostOnly()
    End Sub
    Public Overridable Sub DBWReleaseDBObject(ByRef someCommand As DbCommand)
        Throw HostOnly()
    End Sub
    Public Overridable Sub DBWReleaseDBObject(ByRef someReader As DbDataReader)
        Throw HostOnly()
    End Sub
    Public Overridable Function DBWDKSetProperty(ByRef dkobj As clsDataKonfig, ByRef ChangeDict As Dictionary(Of clsDataKonfig.enumDKProperties, Object)) As Integer
        Throw HostOnly()
    End Function
    Public Overridable Function DBWSendOneSignalNotification(Headers As Dictionary(Of String, String), Contents As Dictionary(Of String, String), Optional Tags As List(Of String) = Nothing, Optional Users As List(Of String) = Nothing, Optional Segments As List(Of String) = Nothing) As Boolean
        Throw HostOnly()
    End Function
    Public Overridable Sub DBWCancelMacros()
        Throw HostOnly()
    End Sub
    Public Overridable Sub DBWCancelSingleMacro(sName As String)
        Throw HostOnly()
    End Sub
    Public Overridable Function ReturnExportFirstOrDefault(sName As String) As clsExport
        Throw HostOnly()
    End Function
    Public Overridable Sub DoExport(export As clsExport)
        Throw HostOnly()
    End Sub
    Public Overridable Function DBWFTPStream(_uri As String, _user As String, _pass As String) As IO.Stream
        Throw HostOnly()
    End Function
    ''' <summary>
    ''' There are four register overloads and four deregister overloads, covering each mix of name
    ''' and object for the data point and the macro. Each one throws on its own here.
    ''' </summary>
    Public Overridable Function DBWregisterMacroTrigger(dk As String, macro As String, Optional skipIfRegistered As Boolean = True) As Boolean
        Throw HostOnly()
    End Function
    Public Overridable Function DBWregisterMacroTrigger(dk As clsDataKonfig, macro As clsMacro, Optional skipIfRegistered As Boolean = True) As Boolean
        Throw HostOnly()
    End Function
    Public Overridable Function DBWregisterMacroTrigger(dk As clsDataKonfig, macro As String, Optional skipIfRegistered As Boolean = True) As Boolean
        Throw HostOnly()
    End Function
    Public Overridable Function DBWregisterMacroTrigger(dk As String, macro As clsMacro, Optional skipIfRegistered As Boolean = True) As Boolean
        Throw HostOnly()
    End Function
    Public Overridable Function DBWderegisterMacroTrigger(dk As clsDataKonfig, macro As clsMacro) As Boolean
        Throw HostOnly()
    End Function
    Public Overridable Function DBWderegisterMacroTrigger(dk As String, macro As clsMacro) As Boolean
        Throw HostOnly()
    End Function
    Public Overridable Function DBWderegisterMacroTrigger(dk As clsDataKonfig, macro As String) As Boolean
        Throw HostOnly()
    End Function
    Public Overridable Function DBWderegisterMacroTrigger(dk As String, macro As String) As Boolean
        Throw HostOnly()
    End Function
    Public Overridable Function DBWUpdateOrCreateSiMonUser(UserObj As clsUser, Optional UserPass As String = "") As strctDBWResult
        Throw HostOnly()
    End Function
    Public Overridable Function DBWVerifyUser(username As String, userpass As String) As Boolean
        Throw HostOnly()
    End Function
    Public Overridable Function DBWGetDBParameter(paramName As String, paramValue As Object) As DbParameter
        Throw HostOnly()
    End Function
    ''' <summary>
    ''' PushTarget is a Flags enum, so several receivers can be combined with Or in one value.
    ''' </summary>
    Public Overridable Function DBWSendPushNotification(header As String, content As String, targets As PushTarget) As Boolean
        Throw HostOnly()
    End Function
    ''' <summary>
    ''' This setting is read through the host's database wrapper; the base cache has no access to it
    ''' and throws.
    ''' </summary>
    Public Overridable Function DBWGetXNSystemValue(input As XNSystemValue) As String
        Throw HostOnly()
    End Function
    Public Overridable Function DBWFTPUpload(_uri As String, _user As String, _pass As String, _remotepath As String, _data As Byte()) As Boolean
        Throw HostOnly()
    End Function
    Public Overridable Function DBWFTPUpload(_uri As String, _user As String, _pass As String, _remotepath As String, _localfile As String) As Boolean
        Throw HostOnly()
    End Function
#End Region

End Class
