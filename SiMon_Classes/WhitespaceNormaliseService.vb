' Turns bare line feeds into the platform newline sequence and detects whether any are present.
' Both operations share one compiled-once shared pattern.
Imports System.Text.RegularExpressions


Public Class WhitespaceNormaliseService
  Implements IWhitespaceNormaliseService

#Region "fields"

  ''' <summary>
  ''' Matches a line feed not preceded by a carriage return, so "\r\n" is left as is and "a\nb"
  ''' becomes "a" + Environment.NewLine + "b".
  ''' </summary>
  Private Shared ReadOnly _FindNewLinesWithoutCarriageReturnRegex As New Regex("((?<!\r)\n)")

#End Region


  Public Function HasNewLineCharactersToNormalise(input As String) As Boolean _
    Implements IWhitespaceNormaliseService.HasNewLineCharactersToNormalise

    If String.IsNullOrWhiteSpace(input) Then Return False
    Return _FindNewLinesWithoutCarriageReturnRegex.IsMatch(input)

  End Function


  Public Function NormaliseNewLineCharacters(input As String) As String _
    Implements IWhitespaceNormaliseService.NormaliseNewLineCharacters

    ' Null, empty or whitespace-only input is returned untouched even if it holds bare line feeds,
    ' which matches the check returning False.
    If String.IsNullOrWhiteSpace(input) Then Return input
    Return _FindNewLinesWithoutCarriageReturnRegex.Replace(input, Function(match) Environment.NewLine)

  End Function

End Class
