' Holds the outcome of an init request: either a failure reason, or the answer as raw text
' together with its parsed JSON object.
Imports Newtonsoft.Json.Linq

Public Class clsInitRequestResultArgs

    Public Enum UnsuccessfulInitRequestReason
        Unknown
        Timeout
        NoPayload
        Cancelled
    End Enum

    Public Sub New(unsuccessfulReason As UnsuccessfulInitRequestReason)
        Me.WasSuccessful = False
        Me.UnsuccessfulReason = unsuccessfulReason
    End Sub

    Public Sub New(answerText As String, answerItem As JObject)
        Me.WasSuccessful = True
        Me.AnswerText = answerText
        Me.AnswerItem = answerItem
    End Sub

    Public ReadOnly Property WasSuccessful As Boolean
    Public ReadOnly Property AnswerText As String
    Public ReadOnly Property AnswerItem As JObject
    ''' <summary>
    ''' Only meaningful when WasSuccessful is False; the success constructor leaves it at Unknown,
    ''' the enum's default value.
    ''' </summary>
    Public ReadOnly Property UnsuccessfulReason As UnsuccessfulInitRequestReason

End Class
