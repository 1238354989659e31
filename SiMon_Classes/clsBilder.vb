''' <summary>
''' An image of the host's cache. The binary is loaded on request (GetBinaries) by its ID; the
''' viewer keeps the decoded image in LoadedImage and reloads it when BinaryUpdate is set.
''' </summary>
Public Class clsBilder

    Private _Binary As Byte()

    Public Property ID As Long
    Public Property Orgname As String

    ''' <summary>
    ''' Setting new bytes sets BinaryUpdate, so the decoded image is made again.
    ''' </summary>
    Public Property Binary As Byte()
        Get
            Return _Binary
        End Get
        Set(value As Byte())
            _Binary = value
            BinaryUpdate = True
        End Set
    End Property

    <Newtonsoft.Json.JsonIgnore>
    Public Property BinaryUpdate As Boolean

    ''' <summary>
    ''' The decoded image of a viewer (a bitmap of its UI framework); never sent.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public Property LoadedImage As Object

    <Newtonsoft.Json.JsonIgnore>
    Public Property Dimensions As String

End Class
