''' <summary>
''' Mutable holder for a Long ID and a Name through plain properties with no validation; Name stays
''' Nothing until it is set.
''' </summary>
Public Class clsJavaS
    Private m_ID As Long
    Private m_Name As String

    Public Property [ID]() As Long
        Get
            Return m_ID
        End Get
        Set(value As Long)
            m_ID = value
        End Set
    End Property
    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(value As String)
            m_Name = value
        End Set
    End Property
End Class
