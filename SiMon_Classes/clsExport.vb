' Bindable export definition: the file type, a template, a von/bis range, a path and file name,
' plus the data configurations attached in TargetDataKonfigs. Every setter stores its value and
' then raises PropertyChanged with no property name, which binding clients read as "all properties
' changed". For change tracking the identifier is sName, and ShallowEquals hands the comparison to
' ShallowCompareHelper. ID and sName carry no ShallowEqualProperty mark, unlike the export
' settings.
Imports System.ComponentModel

Public Class clsExport
  Implements INotifyPropertyChanged, IDevOpsChangeable(Of clsExport)

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  ''' <summary>
  ''' Public field, not a property, so replacing the whole collection raises no PropertyChanged;
  ''' only the collection's own change events report added or removed entries.
  ''' </summary>
  Public TargetDataKonfigs As New ObjectModel.ObservableCollection(Of clsExportDataKonfigs)

  Public Sub New()

  End Sub

  ''' <summary>
  ''' Every caller passes no name, so info stays Nothing and listeners get an event without a
  ''' property name.
  ''' </summary>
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

  Private m_DateiTyp As String = ""

  <ShallowEqualProperty(True)>
  Property DateiTyp As String
    Get
      Return m_DateiTyp
    End Get
    Set(value As String)
      m_DateiTyp = value
      NotifyPropertyChanged()
    End Set

  End Property

  Private m_Typ As enumExportTyp

  <ShallowEqualProperty(True)>
  Property Typ As enumExportTyp
    Get
      Return m_Typ
    End Get
    Set(value As enumExportTyp)
      m_Typ = value
      NotifyPropertyChanged()
    End Set

  End Property

  ''' <summary>
  ''' Has no initializer, unlike the other string fields, so Vorlage is Nothing until it is set.
  ''' </summary>
  Private m_Vorlage As String

  <ShallowEqualProperty(True)>
  Property Vorlage As String
    Get
      Return m_Vorlage
    End Get
    Set(value As String)
      m_Vorlage = value
      NotifyPropertyChanged()
    End Set

  End Property

  Public Function GetIdentifier() As String Implements IDevOpsChangeable(Of clsExport).GetIdentifier
    Return sName
  End Function

  ''' <summary>
  ''' An empty or Nothing array leaves the name as it was. Only the first value is used; for
  ''' ("A","B") sName becomes "A".
  ''' </summary>
  Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable(Of clsExport).SetIdentifier
    If identifierValues Is Nothing OrElse identifierValues.Length = 0 Then Return

    sName = identifierValues(0)
  End Sub

  ''' <summary>
  ''' The result is either True or an UnequalPropertyValueInfo describing a difference that the
  ''' helper found.
  ''' </summary>
  Public Function ShallowEquals(ByVal other As clsExport) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsExport).ShallowEquals
    Return ShallowCompareHelper.AreShallowEqual(Me, other)
  End Function

  ''' <summary>
  ''' Tells change tracking to store this object under the Exports category.
  ''' </summary>
  Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable(Of clsExport).GetDevOpsSaveType
    Return DevOpsSaveType.Exports
  End Function


  Private m_sName As String = ""

  Property sName As String
    Get
      Return m_sName
    End Get
    Set(value As String)
      m_sName = value
      NotifyPropertyChanged()
    End Set

  End Property

  Private m_von As String = ""

  <ShallowEqualProperty(True)>
  Property von As String
    Get
      Return m_von
    End Get
    Set(value As String)
      m_von = value
      NotifyPropertyChanged()
    End Set

  End Property

  Private m_bis As String = ""

  <ShallowEqualProperty(True)>
  Property bis As String
    Get
      Return m_bis
    End Get
    Set(value As String)
      m_bis = value
      NotifyPropertyChanged()
    End Set

  End Property

  Private m_singleFile As Long

  <ShallowEqualProperty(True)>
  Property singleFile As Long
    Get
      Return m_singleFile
    End Get
    Set(value As Long)
      m_singleFile = value
      NotifyPropertyChanged()
    End Set

  End Property

  Private m_pfad As String = ""

  <ShallowEqualProperty(True)>
  Property pfad As String
    Get
      Return m_pfad
    End Get
    Set(value As String)
      m_pfad = value
      NotifyPropertyChanged()
    End Set

  End Property

  Private m_filename As String = ""

  <ShallowEqualProperty(True)>
  Property filename As String
    Get
      Return m_filename
    End Get
    Set(value As String)
      m_filename = value
      NotifyPropertyChanged()
    End Set

  End Property
End Class

''' <summary>
''' Stored as a number: 0 means None and 1 means Grafik.
''' </summary>
Public Enum enumExportTyp

  None = 0
  Grafik = 1

End Enum
