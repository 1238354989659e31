' A row for sqlite-net with an auto-incremented ID, a string key and a string value.
Imports SQLite

Public Class clsStringStringKeyVal

    <PrimaryKey, AutoIncrement>
    Public Property ID As Integer
    Public Property Key As String
    Public Property Value As String

End Class
