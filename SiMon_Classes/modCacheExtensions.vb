' Looks up macros and macro templates by identifier. The cache-level helpers delegate to
' collection overloads, which all end in FindByIdentifier.
Imports System.Runtime.CompilerServices

Public Module modCacheExtensions
    <Extension>
    Public Function FindMacroTemplate(cache As clsCacheBase, sName As String) As clsMacroVorlage
        Return Find(cache.CachedMacroVorlagen, sName)
    End Function

    <Extension>
    Public Function FindMacro(cache As clsCacheBase, sName As String) As clsMacro
        Return Find(cache.CachedMacros, sName)
    End Function

    <Extension>
    Public Function Find(collection As ICollection(Of clsMacroVorlage), sName As String) As clsMacroVorlage
        Return FindByIdentifier(collection, sName)
    End Function

    <Extension>
    Public Function Find(collection As ICollection(Of clsMacro), sName As String) As clsMacro
        Return FindByIdentifier(collection, sName)
    End Function

    <Extension>
    Public Function FindByIdentifier(Of T As IDevOpsChangeable(Of T))(collection As ICollection(Of T), identifier As String) As T
        ' String.Equals here is ordinal and case-sensitive. The first match is returned, and the
        ' type's default, Nothing for classes, is returned when there is no match.
        Return collection.FirstOrDefault(Function(x) String.Equals(x.GetIdentifier(), identifier))
    End Function
End Module
