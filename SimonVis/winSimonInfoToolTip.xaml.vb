' A small tooltip-style window that shows a text set by the caller and copies that text to the
' clipboard when the copy label is clicked. The label turns green or red to show whether the copy
' worked.
Imports PelroVan.WPF
Imports CommunityToolkit.Mvvm.Messaging
Imports CommunityToolkit.Mvvm.ComponentModel
Imports CommunityToolkit.Mvvm.Messaging.Messages
Imports PelroVan.WPF.Extensions.ClipboardExtensions
Imports SiMon_Languages
Imports SiMon_Logging
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Public Class winSimonInfoToolTip
    Public Sub New()
        InitializeComponent()
    End Sub
    Private Sub Window_MouseLeave(sender As Object, e As MouseEventArgs)
        Try
            ' The window is hidden rather than closed, so the same instance can be shown again
            ' with new text.
            Visibility = Visibility.Collapsed
        Catch ex As Exception

        End Try

    End Sub

    Private Sub VisChange() Handles Me.IsVisibleChanged
        Try
            ' Resets the copy label's colour on every visibility change, so green or red from an
            ' earlier copy does not carry over.
            lbCopy.Foreground = Brushes.Black
        Catch ex As Exception

        End Try
    End Sub
    Public Sub setText(txt As String)
        Try
            lbMain.Text = txt
        Catch ex As Exception

        End Try
    End Sub
    Private Sub Label_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)

        Dim text As String = lbMain.Text
        ' When the text is Nothing, nothing is copied and the label colour stays as it is.
        If text IsNot Nothing Then

            If ToClipboard(text) = True Then
                lbCopy.Foreground = Brushes.Green
            Else
                lbCopy.Foreground = Brushes.Red
            End If
        End If

    End Sub

End Class
