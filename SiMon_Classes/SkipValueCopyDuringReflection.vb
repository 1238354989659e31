' Defines a property attribute with a Skip flag, plus a helper that reports whether a reflected
' property carries that attribute with Skip set.
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports OneOf

<AttributeUsage(AttributeTargets.Property)>
Public Class SkipValueCopyDuringReflectionAttribute
    Inherits Attribute

    Sub New(Optional skip As Boolean = True)
        _Skip = skip
    End Sub

    ReadOnly Property Skip As Boolean

End Class

Public Module SkipValueCopyDuringReflectionAttributeExtensions

    Public Function ShouldSkipDuringReflection(pi As PropertyInfo) As Boolean
        Dim attr As SkipValueCopyDuringReflectionAttribute = pi.GetCustomAttribute(Of SkipValueCopyDuringReflectionAttribute)()
        ' A missing attribute counts as not skipped, and <SkipValueCopyDuringReflection(False)>
        ' also returns False.
        Return attr IsNot Nothing AndAlso attr.Skip
    End Function

End Module
