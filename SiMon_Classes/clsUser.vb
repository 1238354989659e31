''' <summary>
''' A user of the host as the cache holds it. rightConfigView gives the user's level;
''' rightCalcView 1 grants DevOps (operations) rights.
''' </summary>
Public Class clsUser
    Public Enum UserTyp
        user = 0
        admin = 1
        admin_DevOps = 2
    End Enum

    Public Property ID As Long
    Public Property Benutzername As String
    Public Property rightConfigView As UserTyp
    Public Property rightCalcView As Integer

    Public ReadOnly Property IsAtLeastAdministrator As Boolean
        Get
            Return rightConfigView = UserTyp.admin OrElse rightConfigView = UserTyp.admin_DevOps
        End Get
    End Property
End Class
