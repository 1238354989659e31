' A serializable object carrying three string properties, w, d and r. Each property reads and
' writes only its own backing field.
Imports System

<Serializable()>
Public Class clsValueSend
    Dim m_w As String
    Public Property w() As String
        Get
            Return Me.m_w
        End Get
        Set(value As String)
            Me.m_w = value
        End Set
    End Property
    Dim m_d As String
    Public Property d() As String
        Get
            Return Me.m_d
        End Get
        Set(value As String)
            Me.m_d = value
        End Set
    End Property
    Dim m_r As String
    Public Property r() As String
        Get
            Return Me.m_r
        End Get
        Set(value As String)
            Me.m_r = value
        End Set
    End Property
End Class
