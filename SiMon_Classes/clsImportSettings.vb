' Bundles a path, a CryptWithSalt encrypter and an optional SynchronizationContext into one
' read-only object. All three values are fixed by the constructor, and the context stays Nothing
' when it is omitted.
Imports System.Threading

Public Class clsImportSettings

    Public ReadOnly Property Path As String
    Public ReadOnly Property Encrypter As CryptWithSalt
    Public ReadOnly Property ThreadContext As SynchronizationContext

    Sub New(path As String, encrypter As CryptWithSalt, Optional threadContext As SynchronizationContext = Nothing)
        _Path = path
        _Encrypter = encrypter
        _ThreadContext = threadContext
    End Sub

End Class
