''' <summary>
''' Marks a settings property; CouldBeDecrypted flags values the JSON parser decrypts in place.
''' </summary>
Friend Class IniOutputAttribute
    Inherits Attribute

    Private _CouldBeDecrypted As Boolean


    Public ReadOnly Property CouldBeDecrypted As Boolean
        Get
            Return _CouldBeDecrypted
        End Get
    End Property


    Public Sub New(Optional ByVal couldBeDecrypted As Boolean = False)
        Me._CouldBeDecrypted = couldBeDecrypted
    End Sub
End Class
