' Namespaces
Imports System.Text

''' <summary>
''' Event data naming a schema, or alternatively a grid, whose XAML is to change, together with the
''' replacement entries to apply.
''' </summary>
Public Class ChangeXamlEventArgs
    Inherits System.EventArgs

#Region "Properties"

    Private _TargetSchema As String
    Private _TargetGrid As String
    ''' <summary>
    ''' Read as consecutive pairs: each even index is followed by its partner at the next odd index.
    ''' </summary>
    Private _Replaces As String()

    ''' <summary>
    ''' The name of the target schema to change.
    ''' </summary>
    Public ReadOnly Property TargetSchema As String
        Get
            Return _TargetSchema
        End Get
    End Property

    ''' <summary>
    ''' The name of the target grid. This name could be used as an alternative identifier for a xaml to change.
    ''' </summary>
    Public ReadOnly Property TargetGrid As String
        Get
            Return _TargetGrid
        End Get
    End Property

    ''' <summary>
    ''' The replace instructions
    ''' </summary>
    Public ReadOnly Property Replaces As String()
        Get
            Return _Replaces
        End Get
    End Property

#End Region

#Region "Methods"

    Public Sub New(targetschema As String, targetgrid As String, replaces() As String)
        _TargetSchema = targetschema
        _TargetGrid = targetgrid
        _Replaces = replaces
    End Sub

    ''' <summary>
    ''' Formats the pairs for display: {"a","b","c","d"} gives "a -&gt; b, c -&gt; d", and an
    ''' odd-length {"a","b","c"} ends in "c -&gt; " with nothing after the arrow.
    ''' </summary>
    Public Function GetReadableReplaces() As String
        ' Zero or one entry cannot form a pair, so the localized no-replaces text is returned.
        If Replaces Is Nothing OrElse Replaces.Length <= 1 Then
            Return SiMon_Languages.Resources.no_replaces
        Else
            Dim totalLength As Integer = Replaces.Length
            Dim result As New StringBuilder()

            Try
                For i As Integer = 0 To totalLength - 1 Step 2
                    If i < totalLength Then
                        result.Append(Replaces(i)).Append(" -> ")
                    End If
                    If i + 1 < totalLength Then
                        result.Append(Replaces(i + 1))
                    Else
                        result.Append("")
                    End If

                    ' A separator follows only when another pair starts after this one.
                    If i + 2 < totalLength Then
                        result.Append(", ")
                    End If
                Next
            Catch ex As Exception
                ' If building fails, the raw entries are returned comma-joined instead.
                Return String.Join(", ", Replaces)
            End Try

            Return result.ToString()
        End If
    End Function

#End Region

End Class
