''' <summary>
''' Marks a property whose nested values the JSON parser scans for decryption.
''' </summary>
Public Class IniOutputDataHolderAttribute
    Inherits Attribute


    Public Sub New()
    End Sub
End Class
