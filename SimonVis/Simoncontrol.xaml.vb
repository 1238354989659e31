' Implements a control whose click writes new values to the cache entries named in
' TargetDataKonfig. The new value is either a configured FixedValue or the entry's last value
' shifted by ValueStep and clamped to MinValue/MaxValue. ValueStep, MinValue and MaxValue are
' strings that the change callbacks parse into private double/flag pairs, which the step methods
' read later. A click without Ctrl goes through StartControlAction to one of two modes: master
' mode derives one value from the first entry and sends it to all entries, and individual mode
' gives each entry its own value. Each change is logged, activity-logged when DoActivityLog is 1,
' and posted over the websocket sender.
Imports Simon_MobileAppWebsocketVBHandler
Imports SiMon_DataValue.DataValue
Imports SiMon_Classes
Imports SiMon_Classes.modCultureExtensions
Imports SiMon_Common.ViewerExtensions
Imports System.Text
Imports System.Windows
Imports System.Windows.Input

Partial Public Class simonControl
    Inherits SimonControlBase

    ''' <summary>
    ''' _ParsedValueStep stays 0 when ValueStep is blank or unparsable, so steps then leave values
    ''' unchanged. The step methods add it without checking _ValueStepIsSet.
    ''' </summary>
    Private _ParsedValueStep As Double
    Private _ValueStepIsSet As Boolean

    ''' <summary>
    ''' Each IsSet flag tells ApplyMinMaxFilter whether its bound applies. A bound that fails to
    ''' parse counts as absent, not as zero.
    ''' </summary>
    Private _MinValueIsSet As Boolean
    Private _ParsedMinValue As Double
    Private _MaxValueIsSet As Boolean
    Private _ParsedMaxValue As Double

    Private m_DoActivityLog As Integer

    Public Shared ReadOnly IsMasterProperty As DependencyProperty = DependencyProperty.Register("IsMaster", GetType(Integer), GetType(simonControl), New FrameworkPropertyMetadata(0, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf IsMasterChanged))
    ''' <summary>
    ''' TargetDataKonfig is a pipe-separated list of cache keys. When the value change runs, blank
    ''' and whitespace-only items are dropped and the rest are trimmed.
    ''' </summary>
    Public Shared ReadOnly TargetDataKonfigProperty As DependencyProperty = DependencyProperty.Register("TargetDataKonfig", GetType(String), GetType(simonControl), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf TargetDataKonfigChanged))
    Public Shared ReadOnly ValueStepProperty As DependencyProperty = DependencyProperty.Register("ValueStep", GetType(String), GetType(simonControl), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf ValueStepChanged))
    Public Shared ReadOnly MaxValueProperty As DependencyProperty = DependencyProperty.Register("MaxValue", GetType(String), GetType(simonControl), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf MaxValueChanged))
    Public Shared ReadOnly MinValueProperty As DependencyProperty = DependencyProperty.Register("MinValue", GetType(String), GetType(simonControl), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf MinValueChanged))
    ''' <summary>
    ''' A FixedValue with non-whitespace text replaces the step logic and is sent exactly as typed,
    ''' with no parsing or clamping.
    ''' </summary>
    Public Shared ReadOnly FixedValueProperty As DependencyProperty = DependencyProperty.Register("FixedValue", GetType(String), GetType(simonControl), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf FixedValueChanged))
    Public Shared ReadOnly DoActivityLogProperty As DependencyProperty = DependencyProperty.Register("DoActivityLog", GetType(Integer), GetType(simonControl), New FrameworkPropertyMetadata(0, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf DoActivityLogChanged))

    Public ReadOnly Property HasFixedValue As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(FixedValue)
        End Get
    End Property

    Public Property IsMaster() As Integer
        Get
            Return CInt(GetValue(IsMasterProperty))
        End Get
        Set(ByVal value As Integer)
            SetValue(IsMasterProperty, value)
        End Set
    End Property

    Private Shared Sub IsMasterChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

    End Sub

    Public Property TargetDataKonfig() As String
        Get
            Return CStr(GetValue(TargetDataKonfigProperty))
        End Get
        Set(ByVal value As String)
            SetValue(TargetDataKonfigProperty, value)
        End Set
    End Property

    Private Shared Sub TargetDataKonfigChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

    End Sub

    Public Property ValueStep() As String
        Get
            Return CStr(GetValue(ValueStepProperty))
        End Get
        Set(ByVal value As String)
            SetValue(ValueStepProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Runs on every ValueStep change, so the parsed step is current when a click arrives. Blank or
    ''' unparsable text resets the step to 0 and clears the flag. Parsing uses NumberStyles.Any with
    ''' SimonControlBase._ViewerInputCulture, so the decimal and group separators come from that
    ''' culture, not from the machine's current culture.
    ''' </summary>
    Private Shared Sub ValueStepChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try
            Dim userControl As simonControl = CType(d, simonControl)
            Dim valueStep As String = CStr(e.NewValue)

            If String.IsNullOrWhiteSpace(valueStep) Then
                userControl._ParsedValueStep = 0.0
                userControl._ValueStepIsSet = False
                Return
            End If

            ' try parse valuestep with the viewer input culture
            Dim parsedValueStepDouble As Double = 0
            If Not Double.TryParse(valueStep, Globalization.NumberStyles.Any, SimonControlBase._ViewerInputCulture, parsedValueStepDouble) Then
                userControl._ParsedValueStep = 0.0
                userControl._ValueStepIsSet = False
            Else
                userControl._ParsedValueStep = parsedValueStepDouble
                userControl._ValueStepIsSet = True
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Property MaxValue() As String
        Get
            Return CStr(GetValue(MaxValueProperty))
        End Get
        Set(ByVal value As String)
            SetValue(MaxValueProperty, value)
        End Set
    End Property

    Private Shared Sub MaxValueChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try
            Dim userControl As simonControl = CType(d, simonControl)
            ' MinValue and MaxValue share ParseValue, which writes straight into this control's
            ' fields through ByRef.
            ParseValue(e.NewValue, userControl._ParsedMaxValue, userControl._MaxValueIsSet)

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Property MinValue() As String
        Get
            Return CStr(GetValue(MinValueProperty))
        End Get
        Set(ByVal value As String)
            SetValue(MinValueProperty, value)
        End Set
    End Property

    Private Shared Sub MinValueChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try
            Dim userControl As simonControl = CType(d, simonControl)
            ParseValue(e.NewValue, userControl._ParsedMinValue, userControl._MinValueIsSet)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the parse result into the passed field and flag. On a failed parse both are reset, so
    ''' an earlier valid bound is dropped rather than kept. If the cast to String throws, the error
    ''' is logged and both stay as they were, because the throw comes before any assignment.
    ''' </summary>
    Private Shared Sub ParseValue(newValue As Object, ByRef valueToChange As Double, ByRef IsSetProperty As Boolean)
        Try
            Dim valueText As String = DirectCast(newValue, String)

            Dim parsedValue As Double = 0
            If Not TryParseDoubleForViewerCulture(valueText, parsedValue) Then

                valueToChange = 0.0
                IsSetProperty = False
            Else
                valueToChange = parsedValue
                IsSetProperty = True
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Property FixedValue() As String
        Get
            Return CStr(GetValue(FixedValueProperty))
        End Get
        Set(ByVal value As String)
            SetValue(FixedValueProperty, value)
        End Set
    End Property

    Private Shared Sub FixedValueChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

    End Sub

    Public Property DoActivityLog() As Integer
        Get
            Return CInt(Me.GetValue(DoActivityLogProperty))
        End Get
        Set(ByVal value As Integer)
            SetValue(DoActivityLogProperty, value)
        End Set
    End Property

    Private Shared Sub DoActivityLogChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

    End Sub

    ''' <summary>
    ''' A Ctrl-click only shows information; any other left click starts the value change.
    ''' Exceptions are logged, so a failure midway leaves earlier posts already sent.
    ''' </summary>
    Private Sub userControl_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles userControl.MouseLeftButtonUp
        Try
            If Keyboard.IsKeyDown(Key.LeftCtrl) Or Keyboard.IsKeyDown(Key.RightCtrl) Then
                ShowToolTip()
            Else
                StartControlAction()
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Lists the raw property strings, not the parsed values, so an unparsable MaxValue still shows
    ''' its text here. This split keeps empty items, unlike the split in the action methods.
    ''' </summary>
    Private Sub ShowToolTip()
        Dim datk() As String = userControl.GetValue(TargetDataKonfigProperty).ToString.Split("|", StringSplitOptions.None)

        Dim toolTipBuilder As New StringBuilder()

        For Each dkString In datk
            toolTipBuilder.Append("DataKonfig: ").AppendLine(dkString)
        Next

        toolTipBuilder.Append("IsMaster: ").AppendLine(IsMaster.ToString())
        toolTipBuilder.Append("ValueStep: ").AppendLine(ValueStep)
        toolTipBuilder.Append("MaxValue: ").AppendLine(MaxValue)
        toolTipBuilder.Append("MinValue: ").AppendLine(MinValue)
        toolTipBuilder.Append("FixedValue: ").AppendLine(FixedValue)

        Dim toolTipText = toolTipBuilder.ToString()
        Dim screenPointPosition As Point = PointToScreen(Mouse.GetPosition(Me))

        ShowSimonInfoWithText(toolTipText, screenPointPosition)
    End Sub

    ''' <summary>
    ''' IsMaster values other than 0 and 1 make the click do nothing.
    ''' </summary>
    Friend Sub StartControlAction()
        Dim websocketSender = CacheInstance.WebsocketSender
        If IsMaster = 1 Then
            ChangeValuesBasedOnMasterDK(websocketSender)

        ElseIf IsMaster = 0 Then
            ChangeValuesIndividually(websocketSender)
        End If
    End Sub

    ''' <summary>
    ''' The value is derived once from the first listed name and posted to every listed name.
    ''' Example: with names "A|B", A an integer 4, ValueStep 3 and MaxValue 6, 4+3=7 is clamped to
    ''' 6, and "6" goes to both A and B whatever B held.
    ''' </summary>
    Private Sub ChangeValuesBasedOnMasterDK(websocketSender As IViewerWebsocketSender)
        Dim datkStringList As String = TargetDataKonfig
        If String.IsNullOrWhiteSpace(datkStringList) Then Return
        Dim datkNames As String() = datkStringList.Split("|", StringSplitOptions.RemoveEmptyEntries Or StringSplitOptions.TrimEntries)
        If datkNames Is Nothing OrElse datkNames.Length = 0 Then Return

        Dim masterDataKonfigName As String = datkNames(0)
        Dim masterDatakonfig As clsDataKonfig = Nothing

        ' If the first name is missing from the cache, no entry is changed.
        If CacheInstance.NewDKCacheDictionary.TryGetValue(masterDataKonfigName, masterDatakonfig) Then

            ' Ermittle Werte basierend auf Masterdatakonfig. Wenn inadäquat, verlasse sub
            Dim newTargetValueString As String = ApplyControlValue(masterDatakonfig)
            ' Nothing comes back for value types outside the four handled ones when no FixedValue
            ' is set. In that case no entry is touched.
            If newTargetValueString Is Nothing Then
                CacheInstance.TryDKLog($"Invalid control values for master datakonfig {masterDataKonfigName}, skip setting dks")
                Return
            End If

            For Each dkName In datkNames
                Dim dk As clsDataKonfig = Nothing
                ' Names not found in the cache are skipped without a log line.
                If CacheInstance.NewDKCacheDictionary.TryGetValue(dkName, dk) Then

                    Dim message As String = String.Format(SiMon_Languages.Resources.user_dk_changes, CacheInstance.UserName, dk.sName, dk.LastValue, newTargetValueString)
                    CacheInstance.TryDKLog(message)
                    If DoActivityLog = 1 Then
                        CacheInstance.DoActivityLogDKChange(dk.sName, dk.LastValue, newTargetValueString, "")
                    End If
                    websocketSender.PostDKToWebsocket(dk, newTargetValueString, "")
                End If
            Next

        End If

    End Sub

    ''' <summary>
    ''' Each entry is stepped from its own last value. An entry whose type cannot be stepped is
    ''' logged and skipped, and the rest still get their values.
    ''' </summary>
    Private Sub ChangeValuesIndividually(websocketSender As IViewerWebsocketSender)
        Dim datkStringList As String = TargetDataKonfig
        If String.IsNullOrWhiteSpace(datkStringList) Then Return
        Dim datkNames As String() = datkStringList.Split("|", StringSplitOptions.RemoveEmptyEntries Or StringSplitOptions.TrimEntries)
        If datkNames Is Nothing OrElse datkNames.Length = 0 Then Return

        For Each datkName In datkNames
            Dim datakonfig As clsDataKonfig = Nothing
            If CacheInstance.NewDKCacheDictionary.TryGetValue(datkName, datakonfig) Then

                Dim newTargetValueString As String = ApplyControlValue(datakonfig)
                If newTargetValueString Is Nothing Then
                    CacheInstance.TryDKLog($"Invalid control values for datakonfig {datkName}, skip setting value")
                    Continue For
                End If

                Dim message As String = String.Format(SiMon_Languages.Resources.user_dk_changes, CacheInstance.UserName, datakonfig.sName, datakonfig.LastValue, newTargetValueString)
                CacheInstance.TryDKLog(message)
                If DoActivityLog = 1 Then
                    CacheInstance.DoActivityLogDKChange(datakonfig.sName, datakonfig.LastValue, newTargetValueString, "")
                End If
                websocketSender.PostDKToWebsocket(datakonfig, newTargetValueString, "")

            End If
        Next
    End Sub

    ''' <summary>
    ''' FixedValue wins over ValueStep whenever it holds non-whitespace text.
    ''' </summary>
    Private Function ApplyControlValue(dk As clsDataKonfig) As String
        Dim valueAsString As String

        If HasFixedValue Then
            valueAsString = FixedValue
        Else
            valueAsString = ApplyValueStep(dk)
        End If

        Return valueAsString
    End Function

    ''' <summary>
    ''' Picks the step overload by the entry's valuetyp. Numeric results are formatted with
    ''' ToWebsocketString, the others with ToString.
    ''' </summary>
    Private Function ApplyValueStep(dk As clsDataKonfig) As String

        Select Case dk.valuetyp
            Case clsDataKonfig.DataKonfigTyp._Integer
                Return ApplyValueStep(dk.lastvalueint).ToString
            Case clsDataKonfig.DataKonfigTyp._Bool
                Return ApplyValueStep(dk.lastvaluebool).ToString
            Case clsDataKonfig.DataKonfigTyp._Numeric
                Return ApplyValueStep(dk.lastvaluenumeric).ToWebsocketString
            Case clsDataKonfig.DataKonfigTyp._DateTime
                Return ApplyValueStep(dk.lastvaluedatetime).ToString
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' The sum is computed in Double, clamped, and then converted back. CInt rounds half to even,
    ''' so 2 + 0.5 = 2.5 becomes 2 and 3 + 0.5 = 3.5 becomes 4. A clamped result outside the Integer
    ''' range throws OverflowException, which the click handler logs.
    ''' </summary>
    Private Function ApplyValueStep(value As Integer) As Integer
        Dim newTargetValue As Double = value + Me._ParsedValueStep
        Return CInt(ApplyMinMaxFilter(newTargetValue))
    End Function

    Private Function ApplyValueStep(value As Long) As Long
        Dim newTargetValue As Double = value + Me._ParsedValueStep
        Return CLng(ApplyMinMaxFilter(newTargetValue))
    End Function

    ''' <summary>
    ''' Numeric values keep the fractional result. For example, 1.2 with step 0.5 and MaxValue 1.5
    ''' gives 1.7, clamped to 1.5.
    ''' </summary>
    Private Function ApplyValueStep(value As Double) As Double
        Dim newTargetValue As Double = value + Me._ParsedValueStep
        Return ApplyMinMaxFilter(newTargetValue)
    End Function

    ''' <summary>
    ''' Dates move by ValueStep days, fractions included (0.5 adds 12 hours), and are not clamped by
    ''' MinValue or MaxValue.
    ''' </summary>
    Private Function ApplyValueStep(value As Date) As Date
        Return value.AddDays(Me._ParsedValueStep)
    End Function

    ''' <summary>
    ''' Wendet die in der XAML konfigurierten Min und Max Value an
    ''' </summary>
    Private Function ApplyMinMaxFilter(ByVal doubleValue As Double) As Double
        ' Min is applied before Max, so when both are set and MinValue exceeds MaxValue the result
        ' is always MaxValue. With Min 10, Max 5 and value 3, the 3 becomes 10 and then 5.
        If Me._MinValueIsSet AndAlso doubleValue < Me._ParsedMinValue Then
            ' minValue is configured, and the targetValue is below it. Adjust targetValue to MinValue
            doubleValue = Me._ParsedMinValue
        End If
        If Me._MaxValueIsSet AndAlso doubleValue > Me._ParsedMaxValue Then
            ' maxValue is configured, and the targetValue is above it. Adjust targetValue to MaxValue
            doubleValue = Me._ParsedMaxValue
        End If
        Return doubleValue
    End Function

End Class
