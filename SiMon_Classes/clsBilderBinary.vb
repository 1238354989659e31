Imports SQLite

''' <summary>
''' The binary of an image (clsBilder), as the local storage keeps it: one row per image ID.
''' </summary>
Public Class clsBilderBinary
    <PrimaryKey>
    Public Property ID As Long
    Public Property Binary As Byte()
End Class
