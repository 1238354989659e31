''' <summary>
''' Adds the Integer array MigType to the serializable byte-array variant.
''' </summary>
<Serializable()>
Public Class clsValueSend_v5
    Inherits clsValueSend_v4

    Public Property MigType As Integer()

End Class
