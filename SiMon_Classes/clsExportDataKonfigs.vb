' Bindable record linking a data configuration to an export through the refExport string. It sits
' in clsExport.TargetDataKonfigs. Each setter stores its value and raises PropertyChanged without
' a property name, so bound views refresh every property.
Imports System.ComponentModel

Public Class clsExportDataKonfigs
  Implements INotifyPropertyChanged

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  Public Sub New()

  End Sub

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
  ''' sName and refExport have no initializer and are Nothing until set, whereas clsExport's string
  ''' fields start as "".
  ''' </summary>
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

  Private m_refExport As String

  Property refExport As String
    Get
      Return m_refExport
    End Get
    Set(value As String)
      m_refExport = value
      NotifyPropertyChanged()
    End Set

  End Property
End Class
