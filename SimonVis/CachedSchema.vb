' Holds one loaded framework element with a timestamp and a set of include strings, which
' UpdateIncludes replaces wholesale on each call.
Imports System.Windows

Public Class CachedSchema
    Public Property LoadedElement As FrameworkElement
    Public Property Timestamp As Date
    Public ReadOnly Property ContainedIncludes As New HashSet(Of String)

    Public Sub UpdateIncludes(includes As HashSet(Of String))

        ContainedIncludes.Clear()

        For Each include In includes
            ContainedIncludes.Add(include)
        Next

    End Sub

End Class
