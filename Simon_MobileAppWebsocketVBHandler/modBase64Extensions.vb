Imports System.Runtime.CompilerServices

Friend Module modBase64Extensions

    ''' <summary>
    ''' Decodes a Base64 field; the same as SiMonWebSocketJObjectHelpers.FromBase64.
    ''' </summary>
    <Extension>
    Public Function FromBase64(value As String) As String
        Return SiMonWebSocketJObjectHelpers.FromBase64(value)
    End Function

End Module
