Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.IO
Imports System.Text
Imports System.Windows.Markup
Imports SiMon_Classes
Imports SiMon_Common.Interfaces.Services

''' <summary>
''' Shows one schema of the host. Its XAML is taken from the cache, expanded by SiMon_Classes'
''' XamlReplacer (includes, replace tags, user tag, version blocks) and loaded with XamlReader; the
''' data context of the loaded element is the cache's data point dictionary, so "[sName].LastValue"
''' bindings show the values. The display handles what the simon* controls in it raise: a popout
''' opens its schema in a new window (or in its TargetGrid, or closes with Quit), a timeout loads
''' its reset schema into its TargetGrid, a refresh control shows the XAML it receives. Load
''' problems are collected for the debug window and, when ShowExceptionNotification is set, shown
''' in an issue bar.
''' </summary>
Public Class XamlDisplay
    Inherits UserControl

    Private Const _PresentationNamespace As String = "http://schemas.microsoft.com/winfx/2006/xaml/presentation"
    Private Const _XamlNamespace As String = "http://schemas.microsoft.com/winfx/2006/xaml"
    Private Const _SimonNamespace As String = "clr-namespace:SimonVis;assembly=SiMon_ViewerLibrary"

    ''' <summary>
    ''' Raised after the display, or one of its grids, changed to another schema.
    ''' </summary>
    Public Event NavigationToSchema As EventHandler(Of ChangeXamlEventArgs)

    ''' <summary>
    ''' Raised when a control asks to quit (a popout with Quit set).
    ''' </summary>
    Public Event WantsToClose As EventHandler(Of WantsToCloseEventArgs)

    Private ReadOnly _Cache As clsCache
    Private ReadOnly _DialogService As ISimonDialogService
    Private ReadOnly _OwnerWindow As Window
    Private ReadOnly _ShowDebugInformation As Boolean

    Private _SchemaName As String
    Private _Replaces As String()
    Private _LatestXamlCode As String = ""
    Private _ShowExceptionNotification As Boolean
    Private _RefreshPending As Boolean

    ''' <summary>
    ''' Loaded schemas by name and replaces, reused while their XAML holds nothing dynamic.
    ''' </summary>
    Private ReadOnly _CachedSchemas As New Dictionary(Of String, CachedSchema)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _Issues As New ObservableCollection(Of LoggingHelper)
    Private ReadOnly _HookedControls As New List(Of SimonControlBase)
    Private ReadOnly _OpenWindows As New List(Of Window)

    Private ReadOnly _ContentHost As New ContentControl
    Private ReadOnly _IssueBar As New Border
    Private ReadOnly _IssueText As New TextBlock

    ''' <param name="cache">The viewer's cache, with the schemas and data points.</param>
    ''' <param name="schemaName">The schema to show: its name, or the path of a XAML file.</param>
    ''' <param name="replaces">Replace pairs for the schema's replace tags; Nothing for none.</param>
    ''' <param name="isMainDisplay">The display of the viewer itself, not of a popout window.</param>
    ''' <param name="isPreviewView">The controls show a preview and load no data.</param>
    ''' <param name="dialogService">Asks the user (logins, notifications).</param>
    ''' <param name="ownerWindow">Owner of the windows the display opens; Nothing: the window holding it.</param>
    ''' <param name="showDebugInformation">Logs each load.</param>
    ''' <param name="editReplaces">Lets the user edit the replaces before the schema is loaded.</param>
    ''' <param name="loginInformation">The login that opened this display, if one was needed.</param>
    ''' <param name="showExceptionNotification">Shows load problems in the issue bar.</param>
    Public Sub New(cache As clsCache,
                   schemaName As String,
                   replaces As String(),
                   isMainDisplay As Boolean,
                   isPreviewView As Boolean,
                   dialogService As ISimonDialogService,
                   ownerWindow As Window,
                   showDebugInformation As Boolean,
                   editReplaces As Boolean,
                   loginInformation As clsSiMonLoginData,
                   showExceptionNotification As Boolean)

        _Cache = cache
        _DialogService = dialogService
        _OwnerWindow = ownerWindow
        _ShowDebugInformation = showDebugInformation
        _ShowExceptionNotification = showExceptionNotification
        _SchemaName = schemaName
        _Replaces = replaces

        SimonControlBase.SetCacheInstance(Me, cache)
        SimonControlBase.SetDialogService(Me, dialogService)
        SimonControlBase.SetIsPreviewView(Me, isPreviewView)

        _IssueText.Margin = New Thickness(6, 2, 6, 2)
        _IssueText.TextTrimming = TextTrimming.CharacterEllipsis
        _IssueBar.Background = Brushes.LightYellow
        _IssueBar.Child = _IssueText
        _IssueBar.Cursor = Cursors.Hand
        _IssueBar.ToolTip = "Show the issues"
        AddHandler _IssueBar.MouseLeftButtonUp, Sub(sender, e) ShowDebug(GetOwnerWindow())
        DockPanel.SetDock(_IssueBar, Dock.Bottom)

        Dim panel As New DockPanel
        panel.Children.Add(_IssueBar)
        panel.Children.Add(_ContentHost)
        Content = panel

        If cache IsNot Nothing Then
            _ContentHost.DataContext = cache.NewDKCacheDictionary
            AddHandler cache.CachedSchemaXAML.CollectionChanged, AddressOf CachedSchemaXAML_CollectionChanged
        End If

        If editReplaces Then
            _Replaces = AskForReplaces(_Replaces)
        End If

        _ContentHost.Content = LoadSchemaElement(_SchemaName, _Replaces)
        UpdateIssueBar()
    End Sub

