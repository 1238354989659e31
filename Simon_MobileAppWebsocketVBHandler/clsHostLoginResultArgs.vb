''' <summary>
''' Carries a host login outcome. The failure constructor sets WasSuccessful to False with a reason
''' and a detail reason that defaults to Unknown, leaving ResultingSocket Nothing. The success
''' constructor stores the socket with the startup schema and user XAML tag. Both give the two
''' strings an empty value when none is passed.
''' </summary>
Public Class clsHostLoginResultArgs

    Public Sub New(unsuccessfulReason As UnsuccessfulHostRequestReason, Optional unsuccessfulDetailReason As UnsuccessfulHostRequestReason = UnsuccessfulHostRequestReason.Unknown)
        Me.WasSuccessful = False
        Me.UnsuccessfulReason = unsuccessfulReason
        Me.UnsuccessfulDetailReason = unsuccessfulDetailReason
        Me.StartupSchema = ""
        Me.UserXamlTag = ""
    End Sub

    Public Sub New(socket As IWebsocket, Optional startupschema As String = "", Optional userxamltag As String = "")
        Me.WasSuccessful = True
        Me.ResultingSocket = socket
        Me.StartupSchema = startupschema
        Me.UserXamlTag = userxamltag
    End Sub

    Public ReadOnly Property WasSuccessful As Boolean
    Public ReadOnly Property ResultingSocket As IWebsocket
    Public ReadOnly Property UnsuccessfulReason As UnsuccessfulHostRequestReason
    Public ReadOnly Property UnsuccessfulDetailReason As UnsuccessfulHostRequestReason
    Public ReadOnly Property StartupSchema As String
    Public ReadOnly Property UserXamlTag As String

End Class
