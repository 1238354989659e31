' SQLite row pairing a BagID with a ProfileID under its own auto-incremented ID.
Imports SQLite

Public Class clsUserProfileBagMapping

    <PrimaryKey>
    <AutoIncrement>
    Public Property ID As Integer
    Public Property BagID As Integer
    Public Property ProfileID As Integer

End Class