#Region "Properties"

    Public Property ShowExceptionNotification As Boolean
        Get
            Return _ShowExceptionNotification
        End Get
        Set(value As Boolean)
            _ShowExceptionNotification = value
            UpdateIssueBar()
        End Set
    End Property

#End Region

#Region "Debug windows"

    Public Sub ShowDebug(ownerWindow As Window)
        Dim window As New winDebugWindow(_Issues)
        ShowWindow(window, ownerWindow)
    End Sub

    ''' <summary>
    ''' Shows the XAML of the last schema loaded, as XamlReader got it.
    ''' </summary>
    Public Sub ShowLatestXamlCode(ownerWindow As Window)
        Dim schema As New clsSchemaXAML With {.sName = _SchemaName, .bXAML = _LatestXamlCode}
        ShowWindow(New winSchemaXAML(schema), ownerWindow)
    End Sub

    Public Sub ShowDKsInViewer(ownerWindow As Window)
        If _Cache Is Nothing Then Return
        ShowWindow(New winDebugDKWindow(_Cache.NewDKCacheDictionary), ownerWindow)
    End Sub

    ''' <summary>
    ''' Lists the schemas the display keeps loaded, with their load time and includes.
    ''' </summary>
    Public Sub ShowCachedSchemaInfo(ownerWindow As Window)
        Dim info As New StringBuilder()
        If _CachedSchemas.Count = 0 Then info.AppendLine("No cached schemas")
        For Each entry In _CachedSchemas
            info.AppendLine($"{entry.Key} ({entry.Value.Timestamp:dd.MM.yyyy HH:mm:ss})")
            If entry.Value.ContainedIncludes.Count > 0 Then
                info.AppendLine("    includes: " & String.Join(", ", entry.Value.ContainedIncludes))
            End If
        Next
        If _DialogService IsNot Nothing Then
            _DialogService.SendNotification("Cached schemas", info.ToString())
        Else
            MessageBox.Show(If(ownerWindow, GetOwnerWindow()), info.ToString(), "Cached schemas")
        End If
    End Sub

    Public Sub ClearCachedSchemas()
        _CachedSchemas.Clear()
    End Sub

    Private Sub ShowWindow(window As Window, ownerWindow As Window)
        Dim owner = If(ownerWindow, GetOwnerWindow())
        If owner IsNot Nothing AndAlso owner IsNot window Then window.Owner = owner
        window.Show()
    End Sub

    Private Function GetOwnerWindow() As Window
        Return If(_OwnerWindow, Window.GetWindow(Me))
    End Function

