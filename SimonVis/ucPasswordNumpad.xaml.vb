' Collects a code typed on on-screen buttons. Each digit button appends its Tag text to
' currentInput, and displayedInput shows that input masked or plain. Confirm compares the input
' with expectedInput: a match stops the timer and raises InputDone(True), while a mismatch turns
' displayColor red and starts a two-second DispatcherTimer that sets it back to black. Cancel
' raises InputDone(False). Every handler logs exceptions through Logging.LogError instead of
' letting them escape.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class ucPasswordNumpad
    Implements INotifyPropertyChanged

#Region "Events"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub NotifyPropertyChanged(<CallerMemberName> Optional name As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    ''' <summary>
    ''' The argument is Not wasCanceled, so callers must set wasCanceled before raising the event.
    ''' </summary>
    Public Event InputDone(wasSuccessful As Boolean)
    Private Sub RaiseInputDone()
        RaiseEvent InputDone(Not Me.wasCanceled)
    End Sub
#End Region

    ''' <summary>
    ''' Created on the first mismatched confirm and reused after that.
    ''' </summary>
    Private MyDispatcherTimer As System.Windows.Threading.DispatcherTimer = Nothing

#Region "Properties"
    ''' <summary>
    ''' Whitespace or Nothing input shows as empty. Mode 0 masks each character, so "123" shows as
    ''' "***", while mode 1 and any other value show the input as typed.
    ''' </summary>
    Public ReadOnly Property displayedInput As String
        Get
            If String.IsNullOrWhiteSpace(_currentInput) Then Return ""

            Select Case displayInput
                Case 0  ''''Stars only display
                    Return StrDup(currentInput.Length, "*")
                Case 1  ''''Character Only Display
                    Return currentInput
            End Select

            Return currentInput
        End Get
    End Property

    Private _currentInput As String
    Public Property currentInput() As String
        Get
            Return _currentInput
        End Get
        Set(value As String)
            ' Also raising displayedInput makes bindings to the masked text refresh, because that
            ' property has no field of its own.
            _currentInput = value
            Me.NotifyPropertyChanged("currentInput")
            Me.NotifyPropertyChanged("displayedInput")
        End Set
    End Property

    Private _expectedInput As String = ""
    ''' <summary>
    ''' Textinput which wait that the current input is the same
    ''' </summary>
    Public Property expectedInput() As String
        Get
            Return _expectedInput
        End Get
        Set(value As String)
            _expectedInput = value
            Me.NotifyPropertyChanged("expectedInput")
        End Set
    End Property

    Private _displayInput As Integer
    Public Property displayInput() As Integer
        Get
            Return _displayInput
        End Get
        Set(value As Integer)
            _displayInput = value
            Me.NotifyPropertyChanged("displayInput")
        End Set
    End Property

    Private _wasCanceled As Boolean
    Public Property wasCanceled() As Boolean
        Get
            Return _wasCanceled
        End Get
        Set(value As Boolean)
            _wasCanceled = value
            Me.NotifyPropertyChanged("wasCanceled")
        End Set
    End Property

    Private _displayColor As System.Windows.Media.Brush = Brushes.Black
    Public Property displayColor() As System.Windows.Media.Brush
        Get
            Return _displayColor
        End Get
        Set(value As System.Windows.Media.Brush)
            _displayColor = value
            Me.NotifyPropertyChanged("displayColor")
        End Set
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Each button carries its character in Tag, and a blank Tag adds nothing. A missing Tag or a
    ''' sender that is not a Button throws, and the error is only logged.
    ''' </summary>
    Private Sub NumberButton_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim tmpTagValue As String
            tmpTagValue = CType(sender, Button).Tag.ToString()

            If Not String.IsNullOrWhiteSpace(tmpTagValue) Then currentInput += tmpTagValue
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private Sub btConfirm_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' VB string comparison treats Nothing as empty, so with nothing typed and
            ' expectedInput still "" this test passes.
            If currentInput = expectedInput Then
                Me.wasCanceled = False
                StopDispatcherTimer()
                RaiseInputDone()
            Else
                Me.displayColor = Brushes.Red
                ' Restarting on each mismatch gives every wrong attempt a full two seconds of red.
                StartRestartDispatcherTimer()
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private Sub btCancel_Click(sender As Object, e As RoutedEventArgs)
        Try
            Me.wasCanceled = True
            RaiseInputDone()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private Sub btRemove_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Removes the last character, so "12" becomes "1" and "1" becomes an empty string,
            ' which then displays as empty.
            If Not String.IsNullOrWhiteSpace(currentInput) Then currentInput = currentInput.Remove(currentInput.Count - 1)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private Sub StartRestartDispatcherTimer()
        Try
            If IsNothing(MyDispatcherTimer) Then
                MyDispatcherTimer = New System.Windows.Threading.DispatcherTimer()
                MyDispatcherTimer.Interval = New TimeSpan(0, 0, 2)
                AddHandler MyDispatcherTimer.Tick, AddressOf MyDispatcherTimer_Tick
            Else
                ' Stopping before Start resets the interval, so the two seconds count from this
                ' call.
                StopDispatcherTimer()
            End If

            MyDispatcherTimer.Start()

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private Sub MyDispatcherTimer_Tick(sender As Object, e As EventArgs)
        Try
            ' A DispatcherTimer keeps ticking until it is stopped, so this runs every two seconds
            ' while the timer is enabled and sets black again each time.
            Me.displayColor = Brushes.Black
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Public so a host can stop the timer; does nothing before the timer exists or while it is
    ''' already stopped.
    ''' </summary>
    Public Sub StopDispatcherTimer()
        Try
            If Not IsNothing(MyDispatcherTimer) AndAlso MyDispatcherTimer.IsEnabled Then MyDispatcherTimer.Stop()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub
#End Region

End Class
