' Holds one configured data point: its descriptive settings, a current value kept in a separate
' field per value type, the value before it, its update timestamp, and statistics over a bounded
' stack of recent values. A write through any typed lastvalue* setter moves the old value into the
' matching before-field and recomputes course as +1, 0 or -1. With notify True it also restarts or
' stops the fallback timer when fallback is armed, raises PropertyChanged and ValueChanged, and
' re-announces the four string and double wrapper views. Writing lastvalueupdate afterwards pushes
' the current LastValue text onto StackedLastValues, so the stack receives whatever value is
' current when the timestamp is written; Median, TimeperiodMaxValue and TimeperiodMinValue are
' computed from that stack. XmlElement orders put valuetyp ahead of the LastValue text that
' depends on it, and a reflection helper maps enumDKProperties members to the properties tagged
' with clsAttDKPropType.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports SiMon_Logging

''' <summary>
''' Which backing field pair (m_lastvalueX and m_beforelastvalueX) is meaningful depends only on
''' m_valuetyp; the string, double and serialization wrappers all dispatch on it, so changing
''' valuetyp reinterprets the stored fields without converting them. The debugger shows sName and
''' valuetyp.
''' </summary>
<DebuggerDisplay("{sName}, {valuetyp}")> _
<DataContract> Public Class clsDataKonfig
    Implements INotifyPropertyChanged
    Implements IDevOpsChangeable(Of clsDataKonfig)

#Region "Identifying"
    ''' <summary>
    ''' Please use sname for identifying a DK
    ''' </summary>
    ''' <returns></returns>
    <Newtonsoft.Json.JsonIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    <XmlIgnore>
    Public Property RuntimeGuid As Guid = Guid.NewGuid()
#End Region

#Region "Properties changing"
    Public Const SystemDKID As Long = -1337

    ''' <summary>
    ''' The event to notify clients about property changes
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' This event notifies about value change
    ''' </summary>
    Public Event ValueChanged As PropertyChangedEventHandler
    Public Event DebugValueChanged As PropertyChangedEventHandler
    ''' <summary>
    ''' Raised with this instance once a fallback countdown runs out without a value different from
    ''' FallBackWert restarting it; see FallBackTimer_Elapsed for the thread it runs on.
    ''' </summary>
    Public Event FallBackHit(DK As clsDataKonfig)

    <Newtonsoft.Json.JsonIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    <XmlIgnore>
    Public MyLockObject As New Object

    ''' <summary>
    ''' Makes ResetTimerOnLastValueChanged one step: the comparison of LastValue with FallBackWert
    ''' and the restart or stop that follows cannot interleave when values arrive on several
    ''' threads.
    ''' </summary>
    Private SyncObjResetTimerOnLastValue As New Object

    ''' <summary>
    ''' Löst einen Event aus, wenn sich eine Eigenschaft des DK ändert
    ''' </summary>
    ''' <param name="info">Optional; Name der geänderten Eigenschaft</param>
    Private Sub NotifyPropertyChanged(<Runtime.CompilerServices.CallerMemberName> Optional info As String = Nothing)
        ' CallerMemberName fills info with the calling member's name, so a setter that calls this
        ' without arguments announces itself; explicit names are passed where one property
        ' announces another, as for BeforeDatum.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    ''' <summary>
    ''' Notification helper for lastvalue setting. Will be called as often as lastvalue setter is called.
    ''' This function should be used always for lastvalue setting, to guarantee that valuefallback checking will also be triggered if lastvalue is set indirect (e.g. clsDataKonfig.myDK.lastvaluetext=value)
    ''' </summary>
    ''' <param name="notify">True if the ValueChanged event should be raised else only PropertyChanged</param>
    ''' <param name="info">Name of Lastvalue getter funktion</param>
    Public Sub NotifyLastValueXChange(notify As Boolean, <Runtime.CompilerServices.CallerMemberName> Optional info As String = Nothing)
        ' With notify False the typed setter has already stored the value, and only the fallback
        ' timer reset, PropertyChanged and ValueChanged are skipped.
        If notify Then
            ' Runs before any event is raised, so the fallback countdown already reflects the new
            ' value even if a handler throws.
            ResetTimerOnLastValueChanged()
            NotifyPropertyChanged(info)
            ' info still carries the name of the typed setter, for example lastvaluenumeric,
            ' because CallerMemberName filled it there and it is passed on explicitly.
            NotifyValueChanged(info)
        End If
        NotifyLastValueXChangedForDebug(info)
    End Sub
    Public Sub NotifyLastValueXChangedForDebug(<Runtime.CompilerServices.CallerMemberName> Optional info As String = Nothing)
    End Sub

#End Region

    Public Function Clone() As clsDataKonfig
        ' MemberwiseClone copies fields shallowly: the clone shares StackedLastValues,
        ' FallBackTimer, the lock objects, WriteSemaphore, the ignore and target network lists and
        ' the current event subscribers, and keeps the same RuntimeGuid. The timer's Elapsed
        ' handler stays bound to the source instance, so FallBackHit is raised by the source, not
        ' the clone.
        Return DirectCast(Me.MemberwiseClone(), clsDataKonfig)
    End Function

    Public Shared Function GetPropertyInfoByName(input As String) As Reflection.PropertyInfo
        ' Type.GetProperty matches a public property by its exact, case-sensitive name and returns
        ' Nothing when no property has that name.
        Return GetType(clsDataKonfig).GetProperty(input)
    End Function


    ''' <summary>
    ''' Bounded stack of recent LastValue strings, created with size 0. TimeperiodHistory passes its
    ''' value to Resetmaxsize, and lastvalueupdate pushes only while _maxSize is above zero. The
    ''' entries are texts formatted with the current culture, which is the form CalcMedian and the
    ''' TimeperiodMax/Min getters parse back.
    ''' </summary>
    <XmlIgnore>
    <Newtonsoft.Json.JsonIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    Private StackedLastValues As New LimitedSizeStack(Of Object)(0)

    ''' <summary>
    ''' Added Take value A for to Stack for Medians, Counting last Values etc
    ''' </summary>
    Private Sub PushToStackLastValues(myValue As Object)
        ' A failing push is logged instead of thrown, so the timestamp update in lastvalueupdate
        ' still completes.
        Try
            StackedLastValues.Push(myValue)
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    <XmlElement(Order:=3)>
    <DataMember>
    <ShallowEqualPropertyAttribute(True, False)>
    Public Property ID() As Long
        Get
#Disable Warning IDE0025 ' Code vereinfachen
            Return m_ID
#Enable Warning IDE0025 ' Code vereinfachen
        End Get
        Set(ByVal value As Long)
            m_ID = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_ID As Long

    <XmlElement(Order:=4)>
    <DataMember>
    Public Property ToRefresh() As Long
        Get
#Disable Warning IDE0025 ' Code vereinfachen
            Return m_ToRefresh
#Enable Warning IDE0025 ' Code vereinfachen
        End Get
        Set(ByVal value As Long)
            m_ToRefresh = value
        End Set
    End Property
    Private m_ToRefresh As Long

    <XmlElement(Order:=5)>
    <DataMember>
    <ShallowEqualPropertyAttribute(True, False)>
    <clsAttDKPropType(enumDKProperties._bez, enumParseType.stringParse, "bez")>
    Public Property bez() As String
        Get
#Disable Warning IDE0025 ' Code vereinfachen
            Return m_bez
#Enable Warning IDE0025 ' Code vereinfachen
        End Get
        Set(ByVal value As String)
            m_bez = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_bez As String = ""

    ''' <summary>
    ''' sName is the identifier returned by GetIdentifier and written by SetIdentifier; it carries
    ''' no ShallowEqualPropertyAttribute, unlike most settings here.
    ''' </summary>
    <XmlElement(Order:=6)>
    <DataMember>
    Public Property sName() As String
        Get
#Disable Warning IDE0025 ' Code vereinfachen
            Return m_sName
#Enable Warning IDE0025 ' Code vereinfachen
        End Get
        Set(ByVal value As String)
            m_sName = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_sName As String = ""

    <XmlElement(Order:=7)>
    <DataMember>
    <ShallowEqualPropertyAttribute(True, False)>
    <clsAttDKPropType(enumDKProperties._dezimalen, enumParseType.longParse, "Dezimalen")>
    Public Property Dezimalen() As Long
        Get
#Disable Warning IDE0025 ' Code vereinfachen
            Return m_Dezimalen
#Enable Warning IDE0025 ' Code vereinfachen
        End Get
        Set(ByVal value As Long)
            m_Dezimalen = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_Dezimalen As Long

    <XmlElement(Order:=8)>
    <DataMember>
    <ShallowEqualPropertyAttribute(True, False)>
    <clsAttDKPropType(enumDKProperties._einheit, enumParseType.stringParse, "Einheit")>
    Public Property Einheit() As String
        Get
