Imports System.ComponentModel

''' <summary>
''' A schema (view) of the host: its XAML in bXAML, identified by sName. Includes name it in
''' IncludeSchema.
''' </summary>
Public Class clsSchemaXAML
    Implements INotifyPropertyChanged, ISavable

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' CallerMemberName fills info with the calling property's name, so setters call it without
    ''' arguments; passing a name announces another property instead.
    ''' </summary>
    Private Sub NotifyPropertyChanged(<Runtime.CompilerServices.CallerMemberName> Optional info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Private m_sName As String
    Private m_bXAML As String
    Private m_HasUnsavedChanges As Boolean

    ''' <summary>
    ''' ID and bez are auto-properties and raise no PropertyChanged, unlike the other properties.
    ''' </summary>
    Public Property ID As Long
    Public Property bez As String

    Public Property sName As String
        Get
            Return m_sName
        End Get
        Set(value As String)
            m_sName = value
            NotifyPropertyChanged()
            ' Name has no setter and reads m_sName, so its bindings are refreshed here.
            NotifyPropertyChanged(NameOf(Name))
        End Set
    End Property

    ''' <summary>
    ''' The name views show; the same as sName.
    ''' </summary>
    Public ReadOnly Property Name As String
        Get
            Return m_sName
        End Get
    End Property

    Public Property bXAML As String
        Get
            Return m_bXAML
        End Get
        Set(value As String)
            m_bXAML = value
            ' Changing bXAML leaves HasUnsavedChanges as it is; the flag changes only through its
            ' own setter.
            NotifyPropertyChanged()
        End Set
    End Property

    Public Property HasUnsavedChanges As Boolean Implements ISavable.HasUnsavedChanges
        Get
            Return m_HasUnsavedChanges
        End Get
        Set(value As Boolean)
            ' Each setter here raises the event even when the new value equals the old one.
            m_HasUnsavedChanges = value
            NotifyPropertyChanged()
        End Set
    End Property
End Class
