' Shared state for clsXNSystem and clsXNSystemHistory: ID, BEZ, WERTTEXT, WERTNR and the IsCrypted
' flag. Each setter stores the value and then raises PropertyChanged with no property name, so
' listeners refresh every property. Subclasses add the DevOps identity and save type, and
' instances are copied through Clone.
Imports System.ComponentModel

Public MustInherit Class clsXNSystemBase
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub NotifyPropertyChanged(Optional ByVal info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
    Private m_ID As Long
    ''' <summary>
    ''' Text fields start as an empty string rather than Nothing.
    ''' </summary>
    Private m_BEZ As String = ""
    Private m_WERTTEXT As String = ""
    Private m_WERTNR As Long
    ''' <summary>
    ''' This is only a flag; nothing in this class encrypts or decrypts the values.
    ''' </summary>
    Private _IsCrypted As Boolean = False

    Property ID() As Long
        Get
            Return m_ID
        End Get
        Set(ByVal value As Long)
            m_ID = value
            NotifyPropertyChanged()
        End Set
    End Property
    Property BEZ() As String
        'Key
        Get
            Return m_BEZ
        End Get
        Set(ByVal value As String)
            m_BEZ = value
            NotifyPropertyChanged()
        End Set
    End Property
    ''' <summary>
    ''' WERTTEXT is the only property here marked ShallowEqualProperty.
    ''' </summary>
    <ShallowEqualProperty>
    Property WERTTEXT() As String
        Get
            Return m_WERTTEXT
        End Get
        Set(ByVal value As String)
            m_WERTTEXT = value
            NotifyPropertyChanged()
        End Set
    End Property
    Property WERTNR() As Long
        Get
            Return m_WERTNR
        End Get
        Set(ByVal value As Long)
            m_WERTNR = value
            NotifyPropertyChanged()
        End Set
    End Property

    Property IsCrypted() As Boolean
        Get
            Return _IsCrypted
        End Get
        Set(value As Boolean)
            _IsCrypted = value
            NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Creates a shallow copy of the current instance, of its own subclass
    ''' </summary>
    ''' <returns></returns>
    Public Function Clone() As clsXNSystemBase
        ' MemberwiseClone also copies the PropertyChanged delegate, so handlers attached to the
        ' original are raised by the clone too.
        Return DirectCast(MyBase.MemberwiseClone(), clsXNSystemBase)
    End Function
End Class
