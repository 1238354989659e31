' Defines the host's data holders: log entries that carry either a text or an exception, websocket
' connector settings with their read and write mappings, startup settings with a reflection-based
' text printer, a status change payload, and an ini wrapper that checks database connection
' fields. The connector and its read/write items raise PropertyChanged from every property setter,
' so bound views see each edit. The connector's change tracking compares instances through
' ShallowCompareHelper. GetPrintableString reads PrintSettings attributes on HostStartupSettings
' to skip or relabel properties and joins the rest into one line.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Text.Json
Imports System.Xml.Serialization
Imports SQLite

#Region "DB Classes"

''' <summary>
''' An immutable log entry built from either a plain message or an exception, with a timestamp
''' supplied by the caller.
''' </summary>
Public Class HostLoggingItem

    ''' <summary>
    ''' Message constructor. Error stays Nothing, so an entry flagged as an error here still shows
    ''' its Message text.
    ''' </summary>
    Sub New(system As String, message As String, timestamp As DateTime, Optional isError As Boolean = False)
        _System = system
        _Message = message
        _Timestamp = timestamp
        _IsError = isError
    End Sub

    ''' <summary>
    ''' Exception constructor. Message keeps its empty initializer and IsError is forced to True, so
    ''' DisplayMessage shows the exception text.
    ''' </summary>
    Sub New(system As String, exception As Exception, timestamp As DateTime)
        _System = system
        _Error = exception
        _Timestamp = timestamp
        _IsError = True
    End Sub

    Public ReadOnly Property System As String
    Public ReadOnly Property Message As String = ""
    Public ReadOnly Property [Error] As Exception
    ''' <summary>
    ''' Non-error entries and error entries without an exception return Message. Only an entry
    ''' holding an exception returns Exception.ToString, which includes the type, message and stack
    ''' trace.
    ''' </summary>
    Public ReadOnly Property DisplayMessage As String
        Get
            If Not IsError Then
                Return Message
            End If

            If [Error] Is Nothing Then
                Return Message
            End If

            Return [Error].ToString()
        End Get
    End Property
    Public ReadOnly Property IsError As Boolean
    Public ReadOnly Property Timestamp As DateTime

End Class


#End Region

Public Class clsHostLogMessage
    Public Sub New(message As String, Optional timestamp As DateTime? = Nothing, Optional prefix As String = "")
        _Message = message
        ' Omitting the timestamp stamps the entry with the local time at construction.
        _Timestamp = If(timestamp, DateTime.Now)
        _Prefix = prefix
    End Sub

    Public ReadOnly Property Message As String
    Public ReadOnly Property Timestamp As DateTime
    Public ReadOnly Property Prefix As String = ""
End Class

#Region "WebSocket Classes"

''' <summary>
''' Editable settings for one websocket connector, with Reads and Writes lists of name mappings. It
''' implements IDevOpsChangeable so sName serves as its identifier for saving and comparing.
''' </summary>
Public Class clsHostWebsocketConnector
    Implements INotifyPropertyChanged, IDevOpsChangeable(Of clsHostWebsocketConnector)

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' CallerMemberName fills in the calling property's name, so each setter calls this without an
    ''' argument. RaiseEvent does nothing when no handler is attached.
    ''' </summary>
    Private Sub NotifyPropertyChanged(<CallerMemberName> Optional ByVal info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Public Property ID As Long
        Get
            Return _ID
        End Get
        Set(value As Long)
            _ID = value
            NotifyPropertyChanged()
        End Set
    End Property
    Dim _ID As Long

    <ShallowEqualProperty(True, False)>
    Public Property sName As String
        Get
            Return _sName
        End Get
        Set(value As String)
            _sName = value
            NotifyPropertyChanged()
        End Set
    End Property
    Dim _sName As String

    <ShallowEqualProperty(True, False)>
    Public Property Target As String
        Get
            Return _Target
        End Get
        Set(value As String)
            _Target = value
            NotifyPropertyChanged()
        End Set
    End Property
    Dim _Target As String

    <ShallowEqualProperty(True, False)>
    Public Property IsRemoteConnection As Boolean
        Get
            Return _IsRemoteConnection
        End Get
        Set(value As Boolean)
            _IsRemoteConnection = value
            NotifyPropertyChanged()
        End Set
    End Property
    Dim _IsRemoteConnection As Boolean

    <ShallowEqualProperty(True, False)>
    Public Property Active As Boolean
        Get
            Return _Active
        End Get
        Set(value As Boolean)
            _Active = value
            NotifyPropertyChanged()
        End Set
    End Property
    Dim _Active As Boolean

    <ShallowEqualProperty(True, False)>
    Public Property Port As Integer
        Get
            Return _Port
        End Get
        Set(value As Integer)
            _Port = value
            NotifyPropertyChanged()
        End Set
    End Property
    Dim _Port As Integer

    <ShallowEqualProperty(True, False)>
    Public Property Channel As String
        Get
            Return _Channel
        End Get
        Set(value As String)
            _Channel = value
            NotifyPropertyChanged()
        End Set
    End Property
    Dim _Channel As String

    <ShallowEqualProperty(True, False)>
    Public Property Network As String
        Get
            Return _Network
        End Get
        Set(value As String)
            _Network = value
            NotifyPropertyChanged()
        End Set
    End Property
    Dim _Network As String

    <ShallowEqualProperty(True, False)>
    Public Property ForceRouter As Boolean
        Get
            Return _ForceRouter
        End Get
        Set(value As Boolean)
            _ForceRouter = value
            NotifyPropertyChanged()
        End Set
    End Property
    Dim _ForceRouter As Boolean

    <ShallowEqualProperty(True, False)>
    Public Property Reads As ObservableCollection(Of clsHostWebsocketRead)
        Get
            Return _Reads
        End Get
        Set(value As ObservableCollection(Of clsHostWebsocketRead))
            ' Replacing the whole collection raises PropertyChanged for Reads. Adding or removing
            ' items raises only the collection's own CollectionChanged.
            _Reads = value
            NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Starts as an empty collection, but the setter accepts Nothing, which IsReadAny and IsReadAll
    ''' guard against.
    ''' </summary>
    Dim _Reads As New ObservableCollection(Of clsHostWebsocketRead)

    <ShallowEqualProperty(True, False)>
    Public Property Writes As ObservableCollection(Of clsHostWebsocketWrite)
        Get
            Return _Writes
        End Get
        Set(value As ObservableCollection(Of clsHostWebsocketWrite))
            _Writes = value
            NotifyPropertyChanged()
        End Set
    End Property

    Dim _Writes As New ObservableCollection(Of clsHostWebsocketWrite)

    ''' <summary>
    ''' A mapping whose source name and new name both equal this value stands for all entries.
    ''' </summary>
    Const WildcardCharacter As String = "*"

    ''' <summary>
    ''' Returns True only if an active read has "*" as both refDKSName and DKNewName. Calling
    ''' IsReadAny first also returns False when Reads is Nothing. For example, reads
    ''' ("*","*",inactive) and ("A","B",active) give False.
    ''' </summary>
    Public Function IsReadAll() As Boolean
        If Not IsReadAny() Then Return False
        Return Reads.FirstOrDefault(Function(x) x.refDKSName = WildcardCharacter AndAlso x.DKNewName = WildcardCharacter AndAlso x.Active) IsNot Nothing
    End Function

    ''' <summary>
    ''' Same rule as IsReadAll, applied to Writes.
    ''' </summary>
    Public Function IsWriteAll() As Boolean
        If Not IsWriteAny() Then Return False
        Return Writes.FirstOrDefault(Function(x) x.refDKSName = WildcardCharacter AndAlso x.DKNewName = WildcardCharacter AndAlso x.Active) IsNot Nothing
    End Function

    ''' <summary>
    ''' Nothing, an empty list, or a list with only inactive entries all give False.
    ''' </summary>
    Public Function IsReadAny() As Boolean
        If Reads Is Nothing Then Return False
        If Not Reads.Where(Function(x) x.Active).Any() Then Return False
        Return True
    End Function

    Public Function IsWriteAny() As Boolean
        If Writes Is Nothing Then Return False
        If Not Writes.Where(Function(x) x.Active).Any() Then Return False
        Return True
    End Function

    ''' <summary>
    ''' The identifier is sName, so two connectors with the same name share an identifier, and an
    ''' unnamed connector returns Nothing.
    ''' </summary>
    Public Function GetIdentifier() As String Implements IDevOpsChangeable(Of clsHostWebsocketConnector).GetIdentifier
        Return sName
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable(Of clsHostWebsocketConnector).SetIdentifier
        ' A missing or empty argument list leaves the name unchanged. Only the first value is
        ' used, and assigning it through sName raises PropertyChanged.
        If identifierValues Is Nothing OrElse identifierValues.Length = 0 Then Return
        sName = identifierValues(0)
    End Sub

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable(Of clsHostWebsocketConnector).GetDevOpsSaveType
        Return DevOpsSaveType.HostWebSocketConnector
    End Function

    ''' <summary>
    ''' Returns either the True marker or an UnequalPropertyValueInfo from the helper.
    ''' </summary>
    Public Function ShallowEquals(other As clsHostWebsocketConnector) As OneOf.OneOf(Of OneOf.Types.[True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsHostWebsocketConnector).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

End Class

''' <summary>
''' Adds nothing to the base class. The separate type keeps read and write mappings apart in the
''' connector's two collections.
''' </summary>
Public Class clsHostWebsocketRead
    Inherits clsHostWebsocketReadWriteBase

End Class

''' <summary>
''' One mapping entry: refDKSName is the source name, DKNewName the name to use, and Active decides
''' whether IsReadAny, IsWriteAny and the wildcard checks see it.
''' </summary>
Public MustInherit Class clsHostWebsocketReadWriteBase
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub NotifyPropertyChanged(<CallerMemberName> Optional ByVal info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Public Property ID As Long
        Get
            Return _ID
        End Get
        Set(value As Long)
            _ID = value
            NotifyPropertyChanged()
        End Set
    End Property
    Dim _ID As Long

    Public Property refHost As String
        Get
            Return _refHost
        End Get
        Set(value As String)
            _refHost = value
            NotifyPropertyChanged()
        End Set
    End Property
    Dim _refHost As String

    Public Property refDKSName As String
        Get
            Return _refDKSName
        End Get
        Set(value As String)
            _refDKSName = value
            NotifyPropertyChanged()
        End Set
    End Property
    Dim _refDKSName As String

    Public Property DKNewName As String
        Get
            Return _DKNewName
        End Get
        Set(value As String)
            _DKNewName = value
            NotifyPropertyChanged()
        End Set
    End Property
    Dim _DKNewName As String

    Public Property Active As Boolean
        Get
            Return _Active
        End Get
        Set(value As Boolean)
            _Active = value
            NotifyPropertyChanged()
        End Set
    End Property
    Dim _Active As Boolean

    ''' <summary>
    ''' A public field rather than a property, so assigning it raises no PropertyChanged. XmlIgnore
    ''' keeps it out of XML serialization.
    ''' </summary>
    <XmlIgnore>
    Public RefDK As clsDataKonfig = Nothing

End Class

Public Class clsHostWebsocketWrite
    Inherits clsHostWebsocketReadWriteBase

End Class

#End Region


''' <summary>
''' Startup options stored as a SQLite row. ID is the auto-increment key, is left out of JSON and
''' XML, and is never printed.
''' </summary>
Public Class HostStartupSettings
    <PrimaryKey, AutoIncrement, Newtonsoft.Json.JsonIgnore, XmlIgnore, PrintSettings(True)>
    Property ID As Integer

    ''' <summary>
    ''' Printed with the label "Debug". Because it is a Long, it always appears, for example "Debug:
    ''' 0", since "0" is not blank.
    ''' </summary>
    <PrintSettings(PrintExpression:="Debug")>
    Property GlobalDebugMode As Long

    ''' <summary>
    ''' Empty defaults make GetPrintableString skip these until they are given non-blank values.
    ''' </summary>
    Public Property WebIP As String = String.Empty
    Public Property WebPort As String = String.Empty
    Public Property BindingIPs As String = String.Empty
    Public Property DBCleaner As String = String.Empty

    ''' <summary>
    ''' LocalIni and EnableLoggingCallbacks are never printed. The other Boolean flags appear by
    ''' name only when True.
    ''' </summary>
    <PrintSettings(True)>
    Property LocalIni As Boolean
    Property Silent As Boolean
    Property NoHistory As Boolean
    Property CallVS As Boolean
    Property IgnoreDBMismatch As Boolean
    <PrintSettings(True)>
    Property EnableLoggingCallbacks As Boolean
End Class

''' <summary>
''' Ignore drops a property from the printout. A non-blank PrintExpression replaces the property
''' name as its label.
''' </summary>
Public Class PrintSettingsAttribute
    Inherits Attribute

    Sub New(Optional ignore As Boolean = False, Optional printExpression As String = "")
        Me.Ignore = ignore
        Me.PrintExpression = printExpression
    End Sub

    Public Property Ignore As Boolean = False
    Public Property PrintExpression As String = String.Empty
End Class

Public Module HostStartupSettingsExtensions

    <Extension()>
    Public Function GetPrintableString(settings As HostStartupSettings) As String
        Dim result = New StringBuilder()

        For Each cProp In settings.GetType().GetProperties()
            Dim printSettingsAttribute As PrintSettingsAttribute = cProp.GetCustomAttribute(Of PrintSettingsAttribute)()
            Dim hasPrintSettingsAttribute As Boolean = printSettingsAttribute IsNot Nothing

            If hasPrintSettingsAttribute AndAlso printSettingsAttribute.Ignore Then
                Continue For
            End If

            Dim propertyNameToZeichnen As String = cProp.Name

            If hasPrintSettingsAttribute AndAlso Not String.IsNullOrWhiteSpace(printSettingsAttribute.PrintExpression) Then
                propertyNameToZeichnen = printSettingsAttribute.PrintExpression
            End If

            If cProp.PropertyType = GetType(Boolean) Then
                ' The property type was checked just above, so the value converts to Boolean
                ' directly.
                If CType(cProp.GetValue(settings), Boolean) Then
                    AppendWithSeparator(result, propertyNameToZeichnen, ", ")
                End If

                Continue For
            End If

            Dim wert As Object = cProp.GetValue(settings)

            ' An unset string property is Nothing and is skipped here. A whitespace value is
            ' skipped below without printing its label.
            If wert Is Nothing Then
                Continue For
            End If

            Dim printableWert As String = wert.ToString()

            If Not String.IsNullOrWhiteSpace(printableWert) Then
                ' The inner call adds the label, preceded by ", " unless it is the first item. The
                ' builder is then non-empty, so the outer call always puts ": " before the value.
                AppendWithSeparator(AppendWithSeparator(result, propertyNameToZeichnen, ", "), printableWert, ": ")
            End If
        Next

        Return result.ToString()
    End Function

    <Extension()>
    Public Function AppendWithSeparator(builder As StringBuilder, text As String, Optional separator As String = ", ") As StringBuilder
        If builder.Length > 0 Then
            builder.Append(separator)
        End If

        builder.Append(text)

        Return builder
    End Function
End Module

''' <summary>
''' Carries the previous and new HostInstanceStatus. Both are read-only after construction.
''' </summary>
Public Class HostStatusChangedEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Konstruktor.
    ''' </summary>
    ''' <param name="oldStatus">Alter Status.</param>
    ''' <param name="newStatus">Neuer Status.</param>
    Public Sub New(ByVal oldStatus As HostInstanceStatus, ByVal newStatus As HostInstanceStatus)
        Me._OldStatus = oldStatus
        Me._NewStatus = newStatus
    End Sub

    ''' <summary>Property OldStatus: Vorheriger Status.</summary>
    Public ReadOnly Property OldStatus As HostInstanceStatus
        Get
            Return Me._OldStatus
        End Get
    End Property
    Private ReadOnly _OldStatus As HostInstanceStatus

    ''' <summary>Property NewStatus: Neuer Status.</summary>
    Public ReadOnly Property NewStatus As HostInstanceStatus
        Get
            Return Me._NewStatus
        End Get
    End Property
    Private ReadOnly _NewStatus As HostInstanceStatus

End Class

<Serializable>
Public Class clsIniOutput
    Public Sub New()
        MyBase.New
    End Sub

    ''' <summary>
    ''' Replaces the default empty GLOBAL section with the given data.
    ''' </summary>
    Public Sub New(data As clsIniOutputData)
        MyBase.New
        [GLOBAL] = data
    End Sub


    ''' <summary>
    ''' Starts as a new instance, so IsValidInit can read GLOBAL without a null check unless it is
    ''' later set to Nothing.
    ''' </summary>
    <IniOutputDataHolder()>
    Public Property [GLOBAL] As New clsIniOutputData
    ''' <summary>
    ''' This and the other JsonIgnore properties are left out of Newtonsoft JSON output and are not
    ''' filled from it.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public Property CryptPW As Security.SecureString = ConvertToSecureString("<CRYPT_PASSWORD>")

    <Newtonsoft.Json.JsonIgnore>
    Public Property IgnoreVersionMismatch As Boolean
    <Newtonsoft.Json.JsonIgnore>
    Public Property OriginFilePath As String
    <Newtonsoft.Json.JsonIgnore>
    Public Property OriginType As IniFileOrigin

    ''' <summary>
    ''' True only when the server, database name, user and password are non-blank for both the C and
    ''' the H connections, and DBType is not unknown. A missing field in either set gives False.
    ''' </summary>
    Public Function IsValidInit() As Boolean
        Dim res As Boolean = False
        Try
            If Not String.IsNullOrWhiteSpace([GLOBAL].DBServerC) AndAlso
            Not String.IsNullOrWhiteSpace([GLOBAL].DBNameC) AndAlso
            Not String.IsNullOrWhiteSpace([GLOBAL].DBUserC) AndAlso
            Not String.IsNullOrWhiteSpace([GLOBAL].DBPassC) AndAlso
            Not String.IsNullOrWhiteSpace([GLOBAL].DBServerH) AndAlso
            Not String.IsNullOrWhiteSpace([GLOBAL].DBNameH) AndAlso
            Not String.IsNullOrWhiteSpace([GLOBAL].DBUserH) AndAlso
            Not String.IsNullOrWhiteSpace([GLOBAL].DBPassH) AndAlso
            Not [GLOBAL].DBType = enumDBType.unknown Then res = True
        Catch ex As Exception
            ' Any exception, for example from GLOBAL being Nothing, is logged and the method
            ' returns False.
            LogError(ex, True)
            res = False
        End Try
        Return res
    End Function

End Class
