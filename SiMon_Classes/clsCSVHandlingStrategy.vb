''' <summary>
''' Strategies for existing CSV data; IgnoreExistingData is zero, the default.
''' </summary>
Public Enum clsCSVHandlingStrategy
    IgnoreExistingData

    RemoveSingleExistingDate

    RemoveFirstNLines
End Enum
