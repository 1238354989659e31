''' <summary>
''' Concrete macro attribute, adding no members, that passes order number and package name to the
''' base.
''' </summary>
Public Class MacroInitializeAttribute
    Inherits MacroAttributeBase

    Sub New(orderNumber As Integer, Optional packageName As String = "")
        MyBase.New(orderNumber, packageName)
    End Sub
End Class
