' Describes a macro template for JSON under both Newtonsoft and System.Text.Json, with matching
' property names for each. It holds text fields, an instance limit and two lists of
' clsIODKMetaData items. Equals compares the text fields, the counts and the limit first, and then
' matches the lists regardless of order. IsValidMetaData reports the first problem it finds,
' checking the template before its items. Clone shares the lists with the original, while
' DeepClone builds new lists of deep-cloned items.
Imports System.ComponentModel
Imports CommunityToolkit
Imports Microsoft.VisualBasic
Imports Newtonsoft.Json

<JsonObject(MemberSerialization.OptOut)>
Public Class clsMacroTemplateMetaData
    Inherits clsMetaDataBase
    Implements IEquatable(Of clsMacroTemplateMetaData)
    Implements ICloneable(Of clsMacroTemplateMetaData)

    ''' <summary>
    ''' This is one shared instance whose properties stay settable, so a change made through Empty
    ''' is seen everywhere Empty is used.
    ''' </summary>
    Public Shared ReadOnly Empty As New clsMacroTemplateMetaData

    <Text.Json.Serialization.JsonPropertyName("sname")>
    <JsonProperty(PropertyName:="sname")>
    Public Property SName As String

    <Text.Json.Serialization.JsonPropertyName("header")>
    <JsonProperty(PropertyName:="header")>
    Public Property Header As String

    <Text.Json.Serialization.JsonPropertyName("description")>
    <JsonProperty(PropertyName:="description")>
    Public Property Description As String

    ''' <summary>
    ''' Starts at -1 unless it is set in code or read from JSON.
    ''' </summary>
    <Text.Json.Serialization.JsonPropertyName("maxMacroInstances")>
    <JsonProperty(PropertyName:="maxMacroInstances")>
    Public Property MaxMacroInstances As Integer = -1

    ''' <summary>
    ''' The JSON name is the singular inputDK for both serializers, while the output list uses
    ''' outputDK.
    ''' </summary>
    <Text.Json.Serialization.JsonPropertyName("inputDK")>
    <JsonProperty(PropertyName:="inputDK")>
    Public Property InputDKs As New List(Of clsIODKMetaData)

    <Text.Json.Serialization.JsonPropertyName("outputDK")>
    <JsonProperty(PropertyName:="outputDK")>
    Public Property OutputDKs As New List(Of clsIODKMetaData)

    <Text.Json.Serialization.JsonPropertyName("toolTipSchema")>
    <JsonProperty(PropertyName:="toolTipSchema")>
    Public Property ToolTipSchema As String = ""

    <Text.Json.Serialization.JsonPropertyName("descriptionSchema")>
    <JsonProperty(PropertyName:="descriptionSchema")>
    Public Property DescriptionSchema As String = ""

    <Text.Json.Serialization.JsonPropertyName("ioSchema")>
    <JsonProperty(PropertyName:="ioSchema")>
    Public Property IOSchema As String = ""

    Public Overloads Function Equals(other As clsMacroTemplateMetaData) As Boolean Implements IEquatable(Of clsMacroTemplateMetaData).Equals
        If other Is Nothing Then Return False

        ' String.Equals on two strings is ordinal and case-sensitive, and two Nothing values count
        ' as equal.
        If Not String.Equals(SName, other.SName) _
           OrElse Not String.Equals(Header, other.Header) _
           OrElse Not String.Equals(Description, other.Description) _
           OrElse Not String.Equals(ToolTipSchema, other.ToolTipSchema) _
           OrElse Not String.Equals(DescriptionSchema, other.DescriptionSchema) _
           OrElse Not String.Equals(IOSchema, other.IOSchema) Then Return False

        ' The count checks run before the per-item Remove scans, which walk the other list once
        ' for every item.
        If Me.InputDKs.Count <> other.InputDKs.Count Then Return False

        If Me.OutputDKs.Count <> other.OutputDKs.Count Then Return False

        If Me.MaxMacroInstances <> other.MaxMacroInstances Then Return False

        ' Remove matches items using the item type's own equality, and each match is used once.
        Dim remainingInputDKs As New List(Of clsIODKMetaData)(other.InputDKs)
        ' Each list is compared as a multiset. For example, this side [A, A, B] against the other
        ' side [A, B, B]: the first A removes an A, and the second A finds none left, so the
        ' result is False.
        For Each item In Me.InputDKs
            If Not remainingInputDKs.Remove(item) Then Return False
        Next

        Dim remainingOutputDKs As New List(Of clsIODKMetaData)(other.OutputDKs)
        For Each item In Me.OutputDKs
            If Not remainingOutputDKs.Remove(item) Then Return False
        Next

        Return True

    End Function

    ''' <summary>
    ''' The checks run in order: a blank SName first, then the first invalid input item, then the
    ''' first invalid output item. An invalid item's own result is returned, not one that names this
    ''' template.
    ''' </summary>
    Public Overrides Function IsValidMetaData() As OneOf.OneOf(Of ValidMetaData, InvalidMetaData)

        If String.IsNullOrWhiteSpace(Me.SName) Then
            Return New InvalidMetaData("No valid sname", Me)
        End If

        If InputDKs.Count > 0 Then
            ' Find runs validation on each item until one fails, and Find returns Nothing when
            ' none fails.
            Dim invalidIODK = InputDKs.Find(Function(x) Not x.IsValidMetaData.Match(Function(valid) True,
                                                                                    Function(invalid) False))

            If invalidIODK IsNot Nothing Then
                ' Validation runs a second time on the failing item to obtain its InvalidMetaData.
                Return invalidIODK.IsValidMetaData()
            End If
        End If

        If OutputDKs.Count > 0 Then
            Dim invalidIODK = OutputDKs.Find(Function(x) Not x.IsValidMetaData.Match(Function(valid) True,
                                                                                     Function(invalid) False))

            If invalidIODK IsNot Nothing Then
                Return invalidIODK.IsValidMetaData
            End If
        End If

        Return ValidMetaData.Default

    End Function

    ''' <summary>
    ''' MemberwiseClone copies references, so the clone and the original share the InputDKs and
    ''' OutputDKs lists, and it also copies the PropertyChanged subscribers.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable(Of clsMacroTemplateMetaData).Clone
        Return MemberwiseClone()
    End Function

    Public Function DeepClone() As clsMacroTemplateMetaData Implements ICloneable(Of clsMacroTemplateMetaData).DeepClone

        ' These queries are deferred and run during AddRange, calling each item's DeepClone.
        Dim clonedInputDK = From item In Me.InputDKs
                            Select clonedItem = item.DeepClone
        Dim ClonedOutputDK = From item In Me.OutputDKs
                            Select clonedItem = item.DeepClone

        ' The new instance's initializers create fresh empty lists, which the AddRange calls below
        ' fill.
        Dim newInstance As New clsMacroTemplateMetaData With {.Description = Description,
                                                              .Header = Header,
                                                              .SName = SName,
                                                              .MaxMacroInstances = MaxMacroInstances,
                                                              .ToolTipSchema = ToolTipSchema,
                                                              .DescriptionSchema = DescriptionSchema,
                                                              .IOSchema = IOSchema}

        newInstance.InputDKs.AddRange(clonedInputDK)
        newInstance.OutputDKs.AddRange(ClonedOutputDK)

        Return newInstance

    End Function

End Class
