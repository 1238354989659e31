''' <summary>
''' Mutable holder pairing an ID with a refID, both Long, through plain get/set properties with no
''' validation or change notification.
''' </summary>
Public Class clsIDs
    Private m_ID As Long
    Private m_refID As Long
    Public Property [ID]() As Long
        Get
            Return m_ID
        End Get
        Set(value As Long)
            m_ID = value
        End Set
    End Property
    Public Property refID() As Long
        Get
            Return m_refID
        End Get
        Set(value As Long)
            m_refID = value
        End Set
    End Property
End Class
