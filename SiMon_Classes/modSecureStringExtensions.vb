Imports System.Runtime.CompilerServices
Imports System.Security

Public Module modSecureStringExtensions
    ''' <summary>
    ''' The extension form allows text.ConvertToSecureString(); CryptoLib.SecureStrings does the
    ''' conversion.
    ''' </summary>
    <Extension>
    Public Function ConvertToSecureString(value As String) As SecureString
        Return CryptoLib.SecureStrings.ConvertToSecureString(value)
    End Function
End Module