#Disable Warning IDE0025 ' Code vereinfachen
            Return m_Einheit
#Enable Warning IDE0025 ' Code vereinfachen
        End Get
        Set(ByVal value As String)
            m_Einheit = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_Einheit As String = ""

    ''' <summary>
    ''' Selects the backing field pair that holds the value; with _nix every string getter returns
    ''' an empty string, LastValue2Double returns 0.0 and the string setters ignore their input.
    ''' </summary>
    Public Enum DataKonfigTyp As Integer
        <ComponentModel.Description("nix")> _nix = 0
        <ComponentModel.Description("Integer")> _Integer = 1
        <ComponentModel.Description("Bool")> _Bool = 2
        <ComponentModel.Description("Numeric")> _Numeric = 3
        <ComponentModel.Description("String")> _String = 4
        <ComponentModel.Description("XAML")> _XAML = 5
        <ComponentModel.Description("DateTime")> _DateTime = 6
    End Enum


    ''' <summary>
    ''' Order 1 puts valuetyp ahead of the LastValue element (Order 2) in XML, so on reading back
    ''' the type is known before SerialisationLastValue's setter chooses which field to parse into.
    ''' The JSON converter writes the enum by name instead of number.
    ''' </summary>
    <XmlElement(Order:=1)>
    <DataMember>
    <ShallowEqualPropertyAttribute(True, False)>
    <clsAttDKPropType(enumDKProperties._valuetyp, enumParseType.dontParse, "valuetyp")>
    <Newtonsoft.Json.JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
    Public Property valuetyp() As DataKonfigTyp
        Get
#Disable Warning IDE0025 ' Code vereinfachen
            Return m_valuetyp
#Enable Warning IDE0025 ' Code vereinfachen
        End Get
        Set(ByVal value As DataKonfigTyp)
            m_valuetyp = value
            NotifyPropertyChanged()
            ' Each wrapper now reads a different backing field, so all four are re-announced even
            ' though no value changed.
            NotifyWrapperProperties()
        End Set
    End Property
    Private m_valuetyp As DataKonfigTyp


    ''' <summary>
    ''' Wire form of the value under the XML element name LastValue. Numbers and dates go out
    ''' through ToWebsocketString and come back through _WebsocketCulture, so the text does not
    ''' depend on the current culture of either side.
    ''' </summary>
    <XmlElement(Order:=2, ElementName:="LastValue")>
    <DataMember>
    Public Property SerialisationLastValue() As String
        Get
            Select Case m_valuetyp
                Case DataKonfigTyp._Bool
                    ' Bool is stored as an Integer, so the text is the number, e.g. 1, not True or
                    ' False.
                    Return lastvaluebool().ToString
                Case DataKonfigTyp._Integer
                    Return lastvalueint().ToString
                Case DataKonfigTyp._Numeric
                    Return lastvaluenumeric.ToWebsocketString
                Case DataKonfigTyp._String
                    Return lastvaluetext
                Case DataKonfigTyp._XAML
                    Return lastvaluetext
                Case DataKonfigTyp._DateTime
                    Return lastvaluedatetime.ToWebsocketString
                Case Else
                    Return ""
            End Select
        End Get
        Set(ByVal value As String)
            Select Case m_valuetyp
                Case DataKonfigTyp._Bool
                    ' Passing the property ByRef makes VB read it, let TryParse fill a temporary,
                    ' then copy the result back through the full lastvaluebool setter. On success
                    ' that one setter call shifts the before-value, updates course and notifies;
                    ' e.g. with valuetyp _Bool the text 1 stores 1 and moves the previous value
                    ' into m_beforelastvaluebool.
                    If Integer.TryParse(value, lastvaluebool) Then

                    Else
                        ' After a failed parse the value is written as 0 through the setter, so
                        ' listeners see a change to 0 rather than the old value being kept.
                        lastvaluebool() = 0
                    End If
                Case DataKonfigTyp._Integer
                    If Long.TryParse(value, lastvalueint) Then

                    Else
                        lastvalueint() = 0
                    End If
                Case DataKonfigTyp._Numeric
                    ' NumberStyles.Number allows sign, decimal point and group separators of
                    ' _WebsocketCulture but no exponent, so for example 1e3 does not parse and 0.0
                    ' is stored.
                    If Double.TryParse(value, NumberStyles.Number, _WebsocketCulture, lastvaluenumeric) Then

                    Else
                        lastvaluenumeric = 0.0
                    End If
                Case DataKonfigTyp._String
                    lastvaluetext() = value
                Case DataKonfigTyp._XAML
                    lastvaluetext() = value
                Case DataKonfigTyp._DateTime
                    ' AssumeLocal treats text without zone information as local time; after a
                    ' failed parse Nothing is stored, which for a Date is its default value.
                    If DateTime.TryParse(value, _WebsocketCulture, DateTimeStyles.AssumeLocal, lastvaluedatetime) Then

                    Else
                        lastvaluedatetime = Nothing
                    End If
            End Select
        End Set
    End Property

    ''' <summary>formatted LastValue with actual CultureInfo</summary>
#Disable Warning IDE1006 ' Benennungsstile
    ''' <summary>
    ''' Display form of the value. The getter formats with the current culture (DateTime through
    ''' VB's implicit Date-to-String conversion), while the setter parses numbers and dates with
    ''' _WebsocketCulture like SerialisationLastValue. ResetTimerOnLastValueChanged compares this
    ''' text with FallBackWert, and lastvalueupdate pushes it onto StackedLastValues.
    ''' </summary>
    <XmlIgnore>
    Public Property LastValue As String
#Enable Warning IDE1006 ' Benennungsstile
        Get
            Select Case m_valuetyp
                Case DataKonfigTyp._Bool
                    Return lastvaluebool().ToString
                Case DataKonfigTyp._Integer
                    Return lastvalueint().ToString
                Case DataKonfigTyp._Numeric
                    Return lastvaluenumeric.ToString
                Case DataKonfigTyp._String
                    Return lastvaluetext
                Case DataKonfigTyp._XAML
                    Return lastvaluetext
                Case DataKonfigTyp._DateTime
                    Return lastvaluedatetime
                Case Else
                    Return ""
            End Select
        End Get
        Set(ByVal value As String)
            Select Case m_valuetyp
                Case DataKonfigTyp._Bool
                    If Integer.TryParse(value, lastvaluebool) Then

                    Else
                        lastvaluebool() = 0
                    End If
                Case DataKonfigTyp._Integer
                    If Long.TryParse(value, lastvalueint) Then

                    Else
                        lastvalueint() = 0
                    End If
                Case DataKonfigTyp._Numeric
                    If Double.TryParse(value, NumberStyles.Number, _WebsocketCulture, lastvaluenumeric) Then

                    Else
                        lastvaluenumeric = 0.0
                    End If
                Case DataKonfigTyp._String
                    lastvaluetext() = value
                Case DataKonfigTyp._XAML
                    lastvaluetext() = value
                Case DataKonfigTyp._DateTime
                    If DateTime.TryParse(value, _WebsocketCulture, DateTimeStyles.AssumeLocal, lastvaluedatetime) Then

                    Else
                        lastvaluedatetime = Nothing
                    End If
            End Select
            ' The typed setter has moved the previous value, so the before-value and BeforeDatum
            ' bindings are refreshed too; these three fire even when LastValueTriggerEnabled is
            ' False.
            NotifyPropertyChanged("BeforeLastValue")
            NotifyPropertyChanged("BeforeDatum")
            NotifyPropertyChanged("LastValue")
        End Set
    End Property

    ''' <summary>formatted LastValue NOT ['WebsocketCulture' for client side compatibility]</summary>
    <XmlIgnore>
    Public Property LastValueNoCulture() As String
        Get
            ' Both directions use the current culture, through plain ToString and the TryParse
            ' overloads without a culture. For example the text 3,5 reads as 3.5 under de-DE but
            ' as 35 under en-US, where the comma is a group separator.
            Select Case m_valuetyp
                Case DataKonfigTyp._Bool
                    Return lastvaluebool().ToString
                Case DataKonfigTyp._Integer
                    Return lastvalueint().ToString
                Case DataKonfigTyp._Numeric
                    Return lastvaluenumeric.ToString
                Case DataKonfigTyp._String
                    Return lastvaluetext
                Case DataKonfigTyp._XAML
                    Return lastvaluetext
                Case DataKonfigTyp._DateTime
                    Return lastvaluedatetime.ToString
                Case Else
                    Return ""
            End Select
        End Get
        Set(ByVal value As String)
            Select Case m_valuetyp
                Case DataKonfigTyp._Bool
                    If Integer.TryParse(value, lastvaluebool) Then

                    Else
                        lastvaluebool() = 0
                    End If
                Case DataKonfigTyp._Integer
                    If Long.TryParse(value, lastvalueint) Then

                    Else
                        lastvalueint() = 0
                    End If
                Case DataKonfigTyp._Numeric
                    If Double.TryParse(value, lastvaluenumeric) Then

                    Else
                        lastvaluenumeric = 0.0
                    End If
                Case DataKonfigTyp._String
                    lastvaluetext() = value
                Case DataKonfigTyp._XAML
                    lastvaluetext() = value
                Case DataKonfigTyp._DateTime
                    If DateTime.TryParse(value, lastvaluedatetime) Then

                    Else
                        lastvaluedatetime = Nothing
                    End If
            End Select
            NotifyPropertyChanged("BeforeLastValue")
            NotifyPropertyChanged("BeforeDatum")
            NotifyPropertyChanged("LastValueNoCulture")
        End Set
    End Property

    <XmlIgnore>
    Public Property BeforeLastValue() As String
        Get
            ' Reads and writes the before-fields directly, so unlike the typed setters it moves
            ' nothing, leaves course as it is and raises PropertyChanged only for BeforeLastValue.
            ' The getter formats with the current culture, and the DateTime case converts
            ' implicitly to String.
            Select Case m_valuetyp
                Case DataKonfigTyp._Bool
                    Return m_beforelastvaluebool.ToString
                Case DataKonfigTyp._Integer
                    Return m_beforelastvalueint.ToString
                Case DataKonfigTyp._Numeric
                    Return m_beforelastvaluenumeric.ToString
                Case DataKonfigTyp._String
                    Return m_beforelastvaluetext
                Case DataKonfigTyp._XAML
                    Return m_beforelastvaluetext
                Case DataKonfigTyp._DateTime
                    Return m_beforelastvaluedatetime
                Case Else
                    Return ""
            End Select
        End Get
        Set(ByVal value As String)
            Select Case m_valuetyp
                Case DataKonfigTyp._Integer
                    If Long.TryParse(value, m_beforelastvalueint) Then
                        m_beforelastvalueint = value
                    Else
                        m_beforelastvalueint = 0
                    End If
                Case DataKonfigTyp._Bool
                    If Integer.TryParse(value, m_beforelastvaluebool) Then
                        m_beforelastvaluebool = value
                    Else
                        m_beforelastvaluebool = 0
                    End If
                Case DataKonfigTyp._Numeric
                    If Double.TryParse(value, m_beforelastvaluenumeric) Then
                        m_beforelastvaluenumeric = value
                    Else
                        m_beforelastvaluenumeric = 0.0
                    End If
                Case DataKonfigTyp._String
                    m_beforelastvaluetext = value
                Case DataKonfigTyp._XAML
                    m_beforelastvaluetext = value
                Case DataKonfigTyp._DateTime
                    If DateTime.TryParse(value, m_beforelastvaluedatetime) Then
                        m_beforelastvaluedatetime = value
                    Else
                        m_beforelastvaluedatetime = Nothing
                    End If
            End Select
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_lastvaluenumeric As Double
    <XmlIgnore>
    Private m_beforelastvaluenumeric As Double

    ''' <summary>
    ''' Returns the lastvaluenumeric
    ''' </summary>
    Public Property lastvaluenumeric(Optional notify As Boolean = True, Optional Nullval As Object = 1) As Double
        Get
            Return m_lastvaluenumeric
        End Get
        Set(ByVal value As Double)
            ' Nullval defaults to 1, so a normal write takes the Else branch. When
            ' PortingFromFramework.IsNothing reports the passed Nullval as nothing, the value and
            ' before-value stay as they were, but the notification step below still runs.
            If PortingFromFramework.IsNothing(Nullval) Then

            Else
                ' Order matters: the old value moves into the before-field before it is
                ' overwritten, and UpdateCourse then compares the pair. Example: with 5.0 stored,
                ' setting 7.5 gives before 5.0, last 7.5 and course 1; setting 7.5 again gives
                ' before 7.5 and course 0.
                m_beforelastvaluenumeric = m_lastvaluenumeric
                m_lastvaluenumeric = value
                UpdateCourse()
            End If
            ' Runs in both branches. The timestamp is not touched here; lastvalueupdate is set on
            ' its own, and only that setter feeds StackedLastValues.
            NotifyLastValueXChange(notify)
        End Set
    End Property

    Private m_lastvaluebool As Integer
    <XmlIgnore>
    Private m_beforelastvaluebool As Integer

    ''' <summary>
    ''' Returns the lastvaluebool
    ''' </summary>
    Public Property lastvaluebool(Optional notify As Boolean = True, Optional Nullval As Object = 1) As Integer
        Get
            Return m_lastvaluebool
        End Get
        Set(ByVal value As Integer)
            If PortingFromFramework.IsNothing(Nullval) Then

            Else
                m_beforelastvaluebool = m_lastvaluebool
                ' Bool values are plain integers compared numerically, so going from 0 to 1 gives
                ' course 1 and going from 1 to 0 gives course -1.
                m_lastvaluebool = value
                UpdateCourse()
            End If
            NotifyLastValueXChange(notify)
        End Set
    End Property

    Private m_lastvalueint As Long
    <XmlIgnore>
    Private m_beforelastvalueint As Long

    ''' <summary>
    ''' Returns the lastvalueint
    ''' </summary>
    Public Property lastvalueint(Optional notify As Boolean = True, Optional Nullval As Object = 1) As Long
        Get
            Return m_lastvalueint
        End Get
        Set(ByVal value As Long)
            If PortingFromFramework.IsNothing(Nullval) Then

            Else
                m_beforelastvalueint = m_lastvalueint
                m_lastvalueint = value
                UpdateCourse()
            End If
            NotifyLastValueXChange(notify)
        End Set
    End Property

    Private m_lastvaluetext As String = ""
    <XmlIgnore>
    Private m_beforelastvaluetext As String

    ''' <summary>
    ''' Returns the lastvaluetext
    ''' </summary>
    Public Property lastvaluetext(Optional notify As Boolean = True, Optional Nullval As Object = 1) As String
        Get
            Return m_lastvaluetext
        End Get
        Set(ByVal value As String)
            If PortingFromFramework.IsNothing(Nullval) Then

            Else
                ' m_beforelastvaluetext has no initializer, so the first write compares against
                ' Nothing, which VB's = treats like an empty string: a first write of an empty
                ' text gives course 0 and a first write of abc gives 1.
                m_beforelastvaluetext = m_lastvaluetext
                m_lastvaluetext = value
                UpdateCourse()
            End If
            NotifyLastValueXChange(notify)
        End Set
    End Property

    Private m_lastvaluedatetime As DateTime
    <XmlIgnore>
    Private m_beforelastvaluedatetime As DateTime

    ''' <summary>
    ''' Returns the lastvaluedatetime
    ''' </summary>
    Public Property lastvaluedatetime(Optional notify As Boolean = True, Optional Nullval As Object = 1) As DateTime
        Get
            Return m_lastvaluedatetime
        End Get
        Set(ByVal value As DateTime)
            If PortingFromFramework.IsNothing(Nullval) Then

            Else
                m_beforelastvaluedatetime = m_lastvaluedatetime
                m_lastvaluedatetime = value
                UpdateCourse()
            End If
            NotifyLastValueXChange(notify)
        End Set
    End Property

    Private m_lastvalueupdate As DateTime
    <XmlIgnore>
    Private m_beforelastvalueupdate As DateTime

    ''' <summary>
    ''' Sets and returns the lastvalueupdate; sets the beforeupdate
    ''' </summary>
    ''' <returns></returns>
    Public Property lastvalueupdate(Optional notify As Boolean = True, Optional Nullval As Object = 1) As DateTime
        Get
            Return m_lastvalueupdate
        End Get
        Set(ByVal value As DateTime)
            If PortingFromFramework.IsNothing(Nullval) Then

            Else
                ' The stack fills only after TimeperiodHistory has given it a positive size. A new
                ' timestamp pushes the current LastValue text, and a timestamp equal to the stored
                ' one calls OverrideLast instead of Push. Example: value 10 at t1 and 12 at t2 are
                ' pushed; a third write of 13, again at t2, goes to OverrideLast.
                If StackedLastValues._maxSize > 0 Then
                    If m_lastvalueupdate <> value Then
                        ' Me.LastValue is read at this moment, so the typed value must already be
                        ' set when the timestamp is written; otherwise the previous value is
                        ' stacked.
                        PushToStackLastValues(Me.LastValue)
                    Else
                        StackedLastValues.OverrideLast(Me.LastValue)
                    End If
                End If
                'Once lastvaluetime is set, beforetime will be setted, too
                m_beforelastvalueupdate = m_lastvalueupdate
                m_lastvalueupdate = value
            End If
            ' With notify True this raises ValueChanged with info lastvalueupdate (subject to
            ' LastValueTriggerEnabled) and refreshes Datum and BeforeDatum, which read the same
            ' fields. A timestamp-only change does not touch the fallback timer.
            If notify Then
                NotifyPropertyChanged()
                NotifyValueChanged()
                NotifyPropertyChanged("Datum")
                NotifyPropertyChanged("BeforeDatum")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Does NOT change m_lastvalueupdate; just writes the member of Beforevalue
    ''' </summary>
    ''' <returns></returns>
    Public Property beforelastvaluenumeric(Optional notify As Boolean = True, Optional Nullval As Object = 1) As Double
        Get
            Return m_beforelastvaluenumeric
        End Get
        Set(ByVal value As Double)
            ' The before* setters only replace the stored before-value: course is not recomputed,
            ' no ValueChanged is raised, and only the property's own name is announced when notify
            ' is True.
            If PortingFromFramework.IsNothing(Nullval) Then

            Else
                m_beforelastvaluenumeric = value
            End If
            If notify Then
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Does NOT change m_lastvalueupdate; just writes the member of Beforevalue
    ''' </summary>
    ''' <returns></returns>
    Public Property beforelastvaluebool(Optional notify As Boolean = True, Optional Nullval As Object = 1) As Integer
        Get
            Return m_beforelastvaluebool
        End Get
        Set(ByVal value As Integer)
            If PortingFromFramework.IsNothing(Nullval) Then

            Else
                m_beforelastvaluebool = value
            End If
            If notify Then
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Does NOT change m_lastvalueupdate; just writes the member of Beforevalue
    ''' </summary>
    ''' <returns></returns>
    Public Property beforelastvalueint(Optional notify As Boolean = True, Optional Nullval As Object = 1) As Long
        Get
            Return m_beforelastvalueint
        End Get
        Set(ByVal value As Long)
            If PortingFromFramework.IsNothing(Nullval) Then

            Else
                m_beforelastvalueint = value
            End If
            If notify Then
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Does NOT change m_lastvalueupdate; just writes the member of Beforevalue
    ''' </summary>
    ''' <returns></returns>
    Public Property beforelastvaluetext(Optional notify As Boolean = True, Optional Nullval As Object = 1) As String
        Get
            Return m_beforelastvaluetext
        End Get
        Set(ByVal value As String)
            If PortingFromFramework.IsNothing(Nullval) Then

            Else
                m_beforelastvaluetext = value
            End If
            If notify Then
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Does NOT change m_lastvalueupdate; just writes the member of Beforevalue
    ''' </summary>
    ''' <returns></returns>
    Public Property beforelastvaluedatetime(Optional notify As Boolean = True, Optional Nullval As Object = 1) As Date
        Get
            Return m_beforelastvaluedatetime
        End Get
        Set(ByVal value As Date)
            If PortingFromFramework.IsNothing(Nullval) Then

            Else
                m_beforelastvaluedatetime = value
            End If
            If notify Then
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Does NOT change m_lastvalueupdate; just writes the member of Beforevalue
    ''' </summary>
    ''' <returns></returns>
    Public Property beforelastvalueupdate(Optional notify As Boolean = True, Optional Nullval As Object = 1) As Date
        Get
            Return m_beforelastvalueupdate
        End Get
        Set(ByVal value As Date)
            If PortingFromFramework.IsNothing(Nullval) Then

            Else
                m_beforelastvalueupdate = value
            End If
            If notify Then
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Private Sub ResetTimerOnLastValueChanged()
        ' _fallbackallowed is only set where FallBackTimer is created, so it guards against a
        ' timer that does not exist yet. LastValue, a String, is compared with the Double
        ' FallBackWert by VB's mixed-type comparison, which converts the string to a number.
        ' Example: with FallBackZeit 30 and FallBackWert 0, a new value 5 restarts the 30 second
        ' countdown, while a new value 0 stops the timer because the point already shows its
        ' fallback value.
        If _fallbackallowed Then
            SyncLock SyncObjResetTimerOnLastValue
                If Me.LastValue <> FallBackWert Then
                    FallBackTimerRestart()
                Else
                    FallBackTimerStop()
                End If
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Errechnet den Verlauf, wenn LastValue gesetzt wird
    ''' </summary>
    Private Sub UpdateCourse()
        ' course is 1 when the new value is greater, -1 when it is smaller and 0 when it is equal.
        ' For String and XAML any difference gives 1 and never -1. An exception is swallowed and
        ' leaves course at its previous value.
        Try
            Select Case m_valuetyp
                Case DataKonfigTyp._Bool
                    If m_lastvaluebool = m_beforelastvaluebool Then
                        course = 0
                    ElseIf m_lastvaluebool > m_beforelastvaluebool Then
                        course = 1
                    Else
                        course = -1
                    End If
                Case DataKonfigTyp._Integer
                    If m_lastvalueint = m_beforelastvalueint Then
                        course = 0
                    ElseIf m_lastvalueint > m_beforelastvalueint Then
                        course = 1
                    Else
                        course = -1
                    End If

                Case DataKonfigTyp._Numeric
                    If m_lastvaluenumeric = m_beforelastvaluenumeric Then
                        course = 0
                    ElseIf m_lastvaluenumeric > m_beforelastvaluenumeric Then
                        course = 1
                    Else
                        course = -1
                    End If

                Case DataKonfigTyp._String
                    If m_lastvaluetext = m_beforelastvaluetext Then
                        course = 0
                    ElseIf Not (m_lastvaluetext = m_beforelastvaluetext) Then
                        course = 1
                    End If

                Case DataKonfigTyp._XAML
                    If m_lastvaluetext = m_beforelastvaluetext Then
                        course = 0
                    ElseIf Not (m_lastvaluetext = m_beforelastvaluetext) Then
                        course = 1
                    End If
                Case DataKonfigTyp._DateTime
                    If m_lastvaluedatetime = m_beforelastvaluedatetime Then
                        course = 0
                    ElseIf m_lastvaluedatetime > m_beforelastvaluedatetime Then
                        course = 1
                    ElseIf m_lastvaluedatetime < m_beforelastvaluedatetime Then
                        course = -1
                    End If
                Case DataKonfigTyp._nix
                    course = 0
            End Select
        Catch ex As Exception

        End Try
    End Sub

    <XmlIgnore>
    Public Property course() As Integer
        Get
