' Base for settings parsers: subclasses turn a file into clsIniOutput and share password
' decryption through clsWinEncryption.Decrypt.
Imports System.Security
Imports CryptoLib

Public MustInherit Class IniParserBase

    Protected Sub New()
        'Do nothing
    End Sub


    Public MustOverride Function ParseIni(iniPath As String, decryptPasswords As Boolean) As clsIniOutput

    Friend Function DecryptPasswordString(passwordString As String) As String
        Return clsWinEncryption.Decrypt(passwordString)
    End Function

End Class
