' Handles a left-button release on a toggle control that flips 0/1 values of the cache entries
' named in TargetDataKonfig. A Ctrl-click only shows an info text listing the entries and
' IsMaster. Otherwise IsMaster picks the mode: in master mode one value, taken from the first
' entry, goes to all entries; in the other mode each entry is flipped on its own. Every change is
' written to the DK log, also to the activity log when DoActivityLog is 1, and then posted through
' CacheInstance.WebsocketSender. The property change callbacks are empty, so the properties are
' read only at click time.
Imports Simon_MobileAppWebsocketVBHandler
Imports SiMon_DataValue.DataValue
Imports SiMon_Common.ViewerExtensions
Imports System.Text
Imports System.Windows
Imports System.Windows.Input
Imports SiMon_Classes

Partial Public Class simonControlToggle
    Inherits SimonControlBase

    Private m_IsMaster As Integer
    Private m_DoActivityLog As Integer
    Private m_TargetDataKonfig As String

    ''' <summary>
    ''' IsMaster is expected to be 0 or 1. Without Ctrl, any other value makes a click do nothing.
    ''' </summary>
    Public Shared ReadOnly IsMasterProperty As DependencyProperty = DependencyProperty.Register("IsMaster", GetType(Integer), GetType(simonControlToggle), New FrameworkPropertyMetadata(0, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf IsMasterChanged))
    Public Shared ReadOnly DoActivityLogProperty As DependencyProperty = DependencyProperty.Register("DoActivityLog", GetType(Integer), GetType(simonControlToggle), New FrameworkPropertyMetadata(0, FrameworkPropertyMetadataOptions.AffectsRender, AddressOf DoActivityLogChanged))
    ''' <summary>
    ''' TargetDataKonfig holds a pipe-separated list of cache keys such as "A|B"; the default is an
    ''' empty string.
    ''' </summary>
    Public Shared ReadOnly TargetDataKonfigProperty As DependencyProperty = DependencyProperty.Register("TargetDataKonfig", GetType(String), GetType(simonControlToggle), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf TargetDataKonfigChanged))
    Public Property IsMaster() As Integer
        Get
            Return CInt(GetValue(IsMasterProperty))
        End Get
        Set(ByVal value As Integer)
            SetValue(IsMasterProperty, value)
        End Set
    End Property

    Private Shared Sub IsMasterChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

    End Sub

    Public Property DoActivityLog() As Integer
        Get
            Return CInt(Me.GetValue(DoActivityLogProperty))
        End Get
        Set(ByVal value As Integer)
            SetValue(DoActivityLogProperty, value)
        End Set
    End Property

    Private Shared Sub DoActivityLogChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

    End Sub

    Public Property TargetDataKonfig() As String
        Get
            Return CStr(GetValue(TargetDataKonfigProperty))
        End Get
        Set(ByVal value As String)
            SetValue(TargetDataKonfigProperty, value)
        End Set
    End Property

    Private Shared Sub TargetDataKonfigChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

    End Sub

    ''' <summary>
    ''' Ctrl is tested first, so a Ctrl-click never changes values, even when IsMaster is 1. Any
    ''' exception is logged and swallowed, and entries posted before the failure stay sent.
    ''' </summary>
    Private Sub UserControl_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        Try

            Dim websocketSender = CacheInstance.WebsocketSender
            If Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl) Then

                ' Strg + linke Maustaste: Tooltipp anzeigen

                Dim datk() As String = userControl.GetValue(TargetDataKonfigProperty).ToString.Split("|", StringSplitOptions.None)

                ' The split keeps empty items, so "A||B" shows an empty DataKonfig line in the
                ' info text.
                Dim toolTipBuilder As New StringBuilder()

                For Each dkString In datk
                    toolTipBuilder.Append("DataKonfig: ").AppendLine(dkString)
                Next

                toolTipBuilder.Append("IsMaster: ").AppendLine(CStr(IsMaster))

                Dim toolTipText = toolTipBuilder.ToString()
                ' The mouse position is converted to screen coordinates so the info text appears
                ' at the cursor.
                Dim screenPointPosition As Point = PointToScreen(Mouse.GetPosition(Me))

                ShowSimonInfoWithText(toolTipText, screenPointPosition)

            ElseIf IsMaster = 1 Then

                ' IsMaster: Rechne substitier Zielvariable aus und setze dann alle DKs auf diese Zielvariable
                Dim datk() As String = userControl.GetValue(TargetDataKonfigProperty).ToString.Split("|", StringSplitOptions.None)
                Dim zieldatk As clsDataKonfig = Nothing
                ' Only the first listed name decides the new value. If it is not in the cache, no
                ' entry is changed at all.
                If CacheInstance.NewDKCacheDictionary.TryGetValue(datk(0), zieldatk) Then
                    ' Flip rule: 0 becomes 1 and 1 becomes 0. Any other value keeps its integer
                    ' conversion, so a last value of 5 posts 5 unchanged.
                    Dim newValue As Integer = CInt(zieldatk.LastValue)
                    Select Case zieldatk.LastValue
                        Case 0
                            newValue = 1
                        Case 1
                            newValue = 0
                    End Select

                    ' Every listed name gets the same value. Names missing from the cache are
                    ' skipped without a log line.
                    For Each dk In datk
                        ' Den Masterdk im letzten Loop noch einmal schreiben ist unschön, aber nur leicht ineffizient und dafür einfach
                        Dim dkx As clsDataKonfig = Nothing
                        If CacheInstance.NewDKCacheDictionary.TryGetValue(dk, dkx) Then

                            ' The log text is built before posting, so it pairs the old LastValue
                            ' with the new value.
                            Dim str = String.Format(SiMon_Languages.Resources.user_dk_changes, CacheInstance.UserName, dkx.sName, dkx.LastValue, newValue)
                            CacheInstance.TryDKLog(str)
                            If DoActivityLog = 1 Then
                                CacheInstance.DoActivityLogDKChange(dkx.sName, dkx.LastValue, CStr(newValue), "")
                            End If
                            ' The new value is sent as its integer string, for example "1".
                            websocketSender.PostDKToWebsocket(dkx, newValue.ToString, "")

                        End If
                    Next
                End If

            ElseIf IsMaster = 0 Then

                ' Nicht IsMaster: Setzen jedes DK einzeln
                Dim datk() As String = userControl.GetValue(TargetDataKonfigProperty).ToString.Split("|", StringSplitOptions.None)
                ' Each entry is flipped from its own last value. With A=0 and B=1 the result is
                ' A=1 and B=0, whereas master mode with A first would set both to 1.
                For Each dkName In datk
                    Dim dk As clsDataKonfig = Nothing
                    If CacheInstance.NewDKCacheDictionary.TryGetValue(dkName, dk) Then

                        Dim newValue As Integer = CInt(dk.LastValue)
                        Select Case dk.LastValue
                            Case 0
                                newValue = 1
                            Case 1
                                newValue = 0
                        End Select
                        Dim str = String.Format(SiMon_Languages.Resources.user_dk_changes, CacheInstance.UserName, dk.sName, dk.LastValue, newValue)
                        CacheInstance.TryDKLog(str)
                        If DoActivityLog = 1 Then
                            CacheInstance.DoActivityLogDKChange(dk.sName, dk.LastValue, CStr(newValue), "")
                        End If
                        websocketSender.PostDKToWebsocket(dk, newValue.ToString, "")

                    End If

                Next

            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try

    End Sub

End Class
