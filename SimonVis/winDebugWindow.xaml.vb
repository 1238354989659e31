' Shows log entries newest first in a list, and shows the full message of an entry on a second tab
' when it is double-clicked. The window uses the default view of the collection it is given, not a
' copy, so entries added to that ObservableCollection later are also shown in the sorted view.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Data

Public Class winDebugWindow
    Implements INotifyPropertyChanged

    Public Sub New(issueCollection As ObservableCollection(Of LoggingHelper))
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        ' Parameter checken
        If issueCollection Is Nothing Then Throw New ArgumentNullException(NameOf(issueCollection))

        Me.IssueCollectionView = CollectionViewSource.GetDefaultView(issueCollection)

        ' Sorts by Timestamp in descending order, so the latest entry is on top. The string must
        ' match a property of LoggingHelper.
        IssueCollectionView.SortDescriptions.Add(New SortDescription("Timestamp", ListSortDirection.Descending))
    End Sub

    Property IssueCollectionView As ICollectionView
        Get
            Return _IssueCollectionView
        End Get
        Set(value As ICollectionView)
            _IssueCollectionView = value
            RaisePropertyChanged()
        End Set
    End Property
    Private _IssueCollectionView As ICollectionView

    Public Property SelectedLoggingItem As LoggingHelper
            Get
                Return _SelectedLoggingItem
            End Get
            Set(value As LoggingHelper)
                _SelectedLoggingItem = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _SelectedLoggingItem As LoggingHelper

#Region "Events"

        ''' <summary>
        ''' Does nothing when no entry is selected. SelectedIndex 1 switches to the second tab,
        ''' where Detail_Editor shows the message.
        ''' </summary>
        Private Sub Item_ListView_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs)
            Dim selectedLog As LoggingHelper = Me.SelectedLoggingItem
            If selectedLog Is Nothing Then Return

            Detail_Editor.Text = selectedLog.FullMessage
            Issues_TabControl.SelectedIndex = 1
        End Sub

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub RaisePropertyChanged(<CallerMemberName> Optional ByVal propertyName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

#End Region
End Class
