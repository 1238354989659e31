' Holds a user-to-schema record: its own ID, a user ID, a schema ID and an istOnline value, all
' stored as Long behind plain properties. The class implements INotifyPropertyChanged for data
' binding, and the private helper below raises that event for a given property name.
Imports System.ComponentModel

Public Class clsUserSchema
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' With the default Nothing, the event args carry a null property name, which WPF bindings
    ''' treat as every property having changed.
    ''' </summary>
    Private Sub NotifyPropertyChanged(Optional ByVal info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Private m_ID As Long
    Private m_userID As Long
    Private m_schemaID As Long
    Private m_istOnline As Long
    Public Property [ID]() As Long
        Get
            Return m_ID
        End Get
        Set(value As Long)
            m_ID = value
        End Set
    End Property
    Public Property userID() As Long
        Get
            Return m_userID
        End Get
        Set(value As Long)
            m_userID = value
        End Set
    End Property
    Public Property schemaID() As Long
        Get
            Return m_schemaID
        End Get
        Set(value As Long)
            m_schemaID = value
        End Set
    End Property
    Public Property istOnline() As Long
        Get
            Return m_istOnline
        End Get
        Set(value As Long)
            m_istOnline = value
        End Set
    End Property
End Class
