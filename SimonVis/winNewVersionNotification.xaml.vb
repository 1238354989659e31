' Shows the current and updated program versions taken from a VersionUpdate, and opens a hyperlink
' from the window in the system's default handler. Both versions are bindable properties that
' raise PropertyChanged when set.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports SiMon_Common.Models

Public Partial Class winNewVersionNotification
    Implements INotifyPropertyChanged

    Public Sub New(updateData As VersionUpdate)

        ' Dieser Aufruf ist erforderlich.
        InitializeComponent()

        ' Both values are copied once here. Later changes to updateData are not reflected in the
        ' window.
        Me.CurrentVersion = updateData.CurrentVersion
        Me.UpdatedVersion = updateData.UpdatedVersion

    End Sub

    Private Sub Hyperlink_RequestNavigate(sender As Object, e As Navigation.RequestNavigateEventArgs)
        Try
            ' With UseShellExecute set to True, the operating system opens the URL with its
            ' default handler instead of trying to start it as an executable.
            System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo(e.Uri.AbsoluteUri) With {.UseShellExecute = True})
        Catch ex As Exception
        End Try
        ' Marking the event handled stops WPF from navigating on its own. Any failure to start the
        ' handler is ignored, and the event is still marked handled.
        e.Handled = True
    End Sub

    Public Property CurrentVersion As Version
        Get
            Return _CurrentVersion
        End Get
        Set(value As Version)
            _CurrentVersion = value
            RaisePropertyChanged()
        End Set
    End Property
    Private _CurrentVersion As Version

    Public Property UpdatedVersion As Version
        Get
            Return _UpdatedVersion
        End Get
        Set(value As Version)
            _UpdatedVersion = value
            RaisePropertyChanged()
        End Set
    End Property
    Private _UpdatedVersion As Version

#Region "INotifyPropertyChanged"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub RaisePropertyChanged(<CallerMemberName> Optional ByVal propertyName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

#End Region
End Class
