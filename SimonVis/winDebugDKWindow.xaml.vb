' Lists a snapshot of data configuration entries, sorted by sName and filtered by the text in
' textBox1, and opens a detail control for the entry that is double-clicked. The constructor
' copies the dictionary values into DKCollectionList and attaches Filter to its default collection
' view. Each KeyUp in textBox1 refreshes that view, which runs Filter again for every entry. A
' double-click builds a ucDebugDKDetail for SelectedDK and sets ShowDetails to True. That
' control's WantsToClose event sets ShowDetails back to False. Each property setter raises
' PropertyChanged, so bound controls update.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Data
Imports SiMon_Classes

Public Class winDebugDKWindow
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' The null check runs after InitializeComponent. Because the values are copied with ToList,
    ''' entries added to the dictionary later do not appear in this window.
    ''' </summary>
    Public Sub New(DKCollection As clsObservableConcurrentDictionary(Of String, clsDataKonfig))
        InitializeComponent()

        ' DKCollection genutzt für die Items
        If DKCollection Is Nothing Then Throw New ArgumentNullException(NameOf(DKCollection))

        ' Fülle Kopie-Collection als Liste für die ListView
        DKCollectionList = DKCollection.Values.ToList

        ' Ansicht mit Sortierung und Filter
        DKCollectionView = CollectionViewSource.GetDefaultView(DKCollectionList)

        ' The sort uses the property named by the string, so it must match a property of
        ' clsDataKonfig. Entries are ordered A to Z by that name.
        DKCollectionView.SortDescriptions.Add(New SortDescription("sName", ListSortDirection.Ascending))

        ' The view calls Filter once per entry whenever it is refreshed. Filter reads textBox1,
        ' which exists at this point because InitializeComponent has already run.
        DKCollectionView.Filter = AddressOf Filter
    End Sub

    ''' <summary>
    ''' If the text is empty or only whitespace, every entry is shown. Otherwise an entry is kept
    ''' when the text appears, ignoring case, in sName, bez or LastValue. For example, "temp"
    ''' matches an sName of "Temp_01".
    ''' </summary>
    Private Function Filter(o As Object) As Boolean
        Dim filterText = textBox1.Text

        If String.IsNullOrWhiteSpace(filterText) Then Return True

        ' Nothing, or any object that is not a clsDataKonfig, is hidden whenever filter text is
        ' present.
        If o Is Nothing Then Return False
        If TypeOf o IsNot clsDataKonfig Then Return False
        Dim item = CType(o, clsDataKonfig)

        Dim bName As Boolean = item.sName.Contains(filterText, StringComparison.OrdinalIgnoreCase)
        Dim bBez As Boolean = item.bez.Contains(filterText, StringComparison.OrdinalIgnoreCase)
        Dim bValue As Boolean = item.LastValue.Contains(filterText, StringComparison.OrdinalIgnoreCase)

        ' This returns the same result as bName Or bValue Or bBez. All three Contains checks have
        ' already run above, whatever the result.
        Return If(bName, True, If(bValue, True, bBez))
    End Function

    Property DKCollectionList As List(Of clsDataKonfig)
        Get
            Return _DKCollectionList
        End Get
        Set(value As List(Of clsDataKonfig))
            _DKCollectionList = value
            RaisePropertyChanged()
        End Set
    End Property
    Private _DKCollectionList As List(Of clsDataKonfig)

    Property DKCollectionView As ICollectionView
        Get
            Return _DKCollectionView
        End Get
        Set(value As ICollectionView)
            _DKCollectionView = value
            RaisePropertyChanged()
        End Set
    End Property
    Private _DKCollectionView As ICollectionView

    ''' <summary>
    ''' The setter moves the WantsToClose subscription from the old control to the new one. Only the
    ''' current detail control can then hide the panel, and replaced controls no longer call this
    ''' window.
    ''' </summary>
    Property DataKonfigDetail As ucDebugDKDetail
        Get
            Return _DataKonfigDetail
        End Get
        Set(value As ucDebugDKDetail)
            If _DataKonfigDetail IsNot Nothing Then
                RemoveHandler _DataKonfigDetail.WantsToClose, AddressOf ucDebugDKDetail_WantsToClose
            End If

            _DataKonfigDetail = value

            RaisePropertyChanged()

            If _DataKonfigDetail IsNot Nothing Then
                AddHandler _DataKonfigDetail.WantsToClose, AddressOf ucDebugDKDetail_WantsToClose
            End If
        End Set
    End Property
    Private _DataKonfigDetail As ucDebugDKDetail

    Property ShowDetails As Boolean
        Get
            Return _ShowDetails
        End Get
        Set(value As Boolean)
            _ShowDetails = value
            RaisePropertyChanged()
        End Set
    End Property
    ''' <summary>
    ''' Starts as True, so the details area is visible before anything is double-clicked.
    ''' </summary>
    Private _ShowDetails As Boolean = True

    Property SelectedDK As clsDataKonfig
        Get
            Return _SelectedDK
        End Get
        Set(value As clsDataKonfig)
            _SelectedDK = value
            RaisePropertyChanged()
        End Set
    End Property
    Private _SelectedDK As clsDataKonfig

#Region "Events"

    ''' <summary>
    ''' Does nothing when no entry is selected. Otherwise each double-click builds a new detail
    ''' control and shows it.
    ''' </summary>
    Private Sub Item_ListView_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs)
        Dim currentDK As clsDataKonfig = Me.SelectedDK
        If currentDK Is Nothing Then Return

        Dim newDetailUC As New ucDebugDKDetail(currentDK)
        Me.DataKonfigDetail = newDetailUC
        Me.ShowDetails = True
    End Sub

    Private Sub textBox1_KeyUp(sender As Object, e As Input.KeyEventArgs)
        Me.DKCollectionView.Refresh()
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub RaisePropertyChanged(<CallerMemberName> Optional ByVal propertyName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Only hides the panel. DataKonfigDetail stays set until the next double-click replaces it.
    ''' </summary>
    Private Sub ucDebugDKDetail_WantsToClose(sender As Object, e As WantsToCloseEventArgs)
        Me.ShowDetails = False
    End Sub

#End Region
End Class
