''' <summary>
''' Concrete macro attribute that hands its order number and package name unchanged to
''' MacroAttributeBase.
''' </summary>
Public Class MacroDisposeAttribute
    Inherits MacroAttributeBase

    Sub New(orderNumber As Integer, Optional packageName As String = "")
        MyBase.New(orderNumber, packageName)
    End Sub

End Class
