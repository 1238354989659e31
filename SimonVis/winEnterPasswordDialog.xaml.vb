' Closes the dialog with DialogResult False from the OK button, the Cancel button and the Enter
' key. The constructor stores the cache it is given in _Cache.
Imports System.ComponentModel
Imports System.Windows.Input

Public Class winEnterPasswordDialog
    Private Shadows ReadOnly _Cache As clsCache

    Public Sub New(cache As clsCache)
        InitializeComponent()

        _Cache = cache
    End Sub

    Private Sub OK_Button_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        CloseWithoutResult()
    End Sub

    Private Sub CloseWithoutResult()
        DialogResult = False
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Clicked(sender As Object, e As System.Windows.RoutedEventArgs)
        DialogResult = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' Only Enter is handled. Any exception is logged and not passed on to the window.
    ''' </summary>
    Private Sub Window_KeyDown(sender As Object, e As Input.KeyEventArgs)
        Try

            Select Case e.Key
                Case Key.Enter
                    CloseWithoutResult()
            End Select
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub
End Class
