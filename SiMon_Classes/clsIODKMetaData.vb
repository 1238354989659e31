Imports Newtonsoft.Json

''' <summary>
''' One input or output data point of a macro template. A placeholder input has no fixed sName;
''' each macro names the data point for its PName through its replaces.
''' </summary>
<JsonObject(MemberSerialization.OptOut)>
Public Class clsIODKMetaData
    Inherits clsMetaDataBase
    Implements IEquatable(Of clsIODKMetaData)
    Implements ICloneable(Of clsIODKMetaData)

    Public Sub New()
    End Sub

    Public Sub New(ioType As IOElementType)
        IOElementType = ioType
    End Sub

    <JsonProperty(PropertyName:="ioType")>
    Public Property IOElementType As IOElementType

    <JsonProperty(PropertyName:="position")>
    Public Property Position As Integer

    <JsonProperty(PropertyName:="pname")>
    Public Property PName As String

    <JsonProperty(PropertyName:="sname")>
    Public Property SName As String

    <JsonProperty(PropertyName:="dkType")>
    Public Property DKType As clsDataKonfig.DataKonfigTyp

    <JsonProperty(PropertyName:="isRequired")>
    Public Property IsRequired As Boolean

    <JsonProperty(PropertyName:="isTrigger")>
    Public Property IsTrigger As Boolean

    <JsonProperty(PropertyName:="isPlaceholder")>
    Public Property IsPlaceholder As Boolean

    <JsonProperty(PropertyName:="isHidden")>
    Public Property IsHidden As Boolean

    ''' <summary>
    ''' PName is always required; a data point that is no placeholder must also name its sName.
    ''' </summary>
    Public Overrides Function IsValidMetaData() As OneOf.OneOf(Of ValidMetaData, InvalidMetaData)
        If String.IsNullOrWhiteSpace(PName) Then
            Return New InvalidMetaData($"Identifier ({NameOf(PName)}) was null or empty", Me)
        End If
        If Not IsPlaceholder AndAlso String.IsNullOrWhiteSpace(SName) Then
            Return New InvalidMetaData($"{IOElementType} {PName} is no placeholder and has no {NameOf(SName)}", Me)
        End If
        Return ValidMetaData.Default
    End Function

    Public Overloads Function Equals(other As clsIODKMetaData) As Boolean Implements IEquatable(Of clsIODKMetaData).Equals
        Return other IsNot Nothing AndAlso IOElementType = other.IOElementType AndAlso Position = other.Position _
            AndAlso String.Equals(PName, other.PName) AndAlso String.Equals(SName, other.SName) _
            AndAlso DKType = other.DKType AndAlso IsRequired = other.IsRequired AndAlso IsTrigger = other.IsTrigger _
            AndAlso IsPlaceholder = other.IsPlaceholder AndAlso IsHidden = other.IsHidden
    End Function

    Public Function Clone() As Object Implements ICloneable(Of clsIODKMetaData).Clone
        Return MemberwiseClone()
    End Function

    ''' <summary>
    ''' All fields are values or strings, so a member-wise copy shares nothing mutable.
    ''' </summary>
    Public Function DeepClone() As clsIODKMetaData Implements ICloneable(Of clsIODKMetaData).DeepClone
        Return CType(MemberwiseClone(), clsIODKMetaData)
    End Function

    Public Overrides Function ToString() As String
        Return $"{IOElementType} {Position}, identifier: ""{PName}"", sname: ""{SName}"""
    End Function
End Class
