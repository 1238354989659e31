' Shows a password numpad control in its own window and closes the window once the control reports
' that input is finished. The constructor gives the control the expected input and display value
' and subscribes to its completion event; closing stops the control's timer.
Imports System.ComponentModel
Imports SiMon_Classes
Imports SiMon_Languages

Public Class winPasswordNumpad
    Private Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(input As String, displayInput As Integer)

        InitializeComponent()

        ucpwnumpad.expectedInput = input
        ucpwnumpad.displayInput = displayInput
        AddHandler ucpwnumpad.InputDone, AddressOf ucpwnumpad_done
    End Sub

    ''' <summary>
    ''' The window closes on success and on failure alike, because wasSuccessful is never checked.
    ''' </summary>
    Private Sub ucpwnumpad_done(wasSuccessful As Boolean)
        Try
            Me.Close()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub Window_Closing(sender As Object, e As CancelEventArgs)
        Try
            ucpwnumpad.StopDispatcherTimer()
            ucpwnumpad = Nothing
        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

End Class
