''' <summary>
''' Description of a package: its notes, each a markdown text under a name. Notes that are not
''' visible to users are developer notes.
''' </summary>
Public Class clsPaketBeschreibung

    Public Property MarkdownEntries As New List(Of clsMarkdownEntry)

End Class

''' <summary>
''' One note of a package description.
''' </summary>
Public Class clsMarkdownEntry

    Public Property sname As String
    Public Property Content As String
    Public Property IsVisibleToUser As Boolean

End Class
