' Change-notifying data object with ID, sName, bHTML and bez that takes part in DevOps change
' handling through IDevOpsChangeable. sName serves as its identifier, comparison is handed to
' ShallowCompareHelper, and the save type is always HTML. Every setter stores the value and then
' raises PropertyChanged.
Imports System.ComponentModel
Imports OneOf
Imports OneOf.Types

Public Class clsWWWSchema
    Implements INotifyPropertyChanged
    Implements IDevOpsChangeable(Of clsWWWSchema)

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Every setter calls this without an argument, so the event carries a null property name,
    ''' which binding listeners treat as a change to all properties.
    ''' </summary>
    Private Sub NotifyPropertyChanged(Optional ByVal info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Private m_ID As Long
    Private m_sName As String
    Private m_bHTML As String
    Private m_bez As String

    Public Function GetIdentifier() As String Implements IDevOpsChangeable(Of clsWWWSchema).GetIdentifier
        Return sName
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable(Of clsWWWSchema).SetIdentifier
        ' A null or empty array leaves sName unchanged; values after the first are ignored.
        If identifierValues Is Nothing OrElse identifierValues.Length = 0 Then
            Return
        End If
        sName = identifierValues(0)
    End Sub

    Public Function ShallowEquals(other As clsWWWSchema) As OneOf(Of [True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsWWWSchema).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Of clsWWWSchema)(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable(Of clsWWWSchema).GetDevOpsSaveType
        Return DevOpsSaveType.HTML
    End Function
    Property ID() As Long
        Get
            Return m_ID
        End Get
        Set(ByVal value As Long)
            m_ID = value
            NotifyPropertyChanged()
        End Set
    End Property
    Property sName() As String
        Get
            Return m_sName
        End Get
        Set(ByVal value As String)
            m_sName = value
            NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' bHTML and bez carry the ShallowEqualProperty marker, while ID and sName do not.
    ''' </summary>
    <ShallowEqualProperty>
    Property bHTML() As String
        Get
            Return m_bHTML
        End Get
        Set(ByVal value As String)
            m_bHTML = value
            NotifyPropertyChanged()
        End Set
    End Property

    <ShallowEqualProperty>
    Property bez() As String
        Get
            Return m_bez
        End Get
        Set(ByVal value As String)
            m_bez = value
            NotifyPropertyChanged()
        End Set
    End Property

End Class
