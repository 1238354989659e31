''' <summary>
''' Finds and normalises line feeds that have no carriage return before them.
''' </summary>
Public Interface IWhitespaceNormaliseService
    Function HasNewLineCharactersToNormalise(input As String) As Boolean
    Function NormaliseNewLineCharacters(input As String) As String
End Interface
