''' <summary>
''' Abstract factory that keeps a shared cache, from which subclasses build the modules matching a
''' given module ID.
''' </summary>
Public MustInherit Class ISiMonModuleFactory
    Friend MyCacheInstance As clsCacheBase

    Public Sub New(input As clsCacheBase)
        MyCacheInstance = input
    End Sub

    Public MustOverride Function CreateNewModules(idInput As SiMonModuleID) As IEnumerable(Of SiMonModuleBase)
End Class
