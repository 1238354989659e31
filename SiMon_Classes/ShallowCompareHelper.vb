' Compares two objects property by property, looking only at properties marked with
' ShallowEqualPropertyAttribute. AreShallowEqual reflects over the type, reads each marked value
' and hands it to the object AreEqual. That method routes strings and byte arrays to their own
' overloads and sends everything else to Object.Equals.
Imports System.Reflection
Imports SiMon_Unsafe

Public Class ShallowCompareHelper

    ''' <summary>
    ''' Shared across all calls; used only when a string property asks for both text diff and
    ''' whitespace normalisation.
    ''' </summary>
    Private Shared _WhitespaceNormaliseService As IWhitespaceNormaliseService = New WhitespaceNormaliseService()

    ''' <summary>
    ''' Collects every differing marked property instead of stopping at the first. It returns them
    ''' in UnequalPropertyValueInfo, or returns True when none differ or none are marked.
    ''' </summary>
    Public Shared Function AreShallowEqual(Of T As IShallowEquatable(Of T))(item1 As T, item2 As T) As OneOf.OneOf(Of OneOf.Types.[True], UnequalPropertyValueInfo)
        Dim itemType As Type = GetType(T)

        ' Uses the declared type T, so properties that exist only on a derived runtime type are
        ' not compared.
        Dim allProperties As PropertyInfo() = itemType.GetProperties()

        Dim unequalProperties As New List(Of PropertyInfo)()

        For Each [property] As PropertyInfo In allProperties
            Dim shallowAttribute As ShallowEqualPropertyAttribute = GetShallowAttribute([property])

            If shallowAttribute Is Nothing Then
                Continue For
            End If

            Dim value1 As Object = [property].GetValue(item1)
            Dim value2 As Object = [property].GetValue(item2)


            If AreEqual(value1, value2, shallowAttribute) = False Then
                unequalProperties.Add([property])
            End If

        Next


        If unequalProperties.Count > 0 Then
            Return New UnequalPropertyValueInfo(itemType, unequalProperties)
        End If


        ' We assume the base property is rightly set

        Return New OneOf.Types.[True]()
    End Function


    Private Shared Function GetShallowAttribute(propertyInfo As PropertyInfo) As ShallowEqualPropertyAttribute
        Dim attribute As Attribute = System.Reflection.CustomAttributeExtensions.GetCustomAttribute(propertyInfo, GetType(ShallowEqualPropertyAttribute))

        If attribute Is Nothing Then
            Return Nothing
        End If

        Return DirectCast(attribute, ShallowEqualPropertyAttribute)
    End Function

    Public Shared Function AreEqual(item1 As Object, item2 As Object, attribute As ShallowEqualPropertyAttribute) As Boolean

        ' The same reference, including both Nothing, counts as equal; exactly one Nothing or
        ' differing runtime types count as unequal.
        If item1 Is item2 Then
            Return True
        End If

        If item1 Is Nothing Then
            Return False
        End If

        If item2 Is Nothing Then
            Return False
        End If

        ' First earlybreak, if the type does not match
        If item1.GetType() IsNot item2.GetType() Then
            Return False
        End If

        Dim itemType As Type = item1.GetType()

        If itemType Is GetType(String) Then
            Dim str1 As String = DirectCast(item1, String)
            Dim str2 As String = DirectCast(item2, String)

            Return AreEqual(str1, str2, attribute)
        End If

        If itemType Is GetType(Byte()) Then
            Dim bytes1 As Byte() = DirectCast(item1, Byte())
            Dim bytes2 As Byte() = DirectCast(item2, Byte())

            Return AreEqual(bytes1, bytes2)
        End If

        ' Any other type falls back to Object.Equals, so reference types without an Equals
        ' override compare by identity.
        Return Object.Equals(item1, item2)
    End Function

    Public Shared Function AreEqual(item1 As String, item2 As String, compareAttribute As ShallowEqualPropertyAttribute) As Boolean


        ' Newlines are normalised only when both flags are set; otherwise an ordinal String.Equals
        ' compares the raw text. compareAttribute must not be Nothing.
        If compareAttribute.EnableTextDiff = True And compareAttribute.NormaliseWhitespace = True Then
            Dim value1 As String = _WhitespaceNormaliseService.NormaliseNewLineCharacters(item1)
            Dim value2 As String = _WhitespaceNormaliseService.NormaliseNewLineCharacters(item2)


            Return String.Equals(value1, value2)
        End If
        Return String.Equals(item1, item2)
    End Function

    ''' <summary>
    ''' The object overload reaches this only with two non-null arrays; when called directly, a
    ''' Nothing argument gives False even if both are Nothing.
    ''' </summary>
    Public Shared Function AreEqual(item1 As Byte(), item2 As Byte()) As Boolean
        If item1 Is Nothing Then
            Return False
        End If

        If item2 Is Nothing Then
            Return False
        End If

        Return ByteArrayComparison.UnsafeLongByteComparison(item1, item2)
    End Function
End Class
