''' <summary>
''' Template module whose constructor passes the cache to the base class, which registers the
''' instance, and then sets a placeholder ID and name. Load and UnLoad each await a private routine
''' run on a thread-pool task and return success once it completes; if that routine throws, the
''' exception propagates to the caller through the await instead.
''' </summary>
Public Class SampleModule
    Inherits SiMonModuleBase
    Public Sub New(cacheinstance As clsCacheBase)
        MyBase.New(cacheinstance)
        Me.ModuleID = SiMonModuleID.unknown
        Me.SystemName = "XXX"
    End Sub

    Public Overrides Property ModuleID As SiMonModuleID
    Public Overrides Property SystemName As String

    Private Sub CopiedLoad()
        Throw New NotImplementedException()
    End Sub

    Private Sub CopiedUnLoad()
        Throw New NotImplementedException()
    End Sub

    Public Overrides Async Function UnLoad(ct As Threading.CancellationToken) As Task(Of SiMonModuleResult)
        Await Task.Run(AddressOf CopiedUnLoad)
        Return SiMonModuleResult.success
    End Function

    Public Overrides Async Function Load(ct As Threading.CancellationToken) As Task(Of SiMonModuleResult)
        Await Task.Run(AddressOf CopiedLoad)
        Return SiMonModuleResult.success
    End Function
End Class
