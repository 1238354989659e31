''' <summary>
''' String extension helpers for case-insensitive comparison, padding and truncation to fixed
''' widths, and conversion of textual booleans.
''' </summary>
Public Module modStringExtensions
    <Runtime.CompilerServices.Extension()>
    Public Function EqualTo(s1 As String, s2 As String) As Boolean
        ' Or evaluates both sides; if either is Nothing the result is False, so two Nothing
        ' strings are not equal.
        If s1 Is Nothing Or s2 Is Nothing Then
            Return False
        End If

        ' Differing lengths return False before the invariant case-insensitive comparison runs.
        If s1.Length <> s2.Length Then
            Return False
        End If

        Return s1.Equals(s2, StringComparison.InvariantCultureIgnoreCase)
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function ContainsInvariant(s1 As String, s2 As String) As Boolean
        ' A blank haystack or needle gives False; otherwise the method does a case-insensitive
        ' substring search.
        If String.IsNullOrWhiteSpace(s1) Then
            Return False
        End If

        If String.IsNullOrWhiteSpace(s2) Then
            Return False
        End If

        Return s1.IndexOf(s2, StringComparison.InvariantCultureIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Takes an input string and modifies the size to a given size.
    ''' If the string is larger than specified, the string gets truncated.
    ''' If the string is shorter, the string gets filled up with the specified filling character
    ''' </summary>
    ''' <param name="inputString">String to Size</param>
    ''' <param name="desiredLength">Required length</param>
    ''' <param name="fillCharacter">Character when filling up the string. Default=" "</param>
    ''' <returns></returns>
    ''' <remarks>If an empty or white space string, nothing gets padded, so use with caution</remarks>
    <Runtime.CompilerServices.Extension()>
    Public Function SizeStringToLength(inputString As String, desiredLength As Integer, Optional fillCharacter As Char = " "c, Optional rightAligned As Boolean = False) As String
        ' Blank input, including spaces only, becomes desiredLength fill characters, and its own
        ' content is discarded.
        If String.IsNullOrWhiteSpace(inputString) Then
            Return New String(fillCharacter, desiredLength)
        End If

        If inputString.Length > desiredLength Then
            inputString = inputString.Substring(0, desiredLength)
        End If

        ' For example, "abc" sized to 5 with "-" gives "abc--", or "--abc" right-aligned; "abcdef"
        ' sized to 4 gives "abcd".
        If rightAligned Then
            Return String.Format("{0}{1}", New String(fillCharacter, desiredLength - inputString.Length), inputString)
        Else
            Return String.Format("{0}{1}", inputString, New String(fillCharacter, desiredLength - inputString.Length))
        End If
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function IsNullOrEmpty(valueString As String) As Boolean
        Return String.IsNullOrEmpty(valueString)
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function IsNullOrWhiteSpace(valueString As String) As Boolean
        Return String.IsNullOrWhiteSpace(valueString)
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function EqualsOneOf(valueString As String, ParamArray compareValues() As String) As Boolean
        ' Ordinal, case-insensitive match against any non-blank candidate; blank input or blank
        ' candidates never match.
        If String.IsNullOrWhiteSpace(valueString) Then
            Return False
        End If
        If compareValues Is Nothing OrElse compareValues.Length <= 0 Then
            Return False
        End If

        For Each entry In compareValues

            If String.IsNullOrWhiteSpace(entry) Then
                Continue For
            End If

            If String.Equals(valueString, entry, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next

        Return False
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function Truncate(valueString As String, maxLength As Integer, Optional truncationSuffix As String = "") As String
        ' For Nothing the lifted comparison is not True, so Nothing is returned unchanged. The
        ' suffix is added after cutting, e.g. "abcdef", 3, "..." gives "abc...", which is six
        ' characters.
        If valueString?.Length > maxLength Then
            Return valueString.Substring(0, maxLength) + truncationSuffix
        End If

        Return valueString
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function FBStringToBool(valueString As String) As Boolean
        ' Only text that parses to the integer 1 gives True, e.g. "2" gives False; non-numeric
        ' text throws from Integer.Parse.
        Return Integer.Parse(valueString) = 1
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function SQLStringToBool(valueString As String) As Boolean
        ' Accepts only Boolean.TryParse text such as "true" in any case; "1" or unparsable text
        ' gives False.
        Dim parsedValue As Boolean = False
        If Boolean.TryParse(valueString, parsedValue) Then
            Return parsedValue
        End If

        Return False
    End Function
End Module
