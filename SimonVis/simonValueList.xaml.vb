' Shows a scrolling list of the latest values for one DataKonfig looked up by name in the shared
' cache. On Loaded, the target string is parsed into a key and a value count. The matching
' DataKonfig is put into DkObj, and the history is fetched over the websocket sender into an
' ObservableCollection used as ItemsSource. Every later DkObj change then appends the current
' LastValue through DataKonfigChanged. The list must be assigned before that callback can add
' anything.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports SiMon_Classes

Partial Class simonValueList

#Region "Fields"

    Private m_DkObj As clsDataKonfig
    Private m_TargetDataKonfigs As String

    ''' <summary>
    ''' Changes to DkObj, including ones from bindings, run DataKonfigChanged, which appends to the
    ''' displayed list.
    ''' </summary>
    Public Shared ReadOnly DkObjProperty As DependencyProperty = DependencyProperty.Register(
                NameOf(DkObj), GetType(clsDataKonfig), GetType(simonValueList),
                New FrameworkPropertyMetadata(New clsDataKonfig(), FrameworkPropertyMetadataOptions.AffectsRender, AddressOf DataKonfigChanged))

    Public Shared ReadOnly TargetDataKonfigsProperty As DependencyProperty = DependencyProperty.Register(
                NameOf(TargetDataKonfigs), GetType(String), GetType(simonValueList))

    ''' <summary>
    ''' Used only when TargetDataKonfigs has no "|"; values outside 1 to 999 fall back to 1.
    ''' </summary>
    Public Shared ReadOnly NumberOfLastValuesProperty As DependencyProperty = DependencyProperty.Register(
                NameOf(NumberOfLastValues), GetType(Integer), GetType(simonValueList), New FrameworkPropertyMetadata(1))

#End Region 'Fields

#Region "Constructors"

    Public Sub New()
        InitializeComponent()
    End Sub

#End Region 'Constructors

#Region "Properties"

    ''' <summary>
    ''' Die DataKonfig
    ''' </summary>
    Public Property DkObj As clsDataKonfig
        Get
            Return DirectCast(GetValue(DkObjProperty), clsDataKonfig)
        End Get
        Set(value As clsDataKonfig)
            SetValue(DkObjProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Der Name, wenn nur eine Value angezeigt wird
    ''' </summary>
    Public Property TargetDataKonfigs As String
        Get
            Return DirectCast(GetValue(TargetDataKonfigsProperty), String)
        End Get
        Set(value As String)
            SetValue(TargetDataKonfigsProperty, value)
        End Set
    End Property

#End Region 'Properties

#Region "Methods"

    ''' <summary>
    ''' Runs on every DkObj change, including the assignment after a successful lookup in the
    ''' Loaded handler.
    ''' </summary>
    Private Shared Sub DataKonfigChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

        Try
            ' DependencyObject in benötigten Typ convertieren
            Dim ctl As simonValueList = CType(d, simonValueList)
            ' ItemsSource stays Nothing until the Loaded handler assigns it, so changes before
            ' then add nothing.
            Dim ls As ObservableCollection(Of clsWertMig) = ctl.lstMain.ItemsSource
            ' An empty list takes the value directly; otherwise only a value that differs
            ' from the last entry is added.
            If ctl.lstMain.ItemsSource IsNot Nothing AndAlso (ls.Count = 0 OrElse ls(ls.Count - 1).Wert <> ctl.DkObj.LastValue) Then
                ' The timestamp is the local time the change arrived, not a time carried by the
                ' DataKonfig.
                ls.Add(New clsWertMig With {.Datum = Date.Now, .Wert = ctl.DkObj.LastValue})
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Die Anzahl der anzuzeigenden letzen Werte
    ''' </summary>
    Public Property NumberOfLastValues As Integer
        Get
            Return DirectCast(GetValue(NumberOfLastValuesProperty), Integer)
        End Get
        Set(value As Integer)
            SetValue(NumberOfLastValuesProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Checks if the target contains a number of last values, that should be displayed
    ''' </summary>
    ''' <returns></returns>
    Private Function EvaluateDataKonfigAndLastValue() As (outDataKonfig As String, numberOfLastValues As Integer)
        ' Stays 1 when the count part is empty or not a number.
        Dim retNumberOfLastValues As Integer = 1
        Dim retDataKonfig As String

        ' "Name|5" gives ("Name", 5), "Name|*" gives 999, and "Name|" or "Name|abc" gives 1. Text
        ' after a second "|" is ignored. A parsed number is taken as is, without the 1 to 999
        ' check used for the property.
        If TargetDataKonfigs.Contains("|") Then
            Dim DKLastValue = TargetDataKonfigs.Split("|", StringSplitOptions.None)
            retDataKonfig = DKLastValue(0)
            Dim lastValueNumberAsString = DKLastValue(1)
            If Not String.IsNullOrWhiteSpace(lastValueNumberAsString) Then
                If lastValueNumberAsString.Equals("*") Then
                    retNumberOfLastValues = 999
                Else
                    Dim temp As Integer = 0
                    If Integer.TryParse(lastValueNumberAsString, temp) Then
                        retNumberOfLastValues = temp
                    End If
                End If
            End If
        Else
            retDataKonfig = TargetDataKonfigs
            ' For example, NumberOfLastValues = 0 or 1500 gives 1, and 20 gives 20.
            If 0 < NumberOfLastValues AndAlso NumberOfLastValues <= 999 Then
                retNumberOfLastValues = NumberOfLastValues
            End If
        End If

        Return (retDataKonfig, retNumberOfLastValues)
    End Function

    Private Async Sub userControl_Loaded(sender As Object, e As RoutedEventArgs) Handles userControl.Loaded

        Try
            ' With a blank target nothing is loaded and ItemsSource stays Nothing, so the control
            ' stays empty for good.
            If Not String.IsNullOrWhiteSpace(TargetDataKonfigs) Then
                Dim curCache = CacheInstance
                Dim websocketSender As IViewerWebsocketSender = curCache.WebsocketSender
                Dim valueTupleForDKAndLastValueNumber = EvaluateDataKonfigAndLastValue()
                Dim curTargetDataKonfig = valueTupleForDKAndLastValueNumber.outDataKonfig
                Dim curNumberOfLastValues = valueTupleForDKAndLastValueNumber.numberOfLastValues

                ' The TryGetValue below writes its result into a local; DkObj is set only
                ' when the key is found.
                Dim lsWerte = New ObservableCollection(Of clsWertMig)
                Dim foundDk As clsDataKonfig = Nothing
                ' Try to get name for DK
                If curCache.NewDKCacheDictionary.TryGetValue(curTargetDataKonfig, foundDk) Then
                    ' This assignment runs DataKonfigChanged. On a first load ItemsSource is still
                    ' unset here, so no entry is added twice with the fetched history.
                    DkObj = foundDk

                    lbDK.Content = DkObj.bez
                    ' The blocking request runs on a worker thread, and execution comes back to
                    ' the UI thread after the Await, so lbDK and lstMain can be set afterwards.
                    Dim retListe = Await Task.Run(Function() websocketSender.RequestValueListAndWaitForAnswer(curTargetDataKonfig, curNumberOfLastValues, Nothing, 60))
                    ' A Nothing answer leaves the empty collection, so later changes still have a
                    ' list to append to.
                    If retListe IsNot Nothing Then
                        lsWerte = New ObservableCollection(Of clsWertMig)(retListe)
                    End If
                Else
                    ' An unknown key shows the name wrapped in "$" signs, and the list stays empty
                    ' and is never updated.
                    lbDK.Content = $"${curTargetDataKonfig}$"
                End If
                ' The collection is assigned only after the fetch ends, so DataKonfigChanged
                ' starts appending from here on.
                lstMain.ItemsSource = lsWerte
            End If
        Catch ex As Exception
            ' Logging here keeps exceptions from leaving this Async Sub, which has no caller to
            ' receive them.
            Logging.LogError(ex)
        End Try
    End Sub

    Private Sub userControl_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles userControl.MouseLeftButtonUp
        Try

            ' Only a Ctrl+click shows the info popup, with the raw target string including any
            ' "|count" part, at the pointer's screen position.
            If (Input.Keyboard.IsKeyDown(Input.Key.LeftCtrl) Or Input.Keyboard.IsKeyDown(Input.Key.RightCtrl)) Then
                Dim text = ""
                text = "DataKonfig: " & TargetDataKonfigs
                Dim point As System.Windows.Point = PointToScreen(Input.Mouse.GetPosition(Me))

                ShowSimonInfoWithText(text, point)
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

#End Region 'Methods

End Class
