''' <summary>
''' Abstract base for method attributes that carry an order number and a package name, both
''' read-only after construction.
''' </summary>
<AttributeUsage(AttributeTargets.Method, inherited:=True)>
Public MustInherit Class MacroAttributeBase
    Inherits Attribute

    Sub New(orderNumber As Integer, Optional packageName As String = "")
        _OrderNumber = orderNumber
        ' A null or empty package name leaves the default "No packagename" in place.
        If Not String.IsNullOrEmpty(packageName) Then
            _PackageName = packageName
        End If
    End Sub

    ReadOnly Property OrderNumber As Integer = 0
    ReadOnly Property PackageName As String = "No packagename"

End Class
