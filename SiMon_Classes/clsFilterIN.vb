' Bindable filter mapping: a source SiMon, a source name and a target name, identified by its
' numeric ID. Change tracking gets the ID as text from GetIdentifier. SetIdentifier deliberately
' does nothing, so the identity cannot change through that path. ShallowEquals hands the
' comparison to ShallowCompareHelper. Only the three mapping strings carry ShallowEqualProperty;
' ID does not.
Imports System.ComponentModel

Public Class clsFilterIN
  Implements INotifyPropertyChanged, IDevOpsChangeable(Of clsFilterIN)

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  Private Sub NotifyPropertyChanged(Optional info As String = Nothing)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
  End Sub

  Private m_ID As Long

  Property ID As Long
    Get
      Return m_ID
    End Get
    Set(value As Long)
      m_ID = value
      NotifyPropertyChanged()
    End Set

  End Property

  ''' <summary>
  ''' The ID is turned into text with the current culture's default format, for example 42 becomes
  ''' "42".
  ''' </summary>
  Public Function GetIdentifier() As String Implements IDevOpsChangeable(Of clsFilterIN).GetIdentifier
    Return ID.ToString
  End Function

  Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable(Of clsFilterIN).SetIdentifier
    'May not change the ID
  End Sub

  ''' <summary>
  ''' Returns True or an UnequalPropertyValueInfo, following the same pattern as clsExport and
  ''' clsFormel.
  ''' </summary>
  Public Function ShallowEquals(ByVal other As clsFilterIN) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsFilterIN).ShallowEquals
    Return ShallowCompareHelper.AreShallowEqual(Me, other)
  End Function

  Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable(Of clsFilterIN).GetDevOpsSaveType
    Return DevOpsSaveType.FilterIN
  End Function

  ''' <summary>
  ''' The three mapping strings start as Nothing, so comparisons and callers can see Nothing as well
  ''' as "".
  ''' </summary>
  Private m_sourceSimon As String

  <ShallowEqualProperty(True)>
  Property sourceSimon As String
    Get
      Return m_sourceSimon
    End Get
    Set(value As String)
      m_sourceSimon = value
      NotifyPropertyChanged()
    End Set

  End Property

  Private m_sourceSName As String

  <ShallowEqualProperty(True)>
  Property sourceSName As String
    Get
      Return m_sourceSName
    End Get
    Set(value As String)
      m_sourceSName = value
      NotifyPropertyChanged()
    End Set

  End Property

  Private m_zielSName As String

  <ShallowEqualProperty(True)>
  Property zielSName As String
    Get
      Return m_zielSName
    End Get
    Set(value As String)
      m_zielSName = value
      NotifyPropertyChanged()
    End Set

  End Property
End Class
