' Formula definition that is both persisted and shown in the UI. ID, sName, bez, formel, istOnline
' and IstAktiv are saved by XML serialization. Runtime-only state is marked XmlIgnore and is never
' written out: the compiled CalcAssembly type, the configurations used, the error list and colour,
' the temporary result and the unsaved flag. The identifier for change tracking is sName. Every
' setter raises PropertyChanged with no property name.
Imports System.ComponentModel
Imports System.Xml.Serialization

Public Class clsFormel
  Implements INotifyPropertyChanged, IDevOpsChangeable(Of clsFormel)
  Implements ISavable

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  Private Sub NotifyPropertyChanged(Optional info As String = Nothing)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
  End Sub


  ''' <summary>
  ''' Holds a Type rather than serialized data, so it has to be rebuilt after loading.
  ''' </summary>
  <XmlIgnore>
  Public CalcAssembly As Type

  <XmlIgnore>
  Public UsedDKColl As New ObjectModel.ObservableCollection(Of String)

  Public Function GetIdentifier() As String Implements IDevOpsChangeable(Of clsFormel).GetIdentifier
    Return sName
  End Function

  Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable(Of clsFormel).SetIdentifier
    If identifierValues Is Nothing OrElse identifierValues.Length = 0 Then Return

    sName = identifierValues(0)
  End Sub

  Public Function ShallowEquals(ByVal other As clsFormel) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsFormel).ShallowEquals
    Return ShallowCompareHelper.AreShallowEqual(Me, other)
  End Function

  Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable(Of clsFormel).GetDevOpsSaveType
    Return DevOpsSaveType.Formulas
  End Function
  ''' <summary>
  ''' Assigning a new collection raises PropertyChanged, but adding entries to the existing one only
  ''' raises the collection's CollectionChanged.
  ''' </summary>
  Private m_Fehler As New ObjectModel.ObservableCollection(Of String)

  <XmlIgnore>
  Property Fehler As ObjectModel.ObservableCollection(Of String)
    Get
      Return m_Fehler
    End Get
    Set(value As ObjectModel.ObservableCollection(Of String))
      m_Fehler = value
      NotifyPropertyChanged()
    End Set

  End Property

  ''' <summary>
  ''' Colour is kept as a string, and "0" is the starting value before any error is reported.
  ''' </summary>
  Private m_FehlerFarbe As String = "0"

  <XmlIgnore>
  Property FehlerFarbe As String
    Get
      Return m_FehlerFarbe
    End Get
    Set(value As String)
      m_FehlerFarbe = value
      NotifyPropertyChanged()
    End Set

  End Property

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

  Private m_TempErg As String

  <XmlIgnore>
  Property TempErg As String
    Get
      Return m_TempErg
    End Get
    Set(value As String)
      m_TempErg = value
      NotifyPropertyChanged()
    End Set

  End Property

  Private m_sName As String

  Property sName As String
    Get
      Return m_sName
    End Get
    Set(value As String)
      m_sName = value
      NotifyPropertyChanged()
    End Set

  End Property

  Private m_bez As String

  <ShallowEqualProperty(True)>
  Property bez As String
    Get
      Return m_bez
    End Get
    Set(value As String)
      m_bez = value
      NotifyPropertyChanged()
    End Set

  End Property

  ''' <summary>
  ''' List of operations (and results in exceptional cases), separated by ";"
  ''' </summary>
  <ShallowEqualProperty(True, True)>
  Property formel As String
    Get
      Return m_formel
    End Get
    Set(value As String)
      m_formel = value
      NotifyPropertyChanged()
    End Set

  End Property

  Private m_formel As String

  ''' <summary>
  ''' Auto-property: setting it raises no PropertyChanged and it carries no ShallowEqualProperty
  ''' mark, though it is still serialized.
  ''' </summary>
  Property istOnline As Long

  Private m_IstAktiv As Long

  <ShallowEqualProperty(True)>
  Property IstAktiv As Long
    Get
      Return m_IstAktiv
    End Get
    Set(value As Long)
      m_IstAktiv = value
      NotifyPropertyChanged()
    End Set
  End Property

  ''' <summary>
  ''' Setting this flag raises a notification, but no other setter in this class sets it, so callers
  ''' must mark changes themselves.
  ''' </summary>
  Private _HasUnsavedChanges As Boolean
  <XmlIgnore>
  Public Property HasUnsavedChanges As Boolean Implements ISavable.HasUnsavedChanges
    Get
      Return _HasUnsavedChanges
    End Get
    Set(value As Boolean)
      _HasUnsavedChanges = value
      NotifyPropertyChanged()
    End Set
  End Property
End Class
