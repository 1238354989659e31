' Returns an element's Tag as the requested type, or that type's default when the element or tag
' is Nothing or the tag's type differs.
Imports System.Windows

Friend Module Extensions
    <Runtime.CompilerServices.Extension>
    Public Function GetTag(Of Tin As FrameworkElement, Tout)(ByVal item As Tin) As Tout

        If item IsNot Nothing AndAlso TypeOf item Is FrameworkElement Then
            Dim tagobject As Object = item.Tag
            If tagobject IsNot Nothing AndAlso TypeOf tagobject Is Tout Then
                Return tagobject
            End If
        End If

        Return Nothing

    End Function

End Module
