' Shows or hides a container according to a numeric value taken from a cached data configuration.
' On load, VisibilityValue is bound to "[key].LastValue". Each change to it runs
' UpdateVisibilityContainer, which compares the number with the From and To bounds and writes the
' result to VisVal. Those bounds are parsed once in their own callbacks and kept in private
' fields, so changing a bound takes effect only at the next value change. Inverted swaps the shown
' and hidden states, and CollapsedInsteadOfHidden picks which hidden state is used.
' Ctrl+left-click shows the configuration key and bounds.
Imports SiMon_Classes
Imports System.Windows
Imports System.Windows.Input

Partial Public Class simonContainer
    Inherits SimonControlBase

    ''' <summary>
    ''' Cached parse results of VisibilityFrom/VisibilityTo; an IsSet flag of False means that bound
    ''' is ignored by UpdateVisibilityContainer, and the value is then 0.
    ''' </summary>
    Private _VisibilityFromIsSet As Boolean = False
    Private _VisibilityToIsSet As Boolean = False
    Private _VisibilityFromValue As Double = 0
    Private _VisibilityToValue As Double = 0

#Region "Dependencyproperties"

    ''' <summary>
    ''' Receives the computed visibility; its callback is empty, so it only carries the result,
    ''' starting as Visible.
    ''' </summary>
    Public Shared ReadOnly VisValProperty As DependencyProperty =
        DependencyProperty.Register("VisVal", GetType(Visibility), GetType(simonContainer),
            New FrameworkPropertyMetadata(Visibility.Visible,
                                          FrameworkPropertyMetadataOptions.AffectsRender,
                                          New PropertyChangedCallback(AddressOf VisValChanged)))
    Public Property VisVal() As Visibility
        Get
            Return GetValue(VisValProperty)
        End Get
        Set(ByVal value As Visibility)
            SetValue(VisValProperty, value)
        End Set
    End Property
    Private Shared Sub VisValChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

    ''' <summary>
    ''' Configuration key used to build the binding path in simonContainer_Loaded and shown in the
    ''' Ctrl+click info.
    ''' </summary>
    Public Shared ReadOnly VisibilityDataKonfigProperty As DependencyProperty =
        DependencyProperty.Register("VisibilityDataKonfig", GetType(String), GetType(simonContainer),
            New FrameworkPropertyMetadata("",
                                          FrameworkPropertyMetadataOptions.AffectsRender,
                                          New PropertyChangedCallback(AddressOf VisibilityDataKonfigChanged)))
    Public Property VisibilityDataKonfig() As String
        Get
            Return GetValue(VisibilityDataKonfigProperty)
        End Get
        Set(ByVal value As String)
            SetValue(VisibilityDataKonfigProperty, value)
        End Set
    End Property
    Private Shared Sub VisibilityDataKonfigChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

    Public Shared ReadOnly VisibilityValueProperty As DependencyProperty =
        DependencyProperty.Register("VisibilityValue", GetType(String), GetType(simonContainer),
            New FrameworkPropertyMetadata("",
                                          FrameworkPropertyMetadataOptions.AffectsRender,
                                          New PropertyChangedCallback(AddressOf VisibilityValueChanged)))
    Public Property VisibilityValue() As String
        Get
            Return GetValue(VisibilityValueProperty)
        End Get
        Set(ByVal value As String)
            SetValue(VisibilityValueProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Every new value re-evaluates visibility using the bounds cached at that moment.
    ''' </summary>
    Private Shared Sub VisibilityValueChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try
            Dim v = DirectCast(d, simonContainer)
            v.UpdateVisibilityContainer()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Shared ReadOnly VisibilityFromProperty As DependencyProperty =
        DependencyProperty.Register("VisibilityFrom", GetType(String), GetType(simonContainer),
            New FrameworkPropertyMetadata("",
                                          FrameworkPropertyMetadataOptions.AffectsRender,
                                          New PropertyChangedCallback(AddressOf VisibilityFromChanged)))
    Public Property VisibilityFrom() As String
        Get
            Return GetValue(VisibilityFromProperty)
        End Get
        Set(ByVal value As String)
            SetValue(VisibilityFromProperty, value)
        End Set
    End Property
    Private Shared Sub VisibilityFromChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try
            Dim c = DirectCast(d, simonContainer)
            Dim rawValue = e.NewValue

            ' A null or non-string value clears the lower bound instead of failing.
            If rawValue Is Nothing OrElse Not TypeOf rawValue Is String Then
                c._VisibilityFromIsSet = False
                c._VisibilityFromValue = 0
                Exit Sub
            End If

            Dim value As String = DirectCast(rawValue, String)
            Dim parsedValue As Double = 0
            ' A value that cannot be parsed also clears the bound, so the range check then ignores
            ' the lower limit.
            If Not TryParseDoubleForViewerCulture(value, parsedValue) Then
                c._VisibilityFromIsSet = False
                c._VisibilityFromValue = 0
                Exit Sub
            End If

            ' Only the cached fields change here; visibility is not recomputed until
            ' VisibilityValue changes.
            c._VisibilityFromIsSet = True
            c._VisibilityFromValue = parsedValue
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Shared ReadOnly VisibilityToProperty As DependencyProperty =
        DependencyProperty.Register("VisibilityTo", GetType(String), GetType(simonContainer),
            New FrameworkPropertyMetadata("",
                                          FrameworkPropertyMetadataOptions.AffectsRender,
                                          New PropertyChangedCallback(AddressOf VisibilityToChanged)))
    Public Property VisibilityTo() As String
        Get
            Return GetValue(VisibilityToProperty)
        End Get
        Set(ByVal value As String)
            SetValue(VisibilityToProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Same handling as VisibilityFromChanged, applied to the upper bound.
    ''' </summary>
    Private Shared Sub VisibilityToChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try
            Dim c = DirectCast(d, simonContainer)
            Dim rawValue = e.NewValue

            If rawValue Is Nothing OrElse Not TypeOf rawValue Is String Then
                c._VisibilityToIsSet = False
                c._VisibilityToValue = 0
                Exit Sub
            End If

            Dim value As String = DirectCast(rawValue, String)
            Dim parsedValue As Double = 0
            If Not TryParseDoubleForViewerCulture(value, parsedValue) Then
                c._VisibilityToIsSet = False
                c._VisibilityToValue = 0
                Exit Sub
            End If

            c._VisibilityToIsSet = True
            c._VisibilityToValue = parsedValue
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' When True, hidden states use Collapsed, which frees the layout space; otherwise Hidden,
    ''' which keeps it.
    ''' </summary>
    Public Shared ReadOnly CollapsedInsteadOfHiddenProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(CollapsedInsteadOfHidden), GetType(Boolean), GetType(simonContainer),
            New FrameworkPropertyMetadata(False,
                                          FrameworkPropertyMetadataOptions.AffectsRender,
                                          New PropertyChangedCallback(AddressOf CollapsedInsteadOfHiddenChanged)))
    Public Property CollapsedInsteadOfHidden() As Boolean
        Get
            Return GetValue(CollapsedInsteadOfHiddenProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(CollapsedInsteadOfHiddenProperty, value)
        End Set
    End Property
    Private Shared Sub CollapsedInsteadOfHiddenChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

    ''' <summary>
    ''' When True, the shown and hidden results of the range check are swapped.
    ''' </summary>
    Public Shared ReadOnly InvertedProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(Inverted), GetType(Boolean), GetType(simonContainer),
            New FrameworkPropertyMetadata(False,
                                          FrameworkPropertyMetadataOptions.AffectsRender,
                                          New PropertyChangedCallback(AddressOf InvertedChanged)))
    Public Property Inverted() As Boolean
        Get
            Return GetValue(InvertedProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(InvertedProperty, value)
        End Set
    End Property
    Private Shared Sub InvertedChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub
#End Region

    Private Sub userControl_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles userControl.MouseLeftButtonUp
        Try
            'show info on left-click and CTRL-key-down
            If (Keyboard.IsKeyDown(Key.LeftCtrl) Or Keyboard.IsKeyDown(Key.RightCtrl)) Then
                Dim str As String = ""
                str = "DataKonfig: " & VisibilityDataKonfig
                str += Environment.NewLine & "VisibilityFrom: " & VisibilityFrom
                str += Environment.NewLine & "VisibilityTo: " & VisibilityTo

                ' Converts the mouse position relative to this control into screen coordinates for
                ' the info popup.
                Dim p As Point = Me.PointToScreen(Mouse.GetPosition(Me))
                Me.ShowSimonInfoWithText(str, p)
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Updates the visibility of the container based on the current value
    ''' </summary>
    Friend Sub UpdateVisibilityContainer()
        Dim vi As Double = 0
        ' A value that does not parse as a number is treated as out of range, so it hides the
        ' container, or shows it when Inverted.
        If Not Double.TryParse(VisibilityValue, vi) Then
            VisVal = ApplyInversionIfParameterIsSet(GetCollapsedOrHidden)
            Exit Sub
        End If

        ' With neither bound set, any numeric value shows the container.
        If Not _VisibilityFromIsSet AndAlso Not _VisibilityToIsSet Then
            VisVal = ApplyInversionIfParameterIsSet(Visibility.Visible)
            Exit Sub
        End If

        ' Both bounds are inclusive. For example, with From=10 and To=20, the values 10 and 20 are
        ' visible, while 9.5 and 21 are hidden.
        If _VisibilityFromIsSet AndAlso _VisibilityFromValue > vi Then
            VisVal = ApplyInversionIfParameterIsSet(GetCollapsedOrHidden)
            Exit Sub
        End If

        If _VisibilityToIsSet AndAlso vi > _VisibilityToValue Then
            VisVal = ApplyInversionIfParameterIsSet(GetCollapsedOrHidden)
            Exit Sub
        End If

        VisVal = ApplyInversionIfParameterIsSet(Visibility.Visible)
    End Sub

    ''' <summary>
    ''' Returns the Visibility-Value specified by the user
    ''' </summary>
    ''' <returns>Collapsed or Hidden</returns>
    Private Function GetCollapsedOrHidden()
        ' The hidden state chosen by CollapsedInsteadOfHidden, used both for out-of-range values
        ' and for inverted in-range ones.
        Return If(CollapsedInsteadOfHidden, Visibility.Collapsed, Visibility.Hidden)
    End Function

    ''' <summary>
    ''' Inverts the visibility if the Inverted-Property is set
    ''' </summary>
    ''' <param name="actualVisibility">The actual Visibility</param>
    ''' <returns>Maybe-inverte visibility</returns>
    Private Function ApplyInversionIfParameterIsSet(actualVisibility As Visibility)
        If Not Inverted Then Return actualVisibility
        ' Inverted turns Visible into the configured hidden state and either hidden state into
        ' Visible. For example, with From=10 and a value of 5, the range check gives hidden, which
        ' becomes Visible.
        If actualVisibility = Visibility.Visible Then Return GetCollapsedOrHidden()
        Return Visibility.Visible
    End Function

    ''' <summary>
    ''' initialized binding of the user-control, when loaded
    ''' </summary>
    Private Sub simonContainer_Loaded(sender As Object, e As RoutedEventArgs)
        Try
            ' Binds against the indexer of the control's DataContext. For example, the key "Pump1"
            ' gives the path "[Pump1].LastValue", and each update then flows through
            ' VisibilityValueChanged.
            Me.SetBinding(VisibilityValueProperty, String.Format("[{0}].LastValue", Me.VisibilityDataKonfig))
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub
End Class