#Disable Warning IDE0025 ' Code vereinfachen
            Return m_course
#Enable Warning IDE0025 ' Code vereinfachen
        End Get
        Set(ByVal value As Integer)
            ' Raises PropertyChanged on every assignment, including when UpdateCourse writes the
            ' same number again.
            m_course = value
            NotifyPropertyChanged()
        End Set
    End Property
    <XmlIgnore>
    Private m_course As Integer

    ''' <summary>
    ''' Datum and lastvalueupdate share m_lastvalueupdate, but Datum's setter skips the stack push,
    ''' the before-timestamp shift and ValueChanged. Restoring Datum from XML or DataContract
    ''' therefore leaves StackedLastValues and BeforeDatum as they are.
    ''' </summary>
    <XmlElement(Order:=9)>
    <DataMember>
    Public Property Datum() As DateTime
        Get
            Return m_lastvalueupdate
        End Get
        Set(ByVal value As DateTime)
            m_lastvalueupdate = value
            NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes the before-timestamp that lastvalueupdate fills. It is XmlIgnore and has no
    ''' DataMember, so it is not persisted.
    ''' </summary>
    <XmlIgnore>
    Public Property BeforeDatum() As DateTime
        Get
            Return m_beforelastvalueupdate
        End Get
        Set(ByVal value As DateTime)
            m_beforelastvalueupdate = value
            NotifyPropertyChanged()
        End Set
    End Property

    <XmlElement(Order:=10)>
    <ShallowEqualPropertyAttribute(True, False)>
    <DataMember>
    Public Property istOnline() As Long
        Get
#Disable Warning IDE0025 ' Code vereinfachen
            Return m_istOnline
#Enable Warning IDE0025 ' Code vereinfachen
        End Get
        Set(ByVal value As Long)
            m_istOnline = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_istOnline As Long

    <XmlElement(Order:=11)>
    <ShallowEqualPropertyAttribute(True, False)>
    <DataMember>
    Public Property backup() As Long
        Get
#Disable Warning IDE0025 ' Code vereinfachen
            Return m_backup
#Enable Warning IDE0025 ' Code vereinfachen
        End Get
        Set(ByVal value As Long)
            m_backup = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_backup As Long

    <XmlElement(Order:=12)>
    <ShallowEqualPropertyAttribute(True, False)>
    <DataMember>
    <clsAttDKPropType(enumDKProperties._timeperiod, enumParseType.intParse, "timePeriod")>
    Public Property timePeriod() As DataKonfigTimeperiod
        Get
            ' Defaults to NoTimePeriod; CutDate passes it, together with the update timestamp, to
            ' DataKonfigTimeperiodHelpers.CutDate.
            Return m_timePeriod
        End Get
        Set(ByVal value As DataKonfigTimeperiod)
            m_timePeriod = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_timePeriod As DataKonfigTimeperiod = DataKonfigTimeperiod.NoTimePeriod

    <XmlElement(Order:=13)>
    <DataMember>
    <ShallowEqualPropertyAttribute(True, False)>
    <clsAttDKPropType(enumDKProperties._history, enumParseType.intParse, "history")>
    Public Property history As Integer
        Get
#Disable Warning IDE0025 ' Code vereinfachen
            Return m_history
#Enable Warning IDE0025 ' Code vereinfachen
        End Get
        Set(ByVal value As Integer)
            m_history = value
            ' A BitArray built from a one-element Integer array has 32 bits, with bit 0 being the
            ' least significant bit of history; for history 3, bits 0 and 1 are set.
            historyAsBitArray = New BitArray({history})
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_history As Integer

    <XmlIgnore>
    Public Property historyAsBitArray() As BitArray
        Get
            ' When no BitArray exists yet, assigning history to itself rebuilds it through the
            ' setter, which also raises PropertyChanged for history and historyAsBitArray.
            If m_historyAsBitArray Is Nothing Then
                Me.history = Me.history
            End If
            Return m_historyAsBitArray
        End Get
        Private Set(ByVal value As BitArray)
            m_historyAsBitArray = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_historyAsBitArray As BitArray

    'Property first  Byte
    'Bit 1 von x; Werte sollten als History abgespeichert werden True/False
    'Bit 2 von x; Werte sollten als lastvalue abgespeichert werden (m_lastvalueupdate) True/False
    ''' <summary>
    ''' Position des Historybits in der Datenbank history
    ''' </summary>
    Private Shared HistoryBitPosition As Integer = 0

    Public Function IsWriteHistory() As Boolean
        ' True when bit 0 of history is set, so the default history 0 gives False.
        Return historyAsBitArray(HistoryBitPosition)
    End Function

    ''' <summary>
    ''' Position des LastValueBits in der Datenbank history
    ''' </summary>
    Private Shared WriteLastValueBitPosition As Integer = 1

    Public Function IsWriteLastValue() As Boolean
        ' Bit 1 is inverted: a set bit means the last value is not written. The default history 0
        ' therefore gives True, while history 2 gives False here and False from IsWriteHistory.
        Return Not historyAsBitArray(WriteLastValueBitPosition)
    End Function

    Public Shared Function GenerateHistoryIntFromInfo(WriteHistory As Boolean, WriteLastValue As Boolean) As Integer
        ' Inverse of the two readers: WriteHistory sets bit 0 and WriteLastValue clears bit 1.
        ' (True, True) gives 1, (False, True) gives 0, (True, False) gives 3 and (False, False)
        ' gives 2.
        Dim tempbit As New BitArray({0})
        tempbit.Set(HistoryBitPosition, WriteHistory)
        tempbit.Set(WriteLastValueBitPosition, Not WriteLastValue)
        Dim tempint As Integer() = {0}
        tempbit.CopyTo(tempint, 0)
        Return tempint(0)
    End Function

    <XmlElement(Order:=25)>
    <DataMember>
    <ShallowEqualPropertyAttribute(True, False)>
    <clsAttDKPropType(enumDKProperties._maxhistorycount, enumParseType.longParse, "MaxHistoryCount")>
    Public Property MaxHistoryCount() As Long
        Get
#Disable Warning IDE0025 ' Code vereinfachen
            Return m_maxHistoryCount
#Enable Warning IDE0025 ' Code vereinfachen
        End Get
        Set(ByVal value As Long)
            m_maxHistoryCount = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_maxHistoryCount As Long

    <XmlElement(Order:=14)>
    <DataMember>
    <ShallowEqualPropertyAttribute(True, False)>
    Public Property Uebertragung() As Integer
        Get
#Disable Warning IDE0025 ' Code vereinfachen
            Return m_Uebertragung
#Enable Warning IDE0025 ' Code vereinfachen
        End Get
        Set(ByVal value As Integer)
            m_Uebertragung = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_Uebertragung As Integer = 1

    <XmlElement(Order:=15)>
    <DataMember>
    <ShallowEqualPropertyAttribute(True, False)>
    <clsAttDKPropType(enumDKProperties._filterout, enumParseType.intParse, "FilterOUT")>
    Public Property FilterOUT() As Integer
        Get
#Disable Warning IDE0025 ' Code vereinfachen
            Return m_FilterOUT
#Enable Warning IDE0025 ' Code vereinfachen
        End Get
        Set(ByVal value As Integer)
            m_FilterOUT = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_FilterOUT As Integer

    <XmlElement(Order:=16)>
    <DataMember>
    <ShallowEqualPropertyAttribute(True, False)>
    <clsAttDKPropType(enumDKProperties._onlyonchange, enumParseType.intParse, "onlyOnChange")>
    Public Property onlyOnChange() As Integer
        Get
#Disable Warning IDE0025 ' Code vereinfachen
            Return m_onlyOnChange
#Enable Warning IDE0025 ' Code vereinfachen
        End Get
        Set(ByVal value As Integer)
            m_onlyOnChange = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_onlyOnChange As Integer

    <XmlElement(Order:=17)>
    <DataMember>
    <ShallowEqualPropertyAttribute(True, False)>
    <clsAttDKPropType(enumDKProperties._time2change, enumParseType.intParse, "time2change")>
    Public Property time2change() As Integer
        Get
#Disable Warning IDE0025 ' Code vereinfachen
            Return m_time2change
#Enable Warning IDE0025 ' Code vereinfachen
        End Get
        Set(ByVal value As Integer)
            m_time2change = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_time2change As Integer

    <XmlElement(Order:=18)>
    <DataMember>
    <ShallowEqualPropertyAttribute(True, False)>
    <clsAttDKPropType(enumDKProperties._onlyonchangelevel, enumParseType.doubleParse, "onlyOnChangeLevel")>
    Public Property onlyOnChangeLevel() As Double
        Get
#Disable Warning IDE0025 ' Code vereinfachen
            Return m_onlyOnChangeLevel
#Enable Warning IDE0025 ' Code vereinfachen
        End Get
        Set(ByVal value As Double)
            m_onlyOnChangeLevel = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_onlyOnChangeLevel As Double

    <XmlElement(Order:=19)>
    <DataMember>
    <ShallowEqualPropertyAttribute(True, False)>
    <clsAttDKPropType(enumDKProperties._minvalue, enumParseType.doubleParse, "minValue")>
    Public Property minValue() As Double
        Get
#Disable Warning IDE0025 ' Code vereinfachen
            Return m_minValue
#Enable Warning IDE0025 ' Code vereinfachen
        End Get
        Set(ByVal value As Double)
            m_minValue = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_minValue As Double

    <XmlElement(Order:=20)>
    <DataMember>
    <ShallowEqualPropertyAttribute(True, False)>
    <clsAttDKPropType(enumDKProperties._maxvalue, enumParseType.doubleParse, "maxValue")>
    Public Property maxValue() As Double
        Get
#Disable Warning IDE0025 ' Code vereinfachen
            Return m_maxValue
#Enable Warning IDE0025 ' Code vereinfachen
        End Get
        Set(ByVal value As Double)
            m_maxValue = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_maxValue As Double

    <XmlElement(Order:=21)>
    <DataMember>
    <ShallowEqualPropertyAttribute(True, False)>
    <clsAttDKPropType(enumDKProperties._valuechangetimerange, enumParseType.doubleParse, "valueChangeTimeRange")>
    Public Property valueChangeTimeRange() As Double
        Get
#Disable Warning IDE0025 ' Code vereinfachen
            Return m_valueChangeTimeRange
#Enable Warning IDE0025 ' Code vereinfachen
        End Get
        Set(ByVal value As Double)
            m_valueChangeTimeRange = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_valueChangeTimeRange As Double

    <XmlElement(Order:=22)>
    <DataMember>
    <ShallowEqualPropertyAttribute(True, False)>
    <clsAttDKPropType(enumDKProperties._valuechangerange, enumParseType.doubleParse, "valueChangeRange")>
    Public Property valueChangeRange() As Double
        Get
#Disable Warning IDE0025 ' Code vereinfachen
            Return m_valueChangeRange
#Enable Warning IDE0025 ' Code vereinfachen
        End Get
        Set(ByVal value As Double)
            m_valueChangeRange = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_valueChangeRange As Double

    <XmlElement(Order:=23)>
    <DataMember>
    <ShallowEqualPropertyAttribute(True, False)>
    <clsAttDKPropType(enumDKProperties._ignorevalues, enumParseType.stringParse, "ignorevalues")>
    Public Property IgnoreValuesString() As String
        Get
#Disable Warning IDE0025 ' Code vereinfachen
            Return m_IgnoreValuesString
#Enable Warning IDE0025 ' Code vereinfachen
        End Get
        Set(ByVal value As String)
            ' Nothing is ignored, leaving the string, the list and the notifications as they were.
            ' Otherwise the list is rebuilt by splitting on the pipe character with empty entries
            ' dropped, so a||b| becomes a and b. Each time it is a new ObservableCollection, so
            ' handlers attached to the previous collection see no change.
            If value IsNot Nothing Then
                m_IgnoreValuesString = value
                m_IgnoreValuesList = New ObjectModel.ObservableCollection(Of String)(m_IgnoreValuesString.Split({"|"}, StringSplitOptions.RemoveEmptyEntries))
                NotifyPropertyChanged()
            End If
        End Set
    End Property
    Private m_IgnoreValuesString As String = ""

    ''' <summary>
    ''' Derived from IgnoreValuesString; editing this collection does not change the string that is
    ''' serialized.
    ''' </summary>
    <XmlIgnore>
    Public m_IgnoreValuesList As New ObjectModel.ObservableCollection(Of String)

    <XmlElement(Order:=24)>
    <DataMember>
    <ShallowEqualPropertyAttribute(True, False)>
    <clsAttDKPropType(enumDKProperties._routertargetnetwork, enumParseType.stringParse, "routertargetnetwork")>
    Public Property TargetNetworksString() As String
        Get
#Disable Warning IDE0025 ' Code vereinfachen
            Return m_TargetNetworksString
#Enable Warning IDE0025 ' Code vereinfachen
        End Get
        Set(ByVal value As String)
            ' Same rule as IgnoreValuesString: Nothing is ignored, and ListOfTargetNetworks is
            ' replaced by a new List rather than updated in place.
            If value IsNot Nothing Then
                m_TargetNetworksString = value
                ListOfTargetNetworks = m_TargetNetworksString.Split({"|"}, StringSplitOptions.RemoveEmptyEntries).ToList
                NotifyPropertyChanged()
            End If
        End Set
    End Property
    Private m_TargetNetworksString As String = ""

    ''' <summary>
    ''' Derived copy: changing it does not alter TargetNetworksString, and GetTargetNetworksAsList
    ''' reads the string, not this list.
    ''' </summary>
    <XmlIgnore>
    Public ListOfTargetNetworks As List(Of String) = New List(Of String)

#Region "Besonderheiten"

    <XmlElement(Order:=26)>
    <DataMember>
    <ShallowEqualPropertyAttribute(True, False)>
    <clsAttDKPropType(enumDKProperties._revisionssicher, enumParseType.intParse, "Revisionssicher")>
    Public Property Revisionssicher() As Integer
        Get
            Return m_Revisionssicher
        End Get
        Set(ByVal value As Integer)
            m_Revisionssicher = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private m_Revisionssicher As Integer = 0

    Private m_Median As Double = 0

    <XmlElement(Order:=27)>
    <DataMember>
    <ShallowEqualPropertyAttribute(True, False)>
    Public Property Median() As Double
        Get
            ' Every read recomputes from StackedLastValues, so serializing Median reflects the
            ' stack at that moment. For Bool, Integer and Numeric a value set through the setter
            ' is overwritten at the next read; for the other types it is kept.
            CalcMedian()
            Return m_Median
        End Get
        Set(ByVal value As Double)
            m_Median = value
            NotifyPropertyChanged()
        End Set
    End Property

    Dim m_StringOfLastValues As String = ""

    <XmlElement(Order:=28)>
    <DataMember>
    <ShallowEqualPropertyAttribute(True, False)>
    Public Property StringOfLastValues() As String
        Get
            ' Filled by CalcMedian with each stacked value followed by a pipe. Its XML Order 28
            ' follows Median's 27, so Median's getter refreshes this field before it is written.
            Return m_StringOfLastValues
        End Get
        Set(ByVal value As String)
            m_StringOfLastValues = value
            NotifyPropertyChanged()
        End Set
    End Property

    <XmlElement(Order:=29)>
    <DataMember>
    Public ReadOnly Property TimeperiodMaxValue() As Double
        Get
            ' Starts at Double.MinValue and keeps the largest entry, parsed with the current
            ' culture like the LastValue text it came from; an empty stack leaves the seed and
            ' yields 0. A non-numeric entry ends the loop through the swallowed exception, and the
            ' maximum found so far is returned. Example: the stack 3, 7, 5 gives 7.
            Dim tmpResult As Double = Double.MinValue
            Try
                For Each myvalue In StackedLastValues
                    If tmpResult < Double.Parse(myvalue) Then
                        tmpResult = Double.Parse(myvalue)
                    End If
                Next
            Catch ex As Exception
            End Try
            If tmpResult = Double.MinValue Then tmpResult = 0
            Return tmpResult
        End Get
    End Property


    <XmlElement(Order:=30)>
    <DataMember>
    Public ReadOnly Property TimeperiodMinValue() As Double
        Get
            ' Mirror of TimeperiodMaxValue, seeded with Double.MaxValue: the stack 3, 7, 5 gives
            ' 3, and an empty stack gives 0.
            Dim tmpResult As Double = Double.MaxValue
            Try
                For Each myvalue In StackedLastValues
                    If tmpResult > Double.Parse(myvalue) Then
                        tmpResult = Double.Parse(myvalue)
                    End If
                Next
            Catch ex As Exception
            End Try
            If tmpResult = Double.MaxValue Then tmpResult = 0
            Return tmpResult
        End Get
    End Property

    Dim m_TimeperiodHistory As Integer = 0

    <XmlElement(Order:=31)>
    <DataMember>
    <ShallowEqualPropertyAttribute(True, False)>
    <clsAttDKPropType(enumDKProperties._timeperiodhistory, enumParseType.intParse, "TimeperiodHistory")>
    Public Property TimeperiodHistory() As Integer 'Denotes the amount of saved last values for timeperiod cycles
        Get
            Return m_TimeperiodHistory
        End Get
        Set(ByVal value As Integer)
            m_TimeperiodHistory = value
            ' Passes the size to StackedLastValues.Resetmaxsize; lastvalueupdate pushes only while
            ' the stack's _maxSize is positive, so 0 keeps the stack from collecting.
            StackedLastValues.Resetmaxsize(value)
            NotifyPropertyChanged()
        End Set
    End Property

    Function GetTargetNetworksAsList() As List(Of String)
        Dim tmpValue As New List(Of String)
        Try
            ' Splits the stored string anew on each call and returns a new list that callers may
            ' change without affecting this object; the empty tmpValue is returned only if the
            ' split throws.
            Return m_TargetNetworksString.Split({"|"}, StringSplitOptions.RemoveEmptyEntries).ToList
        Catch ex As Exception
        End Try
        Return tmpValue
    End Function


    ''' <summary>
    ''' Created in the FallBackZeit setter together with its Elapsed handler and Nothing until then;
    ''' uses outside that setter are gated by _fallbackallowed.
    ''' </summary>
    Private FallBackTimer As Timers.Timer 'Benötigt!

    Private _FallBackWert As Double

    <XmlElement(Order:=32)>
    <DataMember>
    <ShallowEqualPropertyAttribute(True, False)>
    <clsAttDKPropType(enumDKProperties._fallbackwert, enumParseType.doubleParse, "FallBackWert")>
    Public Property FallBackWert() As Double
        Get
#Disable Warning IDE0025 ' Code vereinfachen
            Return _FallBackWert
#Enable Warning IDE0025 ' Code vereinfachen
        End Get
        Set(ByVal value As Double)
            ' Changing it does not re-evaluate the timer; the comparison with LastValue happens on
            ' the next notifying value write or FallBackZeit write. Its XML Order 32 precedes
            ' FallBackZeit's 33, so on load the value is in place before FallBackZeit arms the
            ' timer and compares.
            _FallBackWert = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private _FallBackZeit As Long

    <XmlElement(Order:=33)>
    <DataMember>
    <ShallowEqualPropertyAttribute(True, False)>
    <clsAttDKPropType(enumDKProperties._fallbackzeit, enumParseType.longParse, "FallBackZeit")>
    Public Property FallBackZeit() As Long
        Get
#Disable Warning IDE0025 ' Code vereinfachen
            Return _FallBackZeit
#Enable Warning IDE0025 ' Code vereinfachen
        End Get
        Set(ByVal value As Long)
            _FallBackZeit = value
            ' Arming needs a positive time; zero or below leaves any timer and _fallbackallowed as
            ' they were. The handler is attached only when the timer is created, so repeated
            ' writes never add more Elapsed handlers.
            If Not PortingFromFramework.IsNothing(_FallBackWert) AndAlso _FallBackZeit > 0 Then
                If PortingFromFramework.IsNothing(FallBackTimer) Then
                    FallBackTimer = New System.Timers.Timer
                    AddHandler FallBackTimer.Elapsed, AddressOf FallBackTimer_Elapsed
                Else
                    FallBackTimerStop()
                End If
                ' FallBackZeit is in seconds and Timer.Interval in milliseconds, so 30 becomes
                ' 30000; the interval is set while the timer is stopped.
                FallBackTimer.Interval = _FallBackZeit * 1000
                _fallbackallowed = True
                ' Evaluates the current value right away, so the countdown starts if the point
                ' does not already show FallBackWert.
                ResetTimerOnLastValueChanged()
            End If
            NotifyPropertyChanged()
        End Set
    End Property
    ''' <summary>
    ''' Set once a positive FallBackZeit has created the timer; no member of this class sets it back
    ''' to False.
    ''' </summary>
    <XmlIgnore>
    Public _fallbackallowed As Boolean = False
    Private _InitWertVerwenden As Boolean

    <XmlElement(Order:=34)>
    <DataMember>
    <ShallowEqualPropertyAttribute(True, False)>
    <clsAttDKPropType(enumDKProperties._initwertverwenden, enumParseType.dontParse, "InitWertVerwenden")>
    Public Property InitWertVerwenden() As Boolean
        Get
#Disable Warning IDE0025 ' Code vereinfachen
            Return _InitWertVerwenden
#Enable Warning IDE0025 ' Code vereinfachen
        End Get
        Set(ByVal value As Boolean)
            _InitWertVerwenden = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private _InitWert As Double

    <XmlElement(Order:=35)>
    <DataMember>
    <ShallowEqualPropertyAttribute(True, False)>
    <clsAttDKPropType(enumDKProperties._initwert, enumParseType.doubleParse, "InitWert")>
    Public Property InitWert() As Double
        Get
#Disable Warning IDE0025 ' Code vereinfachen
            Return _InitWert
#Enable Warning IDE0025 ' Code vereinfachen
        End Get
        Set(ByVal value As Double)
            _InitWert = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private _ViewerVariable As Boolean

    <XmlElement(Order:=36)>
    <DataMember>
    <ShallowEqualPropertyAttribute(True, False)>
    <clsAttDKPropType(enumDKProperties._viewervariable, enumParseType.dontParse, "ViewerVariable")>
    Public Property ViewerVariable() As Boolean
        Get
#Disable Warning IDE0025 ' Code vereinfachen
            Return _ViewerVariable
#Enable Warning IDE0025 ' Code vereinfachen
        End Get
        Set(ByVal value As Boolean)
            _ViewerVariable = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private _ReadOnly As Boolean

    <XmlElement(Order:=37)>
    <DataMember>
    <ShallowEqualPropertyAttribute(True, False)>
    <clsAttDKPropType(enumDKProperties._readonly, enumParseType.dontParse, "ReadOnly")>
    Public Property [ReadOnly]() As Boolean
        Get
#Disable Warning IDE0025 ' Code vereinfachen
            Return _ReadOnly
#Enable Warning IDE0025 ' Code vereinfachen
        End Get
        Set(ByVal value As Boolean)
            _ReadOnly = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private _IsConfig As Boolean

    <XmlElement(Order:=38)>
    <DataMember>
    <ShallowEqualPropertyAttribute(True, False)>
    <clsAttDKPropType(enumDKProperties._isconfig, enumParseType.dontParse, "IsConfig")>
    Public Property IsConfig() As Boolean
        Get
#Disable Warning IDE0025 ' Code vereinfachen
            Return _IsConfig
#Enable Warning IDE0025 ' Code vereinfachen
        End Get
        Set(ByVal value As Boolean)
            _IsConfig = value
            NotifyPropertyChanged()
        End Set
    End Property


    Private Sub FallBackTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs)
        ' Stopping first makes the fallback fire once per countdown, even though a
        ' System.Timers.Timer repeats by default. Elapsed runs on a thread-pool thread, so
        ' FallBackHit handlers run there too and must marshal to a UI thread themselves.
        FallBackTimerStop()
        RaiseEvent FallBackHit(Me)
    End Sub

    Private Sub NotifyFallBackHit()
        RaiseEvent FallBackHit(Me)
    End Sub

    Private FallBackTimerLockObject As New Object

    ''' <summary>
    ''' Stop, start and restart share one lock, so a restart from a value write and a stop from the
    ''' Elapsed handler cannot interleave halfway.
    ''' </summary>
    Private Sub FallBackTimerStop()
        SyncLock FallBackTimerLockObject
            FallBackTimer.Stop()
        End SyncLock
    End Sub

    Private Sub FallBackTimerStart()
        SyncLock FallBackTimerLockObject
            FallBackTimer.Start()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Stop followed by Start begins a fresh full interval, which is how each new value other than
    ''' the fallback value pushes the fallback moment back.
    ''' </summary>
    Private Sub FallBackTimerRestart()
        SyncLock FallBackTimerLockObject
            FallBackTimer.Stop()
            FallBackTimer.Start()
        End SyncLock
    End Sub

#End Region

    ''' <summary>
    ''' The four views of the current value that are re-announced whenever the typed value or
    ''' valuetyp changes; NameOf ties three of them to their property names, while
    ''' SerialisationLastValue is spelled out.
    ''' </summary>
    Private Shared LastValueWrapperProperties As List(Of String) = New List(Of String) From {"SerialisationLastValue", NameOf(LastValue), NameOf(LastValueNoCulture), NameOf(LastValue2Double)}

    ''' <summary>
    ''' is caleld by Lastvalue() AFTER successfull setting
    ''' </summary>
    Private Sub NotifyValueChanged(<Runtime.CompilerServices.CallerMemberName> Optional info As String = Nothing)
        ' With LastValueTriggerEnabled False, both ValueChanged and the wrapper re-announcements
        ' are skipped, while the typed property's own PropertyChanged and the fallback timer reset
        ' still happen.
        If LastValueTriggerEnabled Then
            RaiseEvent ValueChanged(Me, New PropertyChangedEventArgs(info))

            'when there was a change (only incoming, but this is also the only way to trigger such a method) we do a wrapper prop change notification
            'this will as example update all property notifications for lastvalue (regardless which type we use)
            NotifyWrapperProperties()
        End If
    End Sub

    Private Sub NotifyWrapperProperties(Optional propertiesToNotify As List(Of String) = Nothing)
        ' Nothing selects the default list of wrapper names, and each name is raised as a separate
        ' PropertyChanged.
        If propertiesToNotify Is Nothing Then
            propertiesToNotify = LastValueWrapperProperties
        End If
        If Not propertiesToNotify Is Nothing Then
            If propertiesToNotify.Count > 0 Then
                For Each item In propertiesToNotify
                    NotifyPropertyChanged(item)
                Next
            End If
        End If
    End Sub

#Region "Datenbank"

    ''' <summary>
    ''' This function prepairs the TimeperiodDK
    ''' </summary>
    Public Sub CutDate()
        ' Passes the m_lastvalueupdate field rather than the lastvalueupdate property, so no stack
        ' push or notification happens here.
        DataKonfigTimeperiodHelpers.CutDate(Me.timePeriod, m_lastvalueupdate)
    End Sub

    Public Sub CalcMedian()
        Try
            ' Only Bool, Integer and Numeric reach the loop; for String, XAML, DateTime and _nix,
            ' m_Median and m_StringOfLastValues keep their last values.
            If valuetyp <> DataKonfigTyp._String AndAlso valuetyp <> DataKonfigTyp._XAML AndAlso valuetyp <> DataKonfigTyp._DateTime AndAlso valuetyp <> DataKonfigTyp._nix Then
                Dim c As Integer = StackedLastValues.Count
                Dim tmp As List(Of Object) = StackedLastValues.ReturnCopyedList
                Dim Summ As Double = 0
                m_StringOfLastValues = ""
                ' Computes the arithmetic mean of the stacked texts and rebuilds the pipe list
                ' from scratch. Example: entries 2, 4 and 9 give m_StringOfLastValues 2|4|9| and
                ' m_Median 5.
                For Each i In tmp
                    m_StringOfLastValues &= i.ToString & "|"
                    Summ += Double.Parse(CStr(i))
                Next
                ' An empty stack leaves Summ at 0, so m_Median becomes 0 without dividing by zero.
                If c > 0 Then
                    m_Median = Summ / c
                Else
                    m_Median = Summ
                End If

            End If
        Catch ex As Exception
            ' After a parse failure the error is logged, m_Median keeps its previous value, and
            ' m_StringOfLastValues holds only the entries before the failing one.
            LogError(ex, True)
        End Try
    End Sub

