' Fills a combo box from delimited value and display lists, preselects the entry matching a cached
' data configuration's last value, and posts user selections to the websocket sender. Items are
' built by LoadComboBoxValues, both when ValueList changes and on Loaded. Loaded then calls
' SetSelectedItemOnInitialLoad, which searches the items just built, so parsing must come first.
' The cache dictionary NewDKCacheDictionary, keyed by TargetDataKonfig, is the shared state. The
' selection handler reads the old value from it and sends the new one only when it differs.
Imports System.Collections.Concurrent
Imports SiMon_Classes
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Runtime.CompilerServices

''' <summary>
''' Interaction logic for simonComboBox.xaml
''' </summary>
Partial Public Class simonComboBox
    Inherits SimonControlBase

    Private m_DoActivityLog As Integer

    ''' <summary>
    ''' Item type for the combo box; its property names must match the strings assigned to
    ''' DisplayMemberPath and SelectedValuePath in LoadComboBoxValues.
    ''' </summary>
    Private Class clsSimonComboBoxItemsource
        Property DisplayName As String
        Property Value As String
    End Class

#Region "Dependencyproperties"
    ''' <summary>
    ''' Key into NewDKCacheDictionary; the change callback is empty, so changing the key after load
    ''' neither rebuilds nor reselects anything.
    ''' </summary>
    Public Shared ReadOnly TargetDataKonfigProperty As DependencyProperty =
            DependencyProperty.Register("TargetDataKonfig", GetType(String), GetType(simonComboBox),
                New FrameworkPropertyMetadata("",
                                              FrameworkPropertyMetadataOptions.AffectsRender,
                                              New PropertyChangedCallback(AddressOf TargetDataKonfigChanged)))
    Public Property TargetDataKonfig() As String
        Get
            Return GetValue(TargetDataKonfigProperty)
        End Get
        Set(ByVal value As String)
            SetValue(TargetDataKonfigProperty, value)
        End Set
    End Property
    Private Shared Sub TargetDataKonfigChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

    ''' <summary>
    ''' Raw list of selectable values; every change rebuilds the items through ValueListChanged.
    ''' </summary>
    Public Shared ReadOnly ValueListProperty As DependencyProperty =
            DependencyProperty.Register("ValueList", GetType(String), GetType(simonComboBox),
                New FrameworkPropertyMetadata("",
                                              FrameworkPropertyMetadataOptions.AffectsRender,
                                              New PropertyChangedCallback(AddressOf ValueListChanged)))
    Public Property ValueList() As String
        Get
            Return GetValue(ValueListProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ValueListProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Any exception while rebuilding is logged rather than propagated into the property system.
    ''' </summary>
    Private Shared Sub ValueListChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try
            Dim v = CType(d, simonComboBox)
            v.LoadComboBoxValues()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Display texts matching ValueList by position; the callback is empty, so a new display list
    ''' only shows after the next ValueList change or Loaded.
    ''' </summary>
    Public Shared ReadOnly DisplayValueListProperty As DependencyProperty =
            DependencyProperty.Register("DisplayValueList", GetType(String), GetType(simonComboBox),
                New FrameworkPropertyMetadata("",
                                              FrameworkPropertyMetadataOptions.AffectsRender,
                                              New PropertyChangedCallback(AddressOf DisplayValueListChanged)))
    Public Property DisplayValueList() As String
        Get
            Return GetValue(DisplayValueListProperty)
        End Get
        Set(ByVal value As String)
            SetValue(DisplayValueListProperty, value)
        End Set
    End Property
    Private Shared Sub DisplayValueListChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

    ''' <summary>
    ''' Only the value 1 enables activity logging in cb_SelectionChanged; every other value skips
    ''' it.
    ''' </summary>
    Public Shared ReadOnly DoActivityLogProperty As DependencyProperty =
            DependencyProperty.Register("DoActivityLog", GetType(Integer), GetType(simonComboBox),
                New FrameworkPropertyMetadata(0,
                                              FrameworkPropertyMetadataOptions.AffectsRender,
                                              New PropertyChangedCallback(AddressOf DoActivityLogChanged)))
    Public Property DoActivityLog() As Integer
        Get
            Return GetValue(DoActivityLogProperty)
        End Get
        Set(ByVal value As Integer)
            SetValue(DoActivityLogProperty, value)
        End Set
    End Property
    Private Shared Sub DoActivityLogChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

#End Region

#Region "Events"
    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub simonComboBox_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
    End Sub

    Private Sub simonComboBox_Loaded(sender As Object, e As EventArgs) Handles Me.Loaded
        ' Makes the cache dictionary the data context for this control's bindings.
        Me.DataContext = CacheInstance.NewDKCacheDictionary

        ' ValueList parsen
        LoadComboBoxValues()

        ' Default-Wert anzeigen
        SetSelectedItemOnInitialLoad()
    End Sub

    Private Sub cb_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cb.SelectionChanged
        Try
            ' A null selection carries no value to send and is ignored.
            If IsNothing(cb.SelectedItem) Then
                Exit Sub
            End If

            ' Send Change to WebsocketSender
            Dim ws = CacheInstance.WebsocketSender

            Dim dk As clsDataKonfig = Nothing
            ' If the key is not in the cache, nothing is logged or sent.
            If CacheInstance.NewDKCacheDictionary.TryGetValue(TargetDataKonfig, dk) Then
                Dim newvalue As String = cb.SelectedValue.ToString
                ' Skipping unchanged values also stops the preselection made on load, which picks
                ' the item equal to dk.LastValue, from being posted back.
                If newvalue = dk.LastValue Then Exit Sub
                ' The activity log receives the configuration name, the previous value and the new
                ' value.
                If DoActivityLog = 1 Then CacheInstance.DoActivityLogDKChange(dk.sName, dk.LastValue, newvalue, "")
                ws.PostDKToWebsocket(dk, newvalue, "")
            End If

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' '# und '| als Trennzeichen erlaubt
    ''' 
    ''' Damit sowohl ComboBoxDisplayvalue|...|... als auch ... #... #... funktioniert.
    ''' 
    ''' Bisher ging nur der Delimiter '|' für ComboBoxDisplayvalues, aber nicht bei Status. Dort konnte
    ''' zwar '#' als Delimiter verwendet werden, aber kein '|' in Statusbeschreibungen.
    ''' </summary>
    Private Sub LoadComboBoxValues()
        Dim ItemSourceList As New List(Of clsSimonComboBoxItemsource)

        ' '|' is tried first, and '#' is used only when '|' yields at most one entry. For example,
        ' "0#1#2" gives one entry with '|', so it is re-split into 0, 1, 2, while "a|b" keeps its
        ' two entries.
        Dim dVals = ValueList.Split("|"c, StringSplitOptions.RemoveEmptyEntries)
        If dVals.Count <= 1 Then
            dVals = ValueList.Split("#"c, StringSplitOptions.RemoveEmptyEntries)
        End If

        ' The display list picks its delimiter independently of the value list, so the two may use
        ' different separators.
        Dim displayVals = DisplayValueList.Split("|", StringSplitOptions.RemoveEmptyEntries)
        If displayVals.Count <= 1 Then
            displayVals = DisplayValueList.Split("#", StringSplitOptions.RemoveEmptyEntries)
        End If

        For i As Integer = 0 To dVals.Count - 1
            Dim Value = dVals(i)
            Dim DisplayName = Value
            ' A missing display text falls back to the value itself. For example, values "0|1|2"
            ' with display "Off|On" show Off, On and 2.
            If displayVals.Count >= i + 1 Then DisplayName = displayVals(i)
            ItemSourceList.Add(New clsSimonComboBoxItemsource With {.Value = Value, .DisplayName = DisplayName})
        Next

        cb.DisplayMemberPath = "DisplayName"
        cb.SelectedValuePath = "Value"
        cb.ItemsSource = ItemSourceList
    End Sub

    Private Sub SetSelectedItemOnInitialLoad()
        Dim lastValue = ""

        If Not String.IsNullOrWhiteSpace(TargetDataKonfig) Then
            ' The new instance is only a placeholder; TryGetValue overwrites dk.
            Dim dk As New clsDataKonfig
            If CacheInstance.NewDKCacheDictionary.TryGetValue(TargetDataKonfig, dk) Then

                ' A blank last value leaves the combo box without a selection.
                If Not String.IsNullOrWhiteSpace(dk.LastValue) Then
                    lastValue = dk.LastValue
                    ' The cast holds because LoadComboBoxValues always assigns a List(Of
                    ' clsSimonComboBoxItemsource).
                    Dim cbItemList As List(Of clsSimonComboBoxItemsource) = cb.ItemsSource
                    If cbItemList IsNot Nothing AndAlso cbItemList.Count > 0 Then
                        ' Takes the first item whose value equals the last value exactly as a
                        ' string; no match leaves the selection unchanged.
                        Dim selectItem = cbItemList.Find(Function(x) x.Value = lastValue)
                        If selectItem IsNot Nothing Then
                            cb.SelectedItem = selectItem
                        End If
                    End If
                End If
            End If
        End If

    End Sub

End Class
