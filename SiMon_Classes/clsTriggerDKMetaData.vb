' Metadata for a trigger with PName, SName and a UsesPlaceholder flag. Each setter raises
' PropertyChanged through the base class. Newtonsoft JSON leaves out null names and a False flag
' when writing. Equality ignores case in the names, and validation accepts any non-blank PName.
Imports System.ComponentModel
Imports CommunityToolkit
Imports Microsoft.VisualBasic
Imports Newtonsoft.Json

<JsonObject(MemberSerialization.OptOut)>
Public Class clsTriggerDKMetaData

    Inherits clsMetaDataBase
    Implements IEquatable(Of clsTriggerDKMetaData)
    Implements ICloneable(Of clsTriggerDKMetaData)

    Private _UsesPlaceholder As Boolean
    Private _PName As String
    Private _SName As String

''' <summary>
''' A Nothing value is not written to JSON, so reading such JSON back leaves PName Nothing.
''' </summary>
<JsonProperty(PropertyName:="pname", NullValueHandling:=NullValueHandling.Ignore)>
    Public Property PName As String
        Set(value As String)
            _PName = value
            RaisePropertyChanged()
        End Set
        Get
            Return _PName
        End Get
    End Property


<JsonProperty(PropertyName:="sname", NullValueHandling:=NullValueHandling.Ignore)>
    Public Property SName As String
        Set(value As String)
            _SName = value
            RaisePropertyChanged()
        End Set
        Get
            Return _SName
        End Get
    End Property


    ''' <summary>
    ''' DefaultValue(False) combined with Ignore means False is never written, and a missing key
    ''' reads back as False.
    ''' </summary>
    <JsonProperty(PropertyName:="usesplaceholder", DefaultValueHandling:=DefaultValueHandling.Ignore)>
    <DefaultValue(False)>
    Public Property UsesPlaceholder As Boolean
        Set(value As Boolean)
            _UsesPlaceholder = value
            RaisePropertyChanged()
        End Set
        Get
            Return _UsesPlaceholder
        End Get
    End Property

    Public Function Clone() As Object Implements ICloneable(Of clsTriggerDKMetaData).Clone
        Return MemberwiseClone()
    End Function

    Public Function DeepClone() As clsTriggerDKMetaData Implements ICloneable(Of clsTriggerDKMetaData).DeepClone
        ' This gives the same copy as Clone: the fields are immutable strings and Booleans, but
        ' the copy also carries IsHighlighted and the PropertyChanged subscribers.
        Return CType(MemberwiseClone(), clsTriggerDKMetaData)
    End Function


    Public Overloads Function Equals(other As clsTriggerDKMetaData) As Boolean Implements IEquatable(Of clsTriggerDKMetaData).Equals
        ' The comparison is OrdinalIgnoreCase, so "Temp" and "TEMP" match, and two Nothing names
        ' also match.
        Return other IsNot Nothing AndAlso String.Equals(SName, other.SName, StringComparison.OrdinalIgnoreCase) _
                AndAlso String.Equals(PName, other.PName, StringComparison.OrdinalIgnoreCase) _
                AndAlso UsesPlaceholder = other.UsesPlaceholder
    End Function

    Public Overrides Function ToString() As String
        ' Shows PName but not SName.
        Return $"Trigger, identifier: ""{PName}"", identifier is placeholder: {UsesPlaceholder}"
    End Function

    Public Overrides Function IsValidMetaData() As OneOf.OneOf(Of ValidMetaData, InvalidMetaData)
        ' A whitespace-only PName also fails.
        If String.IsNullOrWhiteSpace(Me.PName) Then
            Return New InvalidMetaData($"Identifier ({NameOf(PName)}) was null or empty", Me)
        End If

        Return ValidMetaData.Default

    End Function

End Class
