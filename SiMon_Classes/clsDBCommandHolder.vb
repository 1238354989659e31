' Adds three release callbacks, supplied at construction, to the connection, command and reader
' holder. ReleaseObjects passes each held object to its callback in the order connection, command,
' reader, and skips any callback that is Nothing.
Imports System.Data.Common

Public Class clsDBCommandHolder
    Inherits clsDBCommandObjects

    Public Sub New(_releaseFuncConnection As DelegateReleaseDBConnection, _releaseFuncCommand As DelegateReleaseDBCommand, _releaseFuncReader As DelegateReleaseDBDataReader)
        ReleaseFuncConnection = _releaseFuncConnection
        ReleaseFuncCommand = _releaseFuncCommand
        ReleaseFuncReader = _releaseFuncReader
    End Sub

    Private Property ReleaseFuncConnection() As DelegateReleaseDBConnection = Nothing
    Private Property ReleaseFuncCommand As DelegateReleaseDBCommand = Nothing
    Private Property ReleaseFuncReader As DelegateReleaseDBDataReader = Nothing

    ''' <summary>
    ''' The Release flags inherited from the base are not read here.
    ''' </summary>
    Public Sub ReleaseObjects()
        ReleaseFuncConnection?.Invoke(Connection)
        ReleaseFuncCommand?.Invoke(Command)
        ReleaseFuncReader?.Invoke(Reader)
    End Sub
End Class