#Region "Interface Persistence.IVariable"

    Public Function GetIdentifier() As String Implements IDevOpsChangeable(Of clsDataKonfig).GetIdentifier
        Return sName
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable(Of clsDataKonfig).SetIdentifier
        ' Nothing or an empty array leaves sName unchanged; only the first element is used and any
        ' further ones are ignored.
        If identifierValues Is Nothing OrElse identifierValues.Length = 0 Then
            Exit Sub
        End If

        sName = identifierValues(0)
    End Sub

    Public Function ShallowEquals(other As clsDataKonfig) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsDataKonfig).ShallowEquals
        ' The result is either OneOf True or an UnequalPropertyValueInfo, as produced by
        ' ShallowCompareHelper.AreShallowEqual.
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable(Of clsDataKonfig).GetDevOpsSaveType
        Return DevOpsSaveType.Datakonfigs
    End Function
#End Region

#End Region

    ''' <summary>
    ''' SemaphoreSlim(1, 1) admits one holder at a time; it is excluded from all three serializers
    ''' and shared with copies made by Clone.
    ''' </summary>
    <XmlIgnore>
    <Newtonsoft.Json.JsonIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    Public ReadOnly Property WriteSemaphore As New Threading.SemaphoreSlim(1, 1)

    ''' <summary>
    ''' Each member other than _unknown is attached through clsAttDKPropType to exactly one property
    ''' of this class, which GetAttDKPropTypeInfo needs to build its dictionary; _unknown has no
    ''' property and yields Nothing there.
    ''' </summary>
    Public Enum enumDKProperties
        _unknown
        _bez
        _dezimalen
        _einheit
        _valuetyp
        _timeperiod
        _history
        _filterout
        _onlyonchange
        _time2change
        _onlyonchangelevel
        _minvalue
        _maxvalue
        _valuechangerange
        _valuechangetimerange
        _ignorevalues
        _routertargetnetwork
        _maxhistorycount
        _revisionssicher
        _timeperiodhistory
        _fallbackwert
        _fallbackzeit
        _initwertverwenden
        _initwert
        _viewervariable
        _readonly
        _isconfig
    End Enum

    ''' <summary>
    ''' Built on first use by GetAttDKPropTypeInfo and then shared by all instances.
    ''' </summary>
    Private Shared InfoClsAttDKPropType As Dictionary(Of clsDataKonfig.enumDKProperties, Reflection.PropertyInfo) = Nothing


    ''' <summary>
    ''' Signature of the entries in the WriteCheckList_* lists; both arguments are ByRef, so a check
    ''' may replace the DK or the input object that its caller holds.
    ''' </summary>
    Public Delegate Function DelegateCheckNoType(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean


    Public Shared Function GetAttDKPropTypeInfo(infoToFind As enumDKProperties) As Reflection.PropertyInfo
        Dim tmpResult As Reflection.PropertyInfo = Nothing
        Try
            If InfoClsAttDKPropType Is Nothing Then
                ' Keys are the attribute's _MyType. A second property with the same key would make
                ' ToDictionary throw; the error would then be logged, Nothing returned and the
                ' cache left as Nothing, so the next call builds it again.
                InfoClsAttDKPropType = GetType(clsDataKonfig).GetProperties.Where(Function(x) Attribute.IsDefined(x, GetType(clsAttDKPropType))).ToDictionary(Function(x) CType(x.GetCustomAttributes(GetType(clsAttDKPropType), True)?(0), clsAttDKPropType)._MyType, Function(y) y)
            End If

            If Not InfoClsAttDKPropType Is Nothing Then
                ' An enum value with no tagged property, such as _unknown, returns Nothing rather
                ' than throwing.
                If InfoClsAttDKPropType.ContainsKey(infoToFind) Then
                    tmpResult = InfoClsAttDKPropType.Item(infoToFind)
                End If
            End If

        Catch ex As Exception
            LogError(ex, True)
            tmpResult = Nothing
        End Try
        Return tmpResult
    End Function

    ''' <summary>
    ''' The last value of any value type as Double (DateTime as ticks)
    ''' </summary>
    <SkipValueCopyDuringReflectionAttribute(True)>
    <XmlIgnore>
    Public Property LastValue2Double() As Double
        Set(value As Double)
            ' Writes the backing fields directly: no before-value shift, no course update, no
            ' ValueChanged and no fallback timer reset, only PropertyChanged for LastValue2Double.
            ' Bool and Integer go through the string form of the Double, so 42.0 stores 42, while
            ' 3.7 does not parse and leaves the value unchanged.
            Select Case m_valuetyp
                Case DataKonfigTyp._Bool
                    Dim i As Integer = 0
                    If Integer.TryParse(value, i) Then
                        m_lastvaluebool = i
                    End If
                Case DataKonfigTyp._Integer
                    Dim l As Long = 0
                    If Long.TryParse(value, l) Then
                        m_lastvalueint = l
                    End If
                Case DataKonfigTyp._Numeric
                    m_lastvaluenumeric = value
                Case DataKonfigTyp._String
                    ' Text types store the Double formatted with the current culture.
                    m_lastvaluetext = value.ToString
                Case DataKonfigTyp._XAML
                    m_lastvaluetext = value.ToString
                Case DataKonfigTyp._DateTime
                    ' The Double is converted to a Long tick count and read as local time, the
                    ' inverse of the getter's Ticks.
                    m_lastvaluedatetime = New Date(value, DateTimeKind.Local)
            End Select
            NotifyPropertyChanged()
        End Set
        Get
            Try
                ' Text types return their numeric reading when IsNumeric accepts the text and
                ' otherwise fall through to 0.0; DateTime returns its Ticks. A failing conversion
                ' also yields 0.0.
                Select Case m_valuetyp
                    Case DataKonfigTyp._Bool
                        Return m_lastvaluebool
                    Case DataKonfigTyp._Integer
                        Return m_lastvalueint
                    Case DataKonfigTyp._Numeric
                        Return m_lastvaluenumeric
                    Case DataKonfigTyp._String
                        If PortingFromFramework.IsNumeric(m_lastvaluetext) Then Return CDbl(m_lastvaluetext)
                    Case DataKonfigTyp._XAML
                        If PortingFromFramework.IsNumeric(m_lastvaluetext) Then Return CDbl(m_lastvaluetext)
                    Case DataKonfigTyp._DateTime
                        Return m_lastvaluedatetime.Ticks
                    Case Else
                        Return 0.0
                End Select
            Catch ex As Exception
                Return 0.0
            End Try
            Return 0.0
        End Get
    End Property

    Private _LastValueTriggerEnabled As Boolean = True

    ''' <summary>
    ''' Gate read by NotifyValueChanged: False silences ValueChanged and the wrapper notifications
    ''' for every typed write until it is set back to True.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    <XmlIgnore>
    Public Property LastValueTriggerEnabled As Boolean
        Get
            Return _LastValueTriggerEnabled
        End Get
        Set
            _LastValueTriggerEnabled = Value
            NotifyPropertyChanged()
        End Set
    End Property

#Region "write actions"
    Public Event BeforeValueChanged As EventHandler(Of PropertyChangingWithValueEventArgs)

    Private Sub NotifyBeforeValueChanged(<Runtime.CompilerServices.CallerMemberName> Optional info As String = Nothing, Optional value As Object = Nothing)
        RaiseEvent BeforeValueChanged(Me, New PropertyChangingWithValueEventArgs(info, value))
    End Sub

    ''' <summary>
    ''' The check lists start as Nothing, not empty, so readers must test for Nothing before
    ''' iterating; no member of this class fills them.
    ''' </summary>
    <XmlIgnore>
    Public WriteCheckList_Bool As List(Of DelegateCheckNoType) = Nothing

    <XmlIgnore>
    Public WriteCheckList_Numeric As List(Of clsDataKonfig.DelegateCheckNoType) = Nothing

    <XmlIgnore>
    Public WriteCheckList_Integer As List(Of clsDataKonfig.DelegateCheckNoType) = Nothing

    <XmlIgnore>
    Public WriteCheckList_String As List(Of clsDataKonfig.DelegateCheckNoType) = Nothing

    <XmlIgnore>
    Public WriteCheckList_Blob As List(Of clsDataKonfig.DelegateCheckNoType) = Nothing

    <XmlIgnore>
    Public WriteCheckList_DateTime As List(Of clsDataKonfig.DelegateCheckNoType) = Nothing
#End Region

End Class
