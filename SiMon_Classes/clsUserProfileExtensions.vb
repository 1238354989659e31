''' <summary>
''' Runs clsUserProfile operations over a sequence: Clone returns a new list of shallow copies,
''' while ResetStatusVariables resets selection, last login and filter visibility on the existing
''' profiles in place.
''' </summary>
Public Module clsUserProfileExtensions

    <Runtime.CompilerServices.Extension()>
    Public Function Clone(profiles As IEnumerable(Of clsUserProfile)) As List(Of clsUserProfile)
        Dim lst As New List(Of clsUserProfile)

        For Each p In profiles
            lst.Add(p.ShallowCopy)
        Next

        Return lst
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Sub ResetStatusVariables(profiles As IEnumerable(Of clsUserProfile))
        For Each p In profiles
            p.ResetStatusVariables()
        Next
    End Sub

End Module
