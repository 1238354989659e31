''' <summary>
''' Attribute for fields and properties that records a data-configuration property kind, an SQL
''' column name and a parse mode. The constructor turns the parse mode into a delegate stored in
''' parsingFunction, so a reader of the attribute can convert a raw value without its own type
''' switch. When no name is passed, CallerMemberName fills SQLFieldName with the name of the member
''' the attribute is placed on. The dontParse mode, and any value not listed, leave parsingFunction
''' as Nothing, so callers must check it before invoking.
''' </summary>
<AttributeUsage(AttributeTargets.Field Or AttributeTargets.Property)>
Public Class clsAttDKPropType

  Inherits Attribute
  Public _MyType As clsDataKonfig.enumDKProperties
  Public _SQLName As String = ""
  Public _EnumParse As enumParseType = enumParseType.dontParse


  Public Sub New(ByVal prop As clsDataKonfig.enumDKProperties, Optional ByVal parse As enumParseType = enumParseType.dontParse, <System.Runtime.CompilerServices.CallerMemberName> Optional ByVal SQLFieldName As String = "")
    _MyType = prop
    _SQLName = SQLFieldName
    _EnumParse = parse

    Select Case _EnumParse
      Case enumParseType.stringParse
        parsingFunction = AddressOf parse_string
      Case enumParseType.intParse
        parsingFunction = AddressOf parse_int
      Case enumParseType.doubleParse
        parsingFunction = AddressOf parse_double
      Case enumParseType.longParse
        parsingFunction = AddressOf parse_long
      Case enumParseType.dontParse
        parsingFunction = Nothing
      Case Else
        parsingFunction = Nothing
    End Select

  End Sub


  ''' <summary>
  ''' Integer.TryParse returns False and sets result to 0 when the input does not parse, for example
  ''' "12a".
  ''' </summary>
  Public Shared Function parse_int(ByVal input As Object, ByRef result As Integer) As Boolean
    Return Integer.TryParse(input, result)
  End Function

  Public Shared Function parse_long(ByVal input As Object, ByRef result As Long) As Boolean
    Return Long.TryParse(input, result)
  End Function

  Public Shared Function parse_double(ByVal input As Object, ByRef result As Double) As Boolean
    parse_double = Double.TryParse(input, result)
  End Function

  ''' <summary>
  ''' Returns True for every input, so string-mode parsing cannot report a failed conversion.
  ''' </summary>
  Public Shared Function parse_string(ByVal input As Object, ByRef result As String) As Boolean
    result = input.ToString
    Return True
  End Function

  ''' <summary>
  ''' Output is ByRef Object so that one delegate type can hold each of the typed parse functions.
  ''' </summary>
  Public Delegate Function ParsingDelegate(input As Object, ByRef output As Object) As Boolean

  Public parsingFunction As ParsingDelegate

End Class