#End Region

#Region "Loading"

    ''' <summary>
    ''' Loads the current schema again from the cache's XAML (without cached elements).
    ''' </summary>
    Public Function ManuallyUpdateXamlContent() As Task
        Return Dispatcher.InvokeAsync(Sub()
                                          ClearCachedSchemas()
                                          UnhookControls()
                                          _ContentHost.Content = LoadSchemaElement(_SchemaName, _Replaces)
                                          UpdateIssueBar()
                                      End Sub).Task
    End Function

    ''' <summary>
    ''' New schemas from the host replace the shown ones once the change is complete.
    ''' </summary>
    Private Sub CachedSchemaXAML_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        If _RefreshPending Then Return
        _RefreshPending = True
        Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background,
                               New Action(Sub()
                                              _RefreshPending = False
                                              ManuallyUpdateXamlContent()
                                          End Sub))
    End Sub

    ''' <summary>
    ''' The element of a schema, from the display's cache of loaded schemas or newly loaded. A
    ''' schema that does not load gives a text naming the problem.
    ''' </summary>
    Private Function LoadSchemaElement(schemaName As String, replaces As String()) As FrameworkElement
        Dim key = schemaName & "|" & If(replaces Is Nothing, "", String.Join("|", replaces))
        Dim cached As CachedSchema = Nothing
        If _CachedSchemas.TryGetValue(key, cached) Then
            DetachFromParent(cached.LoadedElement)
            Return cached.LoadedElement
        End If

        Dim result = LoadSchema(schemaName, replaces)
        If Not result.Success Then
            Return New TextBlock With {.Text = $"Schema '{schemaName}' could not be loaded: {result.Exception?.Message}",
                                       .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(6)}
        End If

        If result.IsCacheable Then
            Dim entry As New CachedSchema With {.LoadedElement = result.ParsedElement, .Timestamp = Date.Now}
            entry.UpdateIncludes(result.Includes)
            _CachedSchemas(key) = entry
        End If
        Return result.ParsedElement
    End Function

    Private Function LoadSchema(schemaName As String, replaces As String()) As XamlLoaderResult
        Dim schemaXaml As String = Nothing
        Dim schema = _Cache?.CachedSchemaXAML.FirstOrDefault(Function(x) String.Equals(x.sName, schemaName, StringComparison.OrdinalIgnoreCase))
        If schema IsNot Nothing Then
            schemaXaml = schema.bXAML
        ElseIf Not String.IsNullOrWhiteSpace(schemaName) AndAlso File.Exists(schemaName) Then
            schemaXaml = File.ReadAllText(schemaName)
        End If

        If schemaXaml Is Nothing Then
            Dim notFound As New XamlLoaderResult("", New KeyNotFoundException($"Schema '{schemaName}' does not exist."))
            AddIssue($"Schema '{schemaName}' does not exist.", notFound.Exception)
            Return notFound
        End If

        Dim replacer As New RegexXamlReplacer(_Cache, _Cache.UserXAMLTag)
        Dim replaced = replacer.ReplaceAll(schemaXaml, 1, replaces)
        For Each message In replacer.GetErrorMessages()
            AddIssue(message)
        Next
        If _ShowDebugInformation Then Logging.LogInfo($"Loading schema '{schemaName}'")

        Return LoadXaml(replaced.Replacement, replaced.MayBeStatic = 1, replaced.Includes)
    End Function

    ''' <summary>
    ''' Loads XAML whose root may leave out the WPF, x and SimonVis namespace declarations.
    ''' </summary>
    Private Function LoadXaml(code As String, isCacheable As Boolean, includes As HashSet(Of String)) As XamlLoaderResult
        _LatestXamlCode = code
        _Cache?.XamlDebugLogs.Add(code)
        Try
            Dim context As New ParserContext()
            context.XmlnsDictionary.Add("", _PresentationNamespace)
            context.XmlnsDictionary.Add("x", _XamlNamespace)
            context.XmlnsDictionary.Add("SimonVis", _SimonNamespace)
            Dim element = TryCast(XamlReader.Parse(code, context), FrameworkElement)
            If element Is Nothing Then
                Dim wrongRoot As New XamlLoaderResult(code, New InvalidDataException("The root of the XAML is no FrameworkElement."))
                AddIssue(wrongRoot.Exception.Message)
                Return wrongRoot
            End If
            HookControls(element)
            Return New XamlLoaderResult(element, code, isCacheable, includes)
        Catch ex As XamlParseException
            Dim failed As New XamlLoaderResult(code, ex, GetIssueDebugCode(code, ex.LineNumber))
            AddIssue($"XAML error in line {ex.LineNumber}: {ex.Message}{Environment.NewLine}{failed.IssueDebugCode}", ex)
            Return failed
        Catch ex As Exception
            AddIssue(ex.Message, ex)
            Return New XamlLoaderResult(code, ex)
        End Try
    End Function

    ''' <summary>
    ''' The lines around a faulty line, numbered.
    ''' </summary>
    Private Shared Function GetIssueDebugCode(code As String, lineNumber As Integer) As String
        Dim lines = code.Split({vbCrLf, vbLf}, StringSplitOptions.None)
        Dim first = Math.Max(1, lineNumber - 2)
        Dim last = Math.Min(lines.Length, lineNumber + 2)
        Dim result As New StringBuilder()
        For i = first To last
            result.AppendLine($"{i}: {lines(i - 1)}")
        Next
        Return result.ToString()
    End Function

    Private Sub AddIssue(message As String, Optional ex As Exception = Nothing)
        _Issues.Add(New LoggingHelper(message, ex))
        If ex IsNot Nothing Then Logging.LogError(ex) Else Logging.LogInfo(message)
        UpdateIssueBar()
    End Sub

    Private Sub UpdateIssueBar()
        Dim latest = _Issues.LastOrDefault()
        _IssueText.Text = If(latest Is Nothing, "", $"{_Issues.Count} issue(s): {latest.Message}")
        _IssueBar.Visibility = If(_ShowExceptionNotification AndAlso latest IsNot Nothing, Visibility.Visible, Visibility.Collapsed)
    End Sub

    ''' <summary>
    ''' A cached element may still stand in a grid it was shown in before.
    ''' </summary>
    Private Shared Sub DetachFromParent(element As FrameworkElement)
        Select Case True
            Case TypeOf element.Parent Is Panel
                CType(element.Parent, Panel).Children.Remove(element)
            Case TypeOf element.Parent Is ContentControl
                CType(element.Parent, ContentControl).Content = Nothing
            Case TypeOf element.Parent Is Decorator
                CType(element.Parent, Decorator).Child = Nothing
        End Select
    End Sub

#End Region

#Region "Controls of the schema"

    ''' <summary>
    ''' Subscribes to the simon* controls in a loaded element, including the content of timeout
    ''' and zoom controls.
    ''' </summary>
    Private Sub HookControls(element As Object)
        For Each control In FindSimonControls(element)
            If _HookedControls.Contains(control) Then Continue For
            _HookedControls.Add(control)
            Select Case True
                Case TypeOf control Is simonPopout
                    Dim popout = CType(control, simonPopout)
                    AddHandler popout.sbOpenSchemaInNewWindow, AddressOf Popout_OpenSchemaInNewWindow
                    AddHandler popout.sbLoginUnsuccessful, AddressOf Popout_LoginUnsuccessful
                Case TypeOf control Is simonTimeout
                    AddHandler CType(control, simonTimeout).stResetXAML, AddressOf Timeout_ResetXAML
                Case TypeOf control Is simonRefreshXAML
                    AddHandler CType(control, simonRefreshXAML).RefreshContent, AddressOf RefreshXAML_RefreshContent
            End Select
        Next
    End Sub

    Private Sub UnhookControls()
        For Each control In _HookedControls
            Select Case True
                Case TypeOf control Is simonPopout
                    Dim popout = CType(control, simonPopout)
                    RemoveHandler popout.sbOpenSchemaInNewWindow, AddressOf Popout_OpenSchemaInNewWindow
                    RemoveHandler popout.sbLoginUnsuccessful, AddressOf Popout_LoginUnsuccessful
                Case TypeOf control Is simonTimeout
                    RemoveHandler CType(control, simonTimeout).stResetXAML, AddressOf Timeout_ResetXAML
                Case TypeOf control Is simonRefreshXAML
                    RemoveHandler CType(control, simonRefreshXAML).RefreshContent, AddressOf RefreshXAML_RefreshContent
            End Select
        Next
        _HookedControls.Clear()
    End Sub

    Private Shared Iterator Function FindSimonControls(element As Object) As IEnumerable(Of SimonControlBase)
        Dim node = TryCast(element, DependencyObject)
        If node Is Nothing Then Return
        If TypeOf node Is SimonControlBase Then Yield CType(node, SimonControlBase)

        Dim children As New List(Of Object)
        For Each child In LogicalTreeHelper.GetChildren(node)
            children.Add(child)
        Next
        If TypeOf node Is simonTimeout Then children.Add(CType(node, simonTimeout).InnerContent)
        If TypeOf node Is simonZoom Then children.Add(CType(node, simonZoom).InnerContent)

        For Each child In children
            For Each control In FindSimonControls(child)
                Yield control
            Next
        Next
    End Function

    ''' <summary>
    ''' A popout with Quit set asks to close; one with a TargetGrid loads its schema there;
    ''' any other opens its schema in a new window. Both pass its login first.
    ''' </summary>
    Private Async Sub Popout_OpenSchemaInNewWindow(sender As Object, e As OpenSchemaInNewWindowEventArgs)
        Try
            Dim popout = TryCast(sender, simonPopout)
            If popout IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(popout.QuitValue) AndAlso popout.QuitValue <> "0" Then
                RaiseEvent WantsToClose(Me, New WantsToCloseEventArgs())
                Return
            End If

            Dim loginNeeded = e.LoginInformation IsNot Nothing AndAlso Not String.IsNullOrEmpty(e.LoginInformation.LoginNames)
            Dim loginSuccessful = e.LoginInformation Is Nothing OrElse Await clsSiMonButtonLogin.CheckIfLoginNecessaryAndSuccessful(e.LoginInformation)
            If popout IsNot Nothing AndAlso popout.DoActivityLog = 1 Then
                popout.DoActivityLogSiMonButton(e.SchemaName, loginNeeded, Not loginSuccessful)
            End If
            If Not loginSuccessful Then Return

            If popout IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(popout.TargetGrid) Then
                NavigateTo(e.SchemaName, popout.TargetGrid, e.Replaces)
            Else
                OpenSchemaInNewWindow(e)
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private Sub Popout_LoginUnsuccessful(userInput As String)
        AddIssue(SiMon_Languages.Resources.password_not_correct)
    End Sub

    Private Sub Timeout_ResetXAML(sender As Object, e As SimonButtonClickData)
        NavigateTo(e.SchemaName, e.TargetGrid, e.Replaces)
    End Sub

    ''' <summary>
    ''' Shows the XAML a refresh control received in its own grid.
    ''' </summary>
    Private Sub RefreshXAML_RefreshContent(sender As Object, e As RefreshXamlChangeContentEventArgs)
        Dim target = e.RefreshControl.gdsimonRefreshMain
        target.Children.Clear()
        If String.IsNullOrWhiteSpace(e.XamlContent) Then Return
        Dim replacer As New RegexXamlReplacer(_Cache, _Cache.UserXAMLTag)
        Dim replaced = replacer.ReplaceAll(e.XamlContent, 0)
        Dim result = LoadXaml(replaced.Replacement, False, replaced.Includes)
        If result.Success Then target.Children.Add(result.ParsedElement)
    End Sub

    ''' <summary>
    ''' Loads a schema into the element of the display named targetGrid (a panel, content control
    ''' or decorator), or into the whole display when there is none by that name.
    ''' </summary>
    Private Sub NavigateTo(schemaName As String, targetGrid As String, replaces As String())
        Dim root = TryCast(_ContentHost.Content, FrameworkElement)
        Dim target As DependencyObject = Nothing
        If root IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(targetGrid) Then
            ' The schema's name scope also holds names inside a timeout's content, which is no logical child.
            target = If(String.Equals(root.Name, targetGrid), root,
                        If(TryCast(root.FindName(targetGrid), DependencyObject), LogicalTreeHelper.FindLogicalNode(root, targetGrid)))
        End If

        Dim element = LoadSchemaElement(schemaName, replaces)
        Select Case True
            Case target Is Nothing OrElse target Is root
                _SchemaName = schemaName
                _Replaces = replaces
                _ContentHost.Content = element
            Case TypeOf target Is Panel
                CType(target, Panel).Children.Clear()
                CType(target, Panel).Children.Add(element)
            Case TypeOf target Is ContentControl
                CType(target, ContentControl).Content = element
            Case TypeOf target Is Decorator
                CType(target, Decorator).Child = element
        End Select
        UpdateIssueBar()
        RaiseEvent NavigationToSchema(Me, New ChangeXamlEventArgs(schemaName, targetGrid, replaces))
    End Sub

    Private Sub OpenSchemaInNewWindow(e As OpenSchemaInNewWindowEventArgs)
        Dim display As New XamlDisplay(_Cache, e.SchemaName, e.Replaces, False, False, _DialogService,
                                       Nothing, _ShowDebugInformation, e.EditReplaces, e.LoginInformation, _ShowExceptionNotification)
        Dim window As New Window With {.Title = e.SchemaName, .Content = display, .SizeToContent = SizeToContent.WidthAndHeight,
                                       .WindowStartupLocation = WindowStartupLocation.CenterOwner}
        Dim owner = GetOwnerWindow()
        If owner IsNot Nothing Then window.Owner = owner
        AddHandler display.WantsToClose, Sub(s, args) window.Close()
        AddHandler window.Closed, Sub(s, args)
                                      display.CleanUp()
                                      _OpenWindows.Remove(window)
                                  End Sub
        _OpenWindows.Add(window)
        window.Show()
    End Sub

    ''' <summary>
    ''' The replaces as "a|b|c", edited by the user; Cancel keeps them.
    ''' </summary>
    Private Function AskForReplaces(replaces As String()) As String()
        Dim edit As New winStringEdit(If(replaces Is Nothing, "", String.Join("|", replaces)))
        If edit.ShowDialog() = True Then Return edit.CurrentValue.Split("|"c)
        Return replaces
    End Function

#End Region

    ''' <summary>
    ''' Closes the windows the display opened and lets go of the schemas and the cache.
    ''' </summary>
    Public Sub CleanUp()
        For Each window In _OpenWindows.ToList()
            window.Close()
        Next
        _OpenWindows.Clear()
        If _Cache IsNot Nothing Then
            RemoveHandler _Cache.CachedSchemaXAML.CollectionChanged, AddressOf CachedSchemaXAML_CollectionChanged
        End If
        UnhookControls()
        _CachedSchemas.Clear()
        _ContentHost.Content = Nothing
    End Sub

End Class
