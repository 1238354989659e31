' Reads metadata attached to enum members by reflecting on the field named after the value.
Imports System.ComponentModel

Public Module modEnumExtensions

    ''' <summary>
    ''' Get Value of a Enum as string
    ''' </summary>
    ''' <param name="EnumConstant"> Enum Typ to Convert to String</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()>
    Public Function GetEnumDescription(EnumConstant As [Enum]) As String
        ' The value must be a single named member, because the field is found by the name that
        ' ToString returns. When no DescriptionAttribute exists, that name itself is returned.
        Dim fieldinfo As Reflection.FieldInfo = EnumConstant.GetType().GetField(EnumConstant.ToString())
        Dim attr() As DescriptionAttribute =
            DirectCast(fieldinfo.GetCustomAttributes(GetType(DescriptionAttribute), False), DescriptionAttribute())
        If attr.Length > 0 Then
            Return attr(0).Description
        Else
            Return EnumConstant.ToString()
        End If
    End Function


    <Runtime.CompilerServices.Extension()>
    Public Function GetEnumAttribute(Of TAttribute)(EnumValue As [Enum]) As TAttribute
        Dim enumType As Type = EnumValue.GetType()
        Dim name As String = [Enum].GetName(enumType, EnumValue)
        ' SingleOrDefault yields the default when the attribute is absent and throws when more
        ' than one is present.
        Return enumType.GetField(name) _
            .GetCustomAttributes(False) _
            .OfType(Of TAttribute)() _
            .SingleOrDefault()
    End Function
End Module
