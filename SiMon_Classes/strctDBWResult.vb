''' <summary>
''' Each setter assigns its field on the structure and returns Me as a copy. In a chain, later
''' setters change only the returned copy, so keep the final returned value.
''' </summary>
Public Structure strctDBWResult

    Public Result As Boolean

    Public AdditionalInfo As String

    Public Reason As String

    Public Function SetReasonAndReturn(input As String) As strctDBWResult
        Reason = input

        Return Me
    End Function

    Public Function SetResultAndReturn(input As Boolean) As strctDBWResult
        Result = input
        Return Me
    End Function

    Public Function SetAdditionalInfoAndReturn(input As String) As strctDBWResult
        AdditionalInfo = input

        Return Me
    End Function

End Structure
