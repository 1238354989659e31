''' <summary>
''' Define how we parse values based on their string representation into the DK Row.
''' </summary>
''' <remarks>Needed because we have certain cases which are very special. Ex: Monokristallin hat Index, xNetSqlExecute ist XAML</remarks>
Public Enum DKArtParseType
    ''' <summary>
    ''' defaultParse is 0, so an unset parse type means default parsing. The other members each
    ''' name a fixed target type.
    ''' </summary>
    defaultParse
    strValueMapsDirectyToXAML
    strValueMapsToString
    strValueMapsToDouble
    strValueMapsToDateTime
    strValueMapsToInteger
End Enum
