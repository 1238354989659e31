''' <summary>
''' Maps operator strings to VersionCompareOperator values and compares System.Version instances on
''' a chosen number of components. VersionOperatorAttribute attaches one or more operator strings to
''' an enum member. GetVersionOperator reads them by reflection, and a lazily built dictionary
''' inverts them so that GetVersionCompareOperator can resolve a string to its member. IsEqualTo
''' through IsGreaterOrEqualThan all reduce to CompareVersions and test its -1, 0 or 1 result.
''' </summary>
Public Class VersionOperatorAttribute
    Inherits Attribute
    ''' <summary>
    ''' Defaults to an empty array, and the public constructor replaces it with the given strings.
    ''' An attribute with no strings adds no table entries.
    ''' </summary>
    Public ReadOnly Operators() As String = {}

    Private Sub New()

    End Sub

    Public Sub New(ParamArray operators As String())
        Me.Operators = operators
    End Sub

End Class

Public Module VersionCompareOperatorStringExtension

    ''' <summary>
    ''' Lazy puts off building the table until the first lookup, and in its default thread-safe mode
    ''' it runs CreateOperatorDictionary at most once.
    ''' </summary>
    Private ReadOnly _OperatorTable As New Lazy(Of Dictionary(Of String, VersionCompareOperator))(AddressOf CreateOperatorDictionary)

    Private Function CreateOperatorDictionary() As Dictionary(Of String, VersionCompareOperator)
        Dim operatorTable As New Dictionary(Of String, VersionCompareOperator)()
        For Each compareOperator In [Enum].GetValues(GetType(VersionCompareOperator)).OfType(Of VersionCompareOperator)()
            Dim operatorStrings = GetVersionOperator(compareOperator)
            If operatorStrings Is Nothing OrElse operatorStrings.Length = 0 Then
                Continue For
            End If

            For Each operatorString As String In operatorStrings
                ' Each operator string must be unique across all enum members, because
                ' Dictionary.Add throws on a duplicate key.
                operatorTable.Add(operatorString, compareOperator)
            Next
        Next
        Return operatorTable
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function GetVersionOperator(EnumConstant As [Enum]) As String()
        ' Finds the enum field by its name. Only the first VersionOperatorAttribute is used, and a
        ' member without one yields an empty array.
        Dim fi As Reflection.FieldInfo = EnumConstant.GetType().GetField(EnumConstant.ToString())
        Dim attr() As VersionOperatorAttribute = CType(fi.GetCustomAttributes(GetType(VersionOperatorAttribute), False), VersionOperatorAttribute())

        If (attr.Length > 0) Then
            Return attr(0).Operators
        Else
            Return New String() {}
        End If
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function GetVersionCompareOperator(operatorValue As String) As VersionCompareOperator?
        ' Null, empty or whitespace-only input returns Nothing without building the table.
        If String.IsNullOrWhiteSpace(operatorValue) Then
            Return Nothing
        End If

        Dim operatorTable = _OperatorTable.Value
        If operatorTable IsNot Nothing Then
            Dim compareOperator As VersionCompareOperator = VersionCompareOperator.Equal
            ' The lookup uses the default string comparer, so the match is exact and
            ' case-sensitive, and surrounding spaces are not trimmed. An unknown string returns
            ' Nothing.
            If operatorTable.TryGetValue(operatorValue, compareOperator) Then
                Return compareOperator
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Gets whether v1 is equal to v2 by comparing the significant parts only.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function IsEqualTo(v1 As Version, v2 As Version, significantParts As Integer) As Boolean
        Return VersionCompareOperatorStringExtension.CompareVersions(v1, v2, significantParts) = 0
    End Function

    ''' <summary>
    ''' Gets whether v1 is not equal to v2 by comparing the significant parts only.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function IsNotEqualTo(v1 As Version, v2 As Version, significantParts As Integer) As Boolean
        Return VersionCompareOperatorStringExtension.CompareVersions(v1, v2, significantParts) <> 0
    End Function

    ''' <summary>
    ''' Gets whether v1 is less or equal than v2 by comparing the significant parts only.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function IsLessOrEqualThan(v1 As Version, v2 As Version, significantParts As Integer) As Boolean
        Return VersionCompareOperatorStringExtension.CompareVersions(v1, v2, significantParts) <= 0
    End Function

    ''' <summary>
    ''' Gets whether v1 is less than v2 by comparing the significant parts only.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function IsLessThan(v1 As Version, v2 As Version, significantParts As Integer) As Boolean
        Return VersionCompareOperatorStringExtension.CompareVersions(v1, v2, significantParts) < 0
    End Function

    ''' <summary>
    ''' Gets whether v1 is greater than v2 by comparing the significant parts only.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function IsGreaterThan(v1 As Version, v2 As Version, significantParts As Integer) As Boolean
        Return VersionCompareOperatorStringExtension.CompareVersions(v1, v2, significantParts) > 0
    End Function

    ''' <summary>
    ''' Gets whether v1 is greater or equal than v2 by comparing the significant parts only.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function IsGreaterOrEqualThan(v1 As Version, v2 As Version, significantParts As Integer) As Boolean
        Return VersionCompareOperatorStringExtension.CompareVersions(v1, v2, significantParts) >= 0
    End Function

    ''' <summary>
    ''' Compares Major, Minor, Build and Revision in turn and stops at the first difference within
    ''' the first significantParts components. Values below 1 treat every pair as equal, and values
    ''' above 4 act like 4. Example: 1.2.3 against 1.2.5 gives 0 with two parts and -1 with three. A
    ''' Version built from two numbers has Build -1, so with three parts 1.2 is less than 1.2.0.
    ''' </summary>
    Private Function CompareVersions(v1 As Version, v2 As Version, significantParts As Integer) As Integer
        If significantParts >= 1 AndAlso v1.Major <> v2.Major Then
            Return If(v1.Major > v2.Major, 1, -1)
        End If

        If significantParts >= 2 AndAlso v1.Minor <> v2.Minor Then
            Return If(v1.Minor > v2.Minor, 1, -1)
        End If

        If significantParts >= 3 AndAlso v1.Build <> v2.Build Then
            Return If(v1.Build > v2.Build, 1, -1)
        End If

        If significantParts >= 4 AndAlso v1.Revision <> v2.Revision Then
            Return If(v1.Revision > v2.Revision, 1, -1)
        End If

        Return 0
    End Function
End Module
