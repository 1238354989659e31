''' <summary>
''' Abstract base for modules: each instance gets a GUID from a lock-guarded generator, and the
''' private parameterless constructor forces use of the cache-taking one, which stores the cache,
''' logs the concrete type name and adds the instance to that cache's CreatedModules, so
''' constructing any subclass registers it. Subclasses supply the ID, system name and asynchronous
''' Load/UnLoad; init and shutdown order numbers and dependency modes default to 1 and dependent and
''' are overridable.
''' </summary>
Public MustInherit Class SiMonModuleBase

    Property MyGUID As Guid = GuidGen()
    Property CacheInstance As clsCacheBase

    Public Overridable Property InitOrderNumber As Long = 1
    Public Overridable Property InitDependency As SiMonModuleDependencyMode = SiMonModuleDependencyMode.dependent
    Public Overridable Property ShutDownOrderNumber As Long = 1
    Public Overridable Property ShutDownDependency As SiMonModuleDependencyMode = SiMonModuleDependencyMode.dependent

    Public MustOverride Property ModuleID As SiMonModuleID
    Public MustOverride Property SystemName As String


    Private Shared GuidLock As New Object
    Private Shared Function GuidGen() As Guid
        SyncLock GuidLock
            Return Guid.NewGuid
        End SyncLock
    End Function

    Private Sub New()
    End Sub

    Public Sub New(cacheinstance As clsCacheBase)
        Me.CacheInstance = cacheinstance
        LogInfo($"Creating New Moduleinstance for: {Me.GetType.Name}", True)
        cacheinstance.CreatedModules.Add(Me)
    End Sub

    Public MustOverride Function Load(ct As Threading.CancellationToken) As Task(Of SiMonModuleResult)
    Public MustOverride Function UnLoad(ct As Threading.CancellationToken) As Task(Of SiMonModuleResult)
End Class
