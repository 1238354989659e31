' Encrypts and decrypts strings with Windows DPAPI at machine scope, so text protected here can be
' read back on the same machine but not on another one; ciphertext travels as Base64.
Imports System.Security.Cryptography

Public Class clsWinEncryption
    Private Shared s_additionalEntropy As Byte() = {0, 0, 0, 0, 0}


    Public Shared Function Encrypt(input As String) As String

        Dim _Encrypted As String = ""

        Try
            _Encrypted = Convert.ToBase64String(ProtectedData.Protect(Text.Encoding.UTF8.GetBytes(input), s_additionalEntropy, DataProtectionScope.LocalMachine))
        Catch ex As Exception
            LogError(ex, True)
        End Try

        Return _Encrypted

    End Function

    Public Shared Function Decrypt(input As String) As String
        Dim _Decrypted As String = ""
        Try
            ' Blank input, bad Base64 and a failed unprotect all yield an empty string, so callers
            ' cannot tell them from an empty secret.
            If String.IsNullOrWhiteSpace(input) Then Return _Decrypted
            ' UTF-8 keeps every character; secrets stored as ASCII read the same.
            _Decrypted = Text.Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(input), s_additionalEntropy, DataProtectionScope.LocalMachine))
        Catch ex As Exception
            LogError(ex, True)
        End Try

        Return _Decrypted
    End Function


End Class
