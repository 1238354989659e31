' Sequence helpers: a null-or-empty test that uses Count for an ICollection(Of T) and otherwise
' calls Any, and a projection that pairs each item with its zero-based index.
Imports System.Runtime.CompilerServices

Public Module modCollectionExtensions
    ''' <summary>
    ''' Checks if a given collection is null or empty.
    ''' </summary>
    <Extension()>
    Public Function IsNullOrEmpty(Of T)(itemCollection As IEnumerable(Of T)) As Boolean
        If itemCollection Is Nothing Then
            Return True
        End If

        If TypeOf itemCollection Is ICollection(Of T) Then
            Return CType(itemCollection, ICollection(Of T)).Count = 0
        End If

        Return Not itemCollection.Any()
    End Function

    <Extension()>
    Public Function SelectWithIndex(Of T)(source As IEnumerable(Of T)) As IEnumerable(Of (T, Integer))
        Return source.Select(Function(item, index) (item, index))
    End Function
End Module
