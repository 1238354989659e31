' Attribute for methods that records a function name, type, description and code sample as
' settable metadata.
Imports System.Runtime.CompilerServices

<AttributeUsage(AttributeTargets.Method, inherited:=True)>
Public Class DBWFunctionAttribute
    Inherits Attribute

    ''' <summary>
    ''' When no name is passed, CallerMemberName lets the compiler supply the decorated method's
    ''' name.
    ''' </summary>
    Sub New(<CallerMemberName> Optional _functionname As String = "")
        FunctionName = _functionname
    End Sub

    Property FunctionName As String = ""
    Property FunctionType As DBWFunctionType = DBWFunctionType.none
    Property Description As String = ""
    Property CodeSample As String = ""
End Class
