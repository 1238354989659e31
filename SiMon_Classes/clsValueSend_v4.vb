''' <summary>
''' Extends the string triple with three byte-array properties, bw, bd and br, which stay
''' serializable. The arrays are stored and returned by reference, so later changes to the array a
''' caller passed in show through the property.
''' </summary>
<Serializable()>
Public Class clsValueSend_v4
    Inherits clsValueSend
    Dim bm_w As Byte()
    Public Property bw() As Byte()
        Get
            Return Me.bm_w
        End Get
        Set(value As Byte())
            Me.bm_w = value
        End Set
    End Property
    Dim bm_d As Byte()
    Public Property bd() As Byte()
        Get
            Return Me.bm_d
        End Get
        Set(value As Byte())
            Me.bm_d = value
        End Set
    End Property
    Dim bm_r As Byte()
    Public Property br() As Byte()
        Get
            Return Me.bm_r
        End Get
        Set(value As Byte())
            Me.bm_r = value
        End Set
    End Property
End Class
