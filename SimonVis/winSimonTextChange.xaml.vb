' A dialog for entering a new value for one data configuration entry, looked up in the cache by
' name. The value is edited as text, and a date-time picker sets its timestamp. On OK the change
' is logged with the user name and the old and new values. Numeric values are converted to the
' invariant websocket format, then the value and timestamp are posted through the cache's
' websocket sender. Enter confirms in single-line mode, and Escape cancels.
Imports SiMon_Classes
Imports SiMon_Languages
Imports System.Windows
Imports System.Windows.Input

Public Class winSimonTextChange
    Private ReadOnly _Cache As clsCache
    Private ReadOnly _DKSName As String = ""
    Private ReadOnly _IsMultiLine As Boolean = False

    Private ReadOnly _CurrentCulture As System.Globalization.CultureInfo

    Public Sub New(cache As clsCache, sName As String, IsNewValue As Boolean, Optional multiLine As Boolean = False)

        Try
            InitializeComponent()
            _Cache = cache
            _DKSName = sName
            _IsMultiLine = multiLine

            _CurrentCulture = System.Globalization.CultureInfo.CurrentCulture
            ' Shows the current culture, because numeric input is parsed by that culture's decimal
            ' separator.
            CultureIdentifier.Content = _CurrentCulture.Name
            CultureDescription.Content = SiMon_Languages.Resources.currentculture_decimalseparator_desc
            dtpPicker.Culture = _CurrentCulture

            Dim dk As clsDataKonfig = Nothing
            ' The text box is filled with the stored last value only when an existing value is
            ' being edited and the name is found. The empty-name check keeps a blank key out of
            ' the lookup.
            If (Not IsNewValue And (Not String.IsNullOrEmpty(sName) AndAlso cache.NewDKCacheDictionary.TryGetValue(_DKSName, dk))) Then
                tbMain.Text = dk.LastValue
            Else
                tbMain.Text = ""
            End If

            If multiLine = True Then
                tbMain.AcceptsReturn = True
                tbMain.AcceptsTab = True
                tbMain.TextWrapping = TextWrapping.Wrap
            End If


            ' The picker starts at the current time; btOk_Click falls back to Now if it is
            ' cleared.
            dtpPicker.SelectedDateTime = Now

            tbMain.Focus()
        Catch ex As Exception
            LogError(ex)
        End Try


    End Sub

    Private Sub btAbbruch_Click(sender As Object, e As RoutedEventArgs) Handles btAbbruch.Click
        Try
            Me.Close()
        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    Private Sub btOk_Click(sender As Object, e As RoutedEventArgs) Handles btOk.Click
        Try

            With _Cache
                Dim wsSender As IViewerWebsocketSender = .WebsocketSender
                Dim dk As clsDataKonfig = Nothing
                Dim input As String = tbMain.Text
                Dim inputTime As DateTime
                If (dtpPicker.SelectedDateTime.HasValue) Then
                    inputTime = dtpPicker.SelectedDateTime.Value
                Else
                    inputTime = DateTime.Now
                End If

                If .NewDKCacheDictionary.TryGetValue(_DKSName, dk) Then
                    Dim log As String
                    ' The log entry records the old LastValue beside the new text and is written
                    ' before the value is posted.
                    log = String.Format(SiMon_Languages.Resources.user_dk_changes, .UserName,
                                        dk.sName,
                                        dk.LastValue,
                                        tbMain.Text
                                       )
                    .TryDKLog(log)
                    Dim userInput As String = tbMain.Text

                    Dim correctFormat As String = GetInputInCorrectFormat(dk, userInput)

                    Dim inputTimeWS = inputTime.ToWebsocketString
                    wsSender.PostDKToWebsocket(dk, correctFormat, inputTimeWS)
                Else
                    ' uups
                End If
                ' The window closes whether or not the name was found in the cache.
                Me.Close()
            End With

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' For numeric entries, the input is parsed with the current culture and sent in invariant
    ''' form. For example, "3,5" under a comma-decimal culture parses to 3.5. Text that does not
    ''' parse, and any non-numeric type, is returned unchanged.
    ''' </summary>
    Private Function GetInputInCorrectFormat(dk As clsDataKonfig, input As String) As String
        If (dk Is Nothing) Then Return input

        Select Case dk.valuetyp
            Case clsDataKonfig.DataKonfigTyp._Numeric
                Dim value As Double = 0
                If Not Double.TryParse(input, value) Then
                    Return input
                End If

                ' We always send and write to the sysdb in invariant format, no matter what
                ' We have to find the actual dk double value in the input (string) and change to invariant
                Return value.ToWebsocketString()
            Case Else
                Return input
        End Select
    End Function

    Private Sub Window_KeyUp(sender As Object, e As KeyEventArgs)
        Try
            Select Case e.Key
                Case Key.Enter
                    ' In multi-line mode the text box accepts Return, so Enter adds a line break
                    ' instead of confirming.
                    If Not _IsMultiLine Then
                        btOk_Click(New Object, New RoutedEventArgs)
                    End If
                Case Key.Escape
                    btAbbruch_Click(New Object, New RoutedEventArgs)
            End Select
        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

End Class
