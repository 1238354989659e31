' Reads a JSON settings file and deserializes it straight into clsIniOutput with Newtonsoft.Json;
' a missing file gives an empty clsIniOutput. With decryption on, reflection walks every property
' of the result marked IniOutputDataHolderAttribute. Inside each one, it replaces every string
' whose IniOutputAttribute allows decryption with its decrypted form, in place. The Crypt entry is
' decrypted into CryptPW whenever it is non-empty, whatever the flag.
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json


Public Class IniJSONParser
    Inherits IniParserBase


    Public Sub New()
        MyBase.New()
    End Sub


    Public Overrides Function ParseIni(iniPath As String, decryptPasswords As Boolean) As clsIniOutput
        If Not IO.File.Exists(iniPath) Then
            Return New clsIniOutput
        End If

        Dim iniContent As String = IO.File.ReadAllText(iniPath)

        Return ParseFromJSON(iniContent, decryptPasswords)
    End Function


    Private Function ParseFromJSON(iniContent As String, decryptPasswords As Boolean) As clsIniOutput
        Dim result As clsIniOutput = JsonConvert.DeserializeObject(Of clsIniOutput)(iniContent)

        If decryptPasswords Then
            ' Decrypt all properties marked as decryptable
            Dim allProperties() As PropertyInfo = result.GetType.GetProperties()
            For Each prop In allProperties
                If Attribute.IsDefined(prop, GetType(IniOutputDataHolderAttribute)) Then
                    Dim possiblePassword() As PropertyInfo = prop.PropertyType.GetProperties()
                    For Each passwordProp In possiblePassword
                        ' Only properties built with IniOutputAttribute(True) qualify; in
                        ' clsIniOutputData these are the three DBPass values.
                        If Attribute.IsDefined(passwordProp, GetType(IniOutputAttribute)) AndAlso passwordProp.GetCustomAttribute(Of IniOutputAttribute).CouldBeDecrypted Then
                            Dim parentObject = prop.GetValue(result)
                            Dim passwordString As String = CStr(passwordProp.GetValue(parentObject))
                            passwordProp.SetValue(parentObject, DecryptPasswordString(passwordString))
                        End If
                    Next
                End If
            Next
        End If

        ' GLOBAL must be present in the JSON here, since its Crypt value is read unconditionally.
        If Not String.IsNullOrEmpty(result.GLOBAL.Crypt) Then
            result.CryptPW = SecureStrings.ConvertToSecureString(DecryptPasswordString(result.GLOBAL.Crypt))
        End If

        Return result
    End Function


End Class
