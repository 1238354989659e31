' Base class for metadata objects. It provides PropertyChanged notification, an IsHighlighted flag
' left out of Newtonsoft JSON, and an abstract validation that returns either ValidMetaData or an
' InvalidMetaData holding a message and the offending item.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports CommunityToolkit
Imports Microsoft.VisualBasic
Imports Newtonsoft.Json

Public MustInherit Class clsMetaDataBase
    Implements INotifyPropertyChanged

    Private _IsHighlighted As Boolean

    <JsonIgnore>
    Public Property IsHighlighted As Boolean
        Set(value As Boolean)
            _IsHighlighted = value
            ' CallerMemberName fills in "IsHighlighted". The event fires on every set, even when
            ' the value is unchanged.
            RaisePropertyChanged()
        End Set
        Get
            Return _IsHighlighted
        End Get
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public MustOverride Function IsValidMetaData() As OneOf.OneOf(Of ValidMetaData, InvalidMetaData)

    Protected Sub RaisePropertyChanged(<CallerMemberName> Optional propertyName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))

    End Sub

End Class

Public Structure ValidMetaData

    ''' <summary>
    ''' An empty structure that serves as the single success value.
    ''' </summary>
    Public Shared [Default] As ValidMetaData = Nothing

End Structure

Public Structure InvalidMetaData

    Public ReadOnly InvalidMessage As String
    Public ReadOnly HasMessage As Boolean
    Public ReadOnly InvalidItem As clsMetaDataBase

    Public Sub New(message As String, invalidItem As clsMetaDataBase)
        Me.InvalidMessage = message
        ' A Nothing, empty or whitespace-only message gives HasMessage False.
        Me.HasMessage = Not String.IsNullOrWhiteSpace(message)
        Me.InvalidItem = invalidItem
    End Sub

End Structure
