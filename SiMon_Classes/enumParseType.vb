''' <summary>
''' How the text value of a data point property is parsed.
''' </summary>
Public Enum enumParseType
    dontParse = 0
    stringParse
    intParse
    longParse
    doubleParse
End Enum
