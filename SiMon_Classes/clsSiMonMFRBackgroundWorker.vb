' Wraps a BackgroundWorker so a job tagged with an enumMFRType kind can run with caller-supplied
' DoWork and completion delegates, a reference name and a work item. The public constructor
' creates the worker with cancellation enabled and routes its DoWork and RunWorkerCompleted events
' through InvokeDoWork and InvokeCompleted, which pass this wrapper rather than the inner worker
' as sender. RunWorkerAsync and CancelAsync forward to the worker. Each notifying property setter
' raises PropertyChanged with its own name, and each instance gets its GUID when created.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports OneOf

Public Class clsSiMonMFRBackgroundWorker
    Implements INotifyPropertyChanged

    Public Enum enumMFRType
        unknown = 0
        macro = 1
        regel = 2
        formel = 3
    End Enum

    Public Delegate Sub DelBWCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
    Public Delegate Sub DelBWDoWork(sender As Object, e As DoWorkEventArgs)

    ''' <summary>
    ''' Shared by all instances, so GenGUID calls from different threads run one at a time.
    ''' </summary>
    Private Shared GUIDLock As New Object()

    ''' <summary>
    ''' Hidden so outside code must use the overload that creates and wires the worker.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Sub New(p_refsname As String, p_mfrtype As enumMFRType, p_workingItem As Object, ByVal p_doWorkCallback As DelBWDoWork, ByVal p_completedCallBack As DelBWCompleted)
        ' These setters raise PropertyChanged before any listener can subscribe, so these
        ' notifications reach no one.
        RefSName = p_refsname
        MFRType = p_mfrtype
        WorkingItem = p_workingItem

        DoWorkCallback = p_doWorkCallback
        CompletedCallback = p_completedCallBack

        MyBW = New BackgroundWorker
        MyBW.WorkerSupportsCancellation = True

        ' Handlers are attached only to this worker; a worker assigned to MyBW later gets none of
        ' them.
        AddHandler MyBW.DoWork, AddressOf InvokeDoWork
        AddHandler MyBW.RunWorkerCompleted, AddressOf InvokeCompleted
    End Sub

    Public Sub RunWorkerAsync()
        ' Does nothing if MyBW is Nothing; BackgroundWorker throws if a run is already in
        ' progress.
        MyBW?.RunWorkerAsync()
    End Sub

    Public Sub RunWorkerAsync(argument As Object)
        MyBW?.RunWorkerAsync(argument)
    End Sub

    Public Sub CancelAsync()
        ' Only requests cancellation; the work stops only if DoWorkCallback checks
        ' BWCancellationPending and sets e.Cancel.
        MyBW?.CancelAsync()
    End Sub

    Private Sub InvokeDoWork(sender As Object, e As DoWorkEventArgs)
        ' Runs on the worker's background thread; the callback gets this wrapper as sender, so it
        ' can read WorkingItem and RefSName and set e.Result.
        DoWorkCallback?.Invoke(Me, e)
    End Sub

    Private Sub InvokeCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
        ' The args carry the Result, Error and Cancelled outcome of the DoWork run.
        CompletedCallback?.Invoke(Me, e)
    End Sub

    Private Shared Function GenGUID() As Guid
        SyncLock GUIDLock
            Return Guid.NewGuid()
        End SyncLock
    End Function

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Private Sub OnPropertyChanged(<CallerMemberName> Optional name As String = "") 'Notify Me When Property is Changed
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    ''' <summary>
    ''' Assigned once per instance, before the constructor body runs.
    ''' </summary>
    Public ReadOnly Property MyGUID As Guid = GenGUID()

    Public Property RefSName As String
        Set(value As String)
            _RefSName = value
            OnPropertyChanged()
        End Set
        Get
            Return _RefSName
        End Get
    End Property

    Public Property MFRType As enumMFRType
        Set(value As enumMFRType)
            _MFRType = value
            OnPropertyChanged()
        End Set
        Get
            Return _MFRType
        End Get
    End Property

    Public Property MyBW As BackgroundWorker
        Set(value As BackgroundWorker)
            _MyBW = value
            OnPropertyChanged()
        End Set
        Get
            Return _MyBW
        End Get
    End Property

    ''' <summary>
    ''' Reads the worker directly, so MyBW must not be Nothing here.
    ''' </summary>
    Public ReadOnly Property BWCancellationPending As Boolean
        Get
            Return MyBW.CancellationPending
        End Get
    End Property

    Public ReadOnly Property BWIsBusy As Boolean
        Get
            Return MyBW.IsBusy
        End Get
    End Property

    ''' <summary>
    ''' A plain flag that the wrapper itself never sets, independent of BWIsBusy.
    ''' </summary>
    Public Property MaybeBusy As Boolean
        Set(value As Boolean)
            _MaybeBusy = value
            OnPropertyChanged()
        End Set
        Get
            Return _MaybeBusy
        End Get
    End Property

    Public Property WorkingItem As Object
        Set(value As Object)
            _WorkingItem = value
            OnPropertyChanged()
        End Set
        Get
            Return _WorkingItem
        End Get
    End Property

    Public Property DoWorkCallback As DelBWDoWork
        Set(value As DelBWDoWork)
            _DoWorkCallback = value
            OnPropertyChanged()
        End Set
        Get
            Return _DoWorkCallback
        End Get
    End Property

    Public Property CompletedCallback As DelBWCompleted
        Set(value As DelBWCompleted)
            _CompletedCallback = value
            OnPropertyChanged()
        End Set
        Get
            Return _CompletedCallback
        End Get
    End Property

    ''' <summary>
    ''' Backing fields for the notifying properties; the kind starts as unknown until the
    ''' constructor assigns one.
    ''' </summary>
    Private _MFRType As enumMFRType = enumMFRType.unknown
    Private _RefSName As String
    Private _MyBW As BackgroundWorker
    Private _MaybeBusy As Boolean
    Private _WorkingItem As Object
    Private _DoWorkCallback As DelBWDoWork
    Private _CompletedCallback As DelBWCompleted
End Class
