' Reports one XAML load attempt: a success constructor stores the parsed element, code,
' cacheability and a copy of the given include names, while two failure constructors store the
' code with a general exception or with a parse exception plus debug code.
Imports System.Windows
Imports System.Windows.Markup

Public Class XamlLoaderResult

    ''' <summary>
    ''' Set to True if parsing was successful
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property Success As Boolean

    ''' <summary>
    ''' If <see cref="Success"/> is True, the loaded element will be here.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property ParsedElement As FrameworkElement

    ''' <summary>
    ''' This contains the last parsed xaml code.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property ParsedXamlCode As String

    Public ReadOnly Property Exception As Exception
    Public ReadOnly Property ParseException As XamlParseException
    Public ReadOnly Property IssueDebugCode As String
    Public ReadOnly Property IsCacheable As Boolean
    ''' <summary>
    ''' Always a set, never Nothing; stays empty for failures and for successes given no includes.
    ''' </summary>
    Public ReadOnly Property Includes As New HashSet(Of String)

    Public Sub New(element As FrameworkElement, code As String, isCacheable As Boolean, Optional includes As HashSet(Of String) = Nothing)
        ' A success result must carry an element, so Nothing is rejected before any state is set.
        If element Is Nothing Then
            Throw New ArgumentNullException(NameOf(element))
        End If

        _Success = True
        _ParsedXamlCode = code
        _ParsedElement = element
        _IsCacheable = isCacheable

        If includes IsNot Nothing Then
            For Each include In includes
                Me.Includes.Add(include)
            Next
        End If

    End Sub

    Public Sub New(code As String, exception As Exception)
        _Success = False
        _ParsedXamlCode = code
        _Exception = exception
    End Sub

    Public Sub New(code As String, exception As XamlParseException, issueDebugCode As String)
        _Success = False
        _ParsedXamlCode = code
        _Exception = exception
        ' The parse exception is stored in both properties, so code reading only Exception still
        ' sees it.
        _ParseException = exception
        _IssueDebugCode = issueDebugCode
    End Sub

End Class
