' Edits one string in a dialog. The caller passes the starting value and, after the dialog closes,
' reads CurrentValue and DialogResult. OK copies the edited text back and sets DialogResult to
' True. Cancel sets it to False and leaves CurrentValue as it was passed in.
Imports SiMon_Languages
Imports System.Windows
Public Class winStringEdit
    Public CurrentValue As String = ""

    Private Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(input As String)
        InitializeComponent()

        CurrentValue = input

        tbString.Text = CurrentValue
    End Sub

    Private Sub btOk_Click(sender As Object, e As RoutedEventArgs) Handles btOk.Click
        Try
            ' CurrentValue is updated before DialogResult is set, so the caller sees the edit as
            ' soon as the dialog returns True.
            CurrentValue = tbString.Text
            Me.DialogResult = True
            Me.Close()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub btAbbruch_Click(sender As Object, e As RoutedEventArgs) Handles btAbbruch.Click
        Try
            Me.DialogResult = False
            Me.Close()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub
End Class
