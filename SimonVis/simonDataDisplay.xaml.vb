' Shows the text value of a clsDataKonfig as a table in a WPF DataGrid, lets the user export that
' text to a file, and sends edited tables back as text. On load the configuration object is taken
' from TargetDataKonfigObject or looked up by name in the cache dictionary, and the table is built
' from its LastValue by one of four parsers chosen by DisplayDataType: column-wise JSON, semicolon
' CSV, or one of two job JSON layouts. Changing DisplayContent rebuilds the table, and export
' writes DisplayContent rather than the grid. Saving turns the grid's DataView back into JSON or
' CSV and posts it through the cache's websocket sender. _LastSavedString suppresses a post when
' the text has not changed.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Windows.Controls.Primitives
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports SiMon_Classes

Public Class simonDataDisplay
    Inherits SimonControlBase

#Region "Dependency Propertys"

    ''' <summary>
    ''' Name of the configuration, used only on load and only when TargetDataKonfigObject is
    ''' Nothing; it is the key looked up in CacheInstance.NewDKCacheDictionary. Its change callback
    ''' does nothing, so a new name takes effect only at the next load.
    ''' </summary>
    Public Shared ReadOnly TargetDataKonfigProperty As DependencyProperty =
      DependencyProperty.Register("TargetDataKonfig",
      GetType(String), GetType(simonDataDisplay),
      New FrameworkPropertyMetadata("",
      FrameworkPropertyMetadataOptions.SubPropertiesDoNotAffectRender,
        New PropertyChangedCallback(AddressOf TargetDataKonfigChanged)))

    Public Property TargetDataKonfig() As String
        Get
            Return CType(GetValue(TargetDataKonfigProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(TargetDataKonfigProperty, value)
        End Set
    End Property

    Private Shared Sub TargetDataKonfigChanged(
      ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

    '_______________________________________________________________________________

    Public Shared ReadOnly TargetDataKonfigObjectProperty As DependencyProperty =
        DependencyProperty.Register("TargetDataKonfigObject",
        GetType(clsDataKonfig), GetType(simonDataDisplay),
        New FrameworkPropertyMetadata(Nothing,
        FrameworkPropertyMetadataOptions.SubPropertiesDoNotAffectRender,
        New PropertyChangedCallback(AddressOf TargetDataKonfigObjectChanged)))

    ''' <summary>
    ''' Plain copy of TargetDataKonfigObject, kept in step by TargetDataKonfigObjectChanged;
    ''' CreateDataTableFromDKValue reads this copy, not the dependency property, so it is empty
    ''' until that callback has run at least once.
    ''' </summary>
    Public Property TargetDataKonfigObjectForThreads As clsDataKonfig

    Public Property TargetDataKonfigObject() As clsDataKonfig
        Get
            Return CType(GetValue(TargetDataKonfigObjectProperty), clsDataKonfig)
        End Get
        Set(ByVal value As clsDataKonfig)
            SetValue(TargetDataKonfigObjectProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Each assignment to the dependency property lands here, including the write-back from the
    ''' ByRef lookup in the load handler, so the copy always follows the latest object.
    ''' </summary>
    Private Shared Sub TargetDataKonfigObjectChanged(
      ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try
            DirectCast(d, simonDataDisplay).TargetDataKonfigObjectForThreads =
                DirectCast(e.NewValue, clsDataKonfig)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    '_______________________________________________________________________________

    Public Shared ReadOnly DisplayContentProperty As DependencyProperty =
      DependencyProperty.Register("DisplayContent",
      GetType(String), GetType(simonDataDisplay),
      New FrameworkPropertyMetadata("",
      FrameworkPropertyMetadataOptions.AffectsRender,
        New PropertyChangedCallback(AddressOf DisplayContentChanged)))

    ''' <summary>
    ''' Text used for export, and a trigger for rebuilding. The table itself is still parsed from
    ''' the configuration's LastValue, so this text and the grid can differ.
    ''' </summary>
    Public Property DisplayContent() As String
        Get
            Return CType(GetValue(DisplayContentProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(DisplayContentProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Any new DisplayContent value rebuilds the grid from the configuration, even if the value is
    ''' not what the grid displays.
    ''' </summary>
    Private Shared Sub DisplayContentChanged(
      ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try
            If Not TypeOf (d) Is simonDataDisplay Then
                Exit Sub
            End If
            CType(d, simonDataDisplay).CreateDataTableFromDKValue()

        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

#End Region 'Dependency Propertys end

#Region "Properties"

    'EnableEditing
    '_______________________________________________________________________________
    Public Shared ReadOnly EnableEditingProperty As DependencyProperty =
      DependencyProperty.Register("EnableEditing",
      GetType(Boolean), GetType(simonDataDisplay),
      New FrameworkPropertyMetadata(False,
      FrameworkPropertyMetadataOptions.AffectsRender,
        New PropertyChangedCallback(AddressOf EnableEditingChanged)))

    ''' <summary>
    ''' Whether the grid is editable. The change callback applies nothing visible; only
    ''' SwapEditingMode and InitializeVisualBasedOnEditingMode set the grid's read-only state and
    ''' the two edit grids.
    ''' </summary>
    Public Property EnableEditing() As Boolean
        Get
            Return CType(GetValue(EnableEditingProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(EnableEditingProperty, value)
        End Set
    End Property

    Private Shared Sub EnableEditingChanged(
      ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try
            If Not TypeOf (d) Is simonDataDisplay Then
                Exit Sub
            End If
            Dim control As simonDataDisplay = CType(d, simonDataDisplay)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    'DisplayDataType
    '_______________________________________________________________________________
    Private _DisplayDataType As DataDisplayKind = DataDisplayKind.JSON
    ''' <summary>
    ''' Picks both the parser used by CreateDataTableFromDKValue and the converter used when saving.
    ''' Nothing in this class rebuilds on a change here, so a new kind is used from the next build
    ''' on.
    ''' </summary>
    Public Property DisplayDataType As DataDisplayKind
        Get
            Return _DisplayDataType
        End Get
        Set(value As DataDisplayKind)
            SetProperty(_DisplayDataType, value)
        End Set
    End Property

    'DisplayCounterName
    '_______________________________________________________________________________
    Private _DisplayCounterName As String = "Job count"
    ''' <summary>
    ''' Header of the job-number column added by both job layouts; it is also the JSON key, so a job
    ''' entry with the same key overwrites the number.
    ''' </summary>
    Public Property DisplayCounterName As String
        Get
            Return _DisplayCounterName
        End Get
        Set(value As String)
            SetProperty(_DisplayCounterName, value)
        End Set
    End Property

    'ShowExportButton
    '_______________________________________________________________________________
    Private _ShowExportButton As Boolean = False
    ''' <summary>
    ''' Read once on load by SetInitialButtonVisibility; later changes do not alter the buttons.
    ''' </summary>
    Public Property ShowExportButton As Boolean
        Get
            Return _ShowExportButton
        End Get
        Set(value As Boolean)
            SetProperty(_ShowExportButton, value)
        End Set
    End Property

    'ShowEditButton
    '_______________________________________________________________________________
    Private _ShowEditButton As Boolean = False
    Public Property ShowEditButton As Boolean
        Get
            Return _ShowEditButton
        End Get
        Set(value As Boolean)
            SetProperty(_ShowEditButton, value)
        End Set
    End Property

    'ShowSaveButton
    '_______________________________________________________________________________
    Private _ShowSaveButton As Boolean = False
    Public Property ShowSaveButton As Boolean
        Get
            Return _ShowSaveButton
        End Get
        Set(value As Boolean)
            SetProperty(_ShowSaveButton, value)
        End Set
    End Property

    'Login names
    '_______________________________________________________________________________
    Public Shared ReadOnly LoginNamesProperty As DependencyProperty =
      DependencyProperty.Register("LoginNames",
      GetType(String), GetType(simonDataDisplay),
      New FrameworkPropertyMetadata("",
      FrameworkPropertyMetadataOptions.AffectsRender,
        New PropertyChangedCallback(AddressOf LoginNamesChanged)))

    ''' <summary>
    ''' When blank or whitespace, editing toggles without any login check; otherwise the names go
    ''' into clsSiMonLoginData.
    ''' </summary>
    Public Property LoginNames() As String
        Get
            Return CType(GetValue(LoginNamesProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(LoginNamesProperty, value)
        End Set
    End Property

    Private Shared Sub LoginNamesChanged(
      ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

    'Display input
    '_______________________________________________________________________________
    Public Shared ReadOnly DisplayInputProperty As DependencyProperty =
        DependencyProperty.Register("DisplayInput",
        GetType(Integer), GetType(simonDataDisplay),
        New FrameworkPropertyMetadata(0,
        FrameworkPropertyMetadataOptions.AffectsRender,
        New PropertyChangedCallback(AddressOf DisplayInputChanged)))

    ''' <summary>
    ''' Only passed on to clsSiMonLoginData when editing is being switched on.
    ''' </summary>
    Public Property DisplayInput() As Integer
        Get
            Return CType(GetValue(DisplayInputProperty), Integer)
        End Get
        Set(ByVal value As Integer)
            SetValue(DisplayInputProperty, value)
        End Set
    End Property

    Private Shared Sub DisplayInputChanged(
      ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

    'Auto save changes
    '_______________________________________________________________________________
    Public Shared ReadOnly AutoSaveChangesProperty As DependencyProperty =
        DependencyProperty.Register("AutoSaveChangesProperty",
        GetType(Boolean), GetType(simonDataDisplay),
        New FrameworkPropertyMetadata(False,
        FrameworkPropertyMetadataOptions.AffectsRender,
        New PropertyChangedCallback(AddressOf AutoSaveChangesChanged)))

    ''' <summary>
    ''' When True, each current-cell change in the grid triggers a save.
    ''' </summary>
    Public Property AutoSaveChanges() As Boolean
        Get
            Return CType(GetValue(AutoSaveChangesProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(AutoSaveChangesProperty, value)
        End Set
    End Property

    Private Shared Sub AutoSaveChangesChanged(
      ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

#End Region 'Properties end

    Sub New()
        InitializeComponent()
    End Sub

#Region "Event Handlers"

    ''' <summary>
    ''' Order matters: the object must be resolved before subscribing and building, and the buttons
    ''' and editing visuals are set only after a successful build. If there is no object and no
    ''' usable name, everything after the early exit is skipped and the XAML defaults stay.
    ''' </summary>
    Private Sub simonDataDisplay_Loaded(sender As Object, e As RoutedEventArgs)
        Try
            If IsNothing(TargetDataKonfigObject) Then
                'try to use name to get ref
                If String.IsNullOrEmpty(TargetDataKonfig) Then
                    Exit Sub
                End If
                ' Passing the property ByRef makes VB write the result back through the setter
                ' after the call, which fires TargetDataKonfigObjectChanged and fills
                ' TargetDataKonfigObjectForThreads before CreateDataTableFromDKValue reads it.
                If Not CacheInstance.NewDKCacheDictionary.TryGetValue(
                  TargetDataKonfig, TargetDataKonfigObject) Then
                    Exit Sub
                End If
            End If

            ' Subscribes to the configuration's ValueChanged; the handler here has an empty body,
            ' so rebuilds come from DisplayContent instead.
            AddHandler TargetDataKonfigObject.ValueChanged, AddressOf TargetDataKonfigObject_ValueChanged

            CreateDataTableFromDKValue()
            SetInitialButtonVisibility()

            InitializeVisualBasedOnEditingMode()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private Sub simonDataDisplay_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
    End Sub

    ''' <summary>
    ''' Detaches from the configuration object so it does not keep a reference to this control;
    ''' nothing is removed when no object was ever resolved.
    ''' </summary>
    Private Sub simonDataDisplay_Unloaded(sender As Object, e As RoutedEventArgs)
        Try
            If IsNothing(TargetDataKonfigObject) Then
                Exit Sub
            End If
            RemoveHandler TargetDataKonfigObject.ValueChanged, AddressOf TargetDataKonfigObject_ValueChanged
            RemoveHandler PropertyChanged, AddressOf simonDataDisplay_PropertyChanged
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Private Sub TargetDataKonfigObject_ValueChanged(sender As Object, e As PropertyChangedEventArgs)
    End Sub

    ''' <summary>
    ''' Three paths: with no login names the mode just flips; when already editing it flips back to
    ''' read-only without a login; otherwise it flips only if the awaited login check returns True.
    ''' Example: LoginNames "admin" and EnableEditing False means the check runs, and a failed login
    ''' leaves the grid read-only.
    ''' </summary>
    Private Async Sub EnableEdit_Click(sender As Object, e As RoutedEventArgs)
        If String.IsNullOrWhiteSpace(LoginNames) Then
            SwapEditingMode()
            Exit Sub
        End If
        If EnableEditing = True Then
            SwapEditingMode()
            Exit Sub
        End If
        If Await clsSiMonButtonLogin.CheckIfLoginNecessaryAndSuccessful(
          New clsSiMonLoginData(LoginNames, CacheInstance, DialogService, DisplayInput,
            AddressOf RaiseUnsuccessfulLogin)) Then
            SwapEditingMode()
        End If
    End Sub

    ''' <summary>
    ''' Exports the raw DisplayContent text, not the grid, so unsaved grid edits are not in the
    ''' file. Nothing happens if the text is blank or the folder dialog is cancelled.
    ''' </summary>
    Private Sub Export_Click(sender As Object, e As RoutedEventArgs)
        If String.IsNullOrWhiteSpace(DisplayContent) = False Then
            Dim exportPath As String = AskForExportPath()
            If String.IsNullOrWhiteSpace(exportPath) = False Then
                WriteExportDataToFile(DisplayContent, exportPath)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Manual save of the grid's current content; the same path AutoSaveChanges uses on each cell
    ''' change.
    ''' </summary>
    Private Sub SaveEdit_Click(sender As Object, e As RoutedEventArgs)
        SaveConfigurationBasedOnDataType(displayDataGrid)
    End Sub

#End Region 'Event Handlers end

#Region "Methods"

    ''' <summary>
    ''' Parses the configuration's LastValue into the grid. Blank text clears the grid. A parser
    ''' that throws is logged, and because it throws before setting ItemsSource, the previous table
    ''' stays on screen.
    ''' </summary>
    Public Sub CreateDataTableFromDKValue()
        Try
            If IsNothing(TargetDataKonfigObjectForThreads) Then
                Exit Sub
            End If
            Dim rawData As String = TargetDataKonfigObjectForThreads.LastValue

            If String.IsNullOrWhiteSpace(rawData) Then
                displayDataGrid.ItemsSource = Nothing
                displayDataGrid.Items.Refresh()
                Exit Sub
            End If

            Select Case DisplayDataType
                Case DataDisplayKind.JSON
                    CreateDataTableFromBasicJSON(rawData)
                Case DataDisplayKind.CSV
                    CreateDataTableFromBasicCSV(rawData)
                Case DataDisplayKind.SimulationJobJSON
                    CreateDataTableFromSimulationJobJSON(rawData)
                Case DataDisplayKind.SimulationJobResultJSON
                    CreateDataTableFromSimulationJobResultJSON(rawData)
            End Select
            displayDataGrid.Items.Refresh()
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the layout CreateBasicJSONFromDataTable writes: one key per column, each holding that
    ''' column's cells in row order, so a save followed by a rebuild gives the same table.
    ''' </summary>
    Private Sub CreateDataTableFromBasicJSON(rawStringData As String)
        Dim jsonDic As Dictionary(Of String, List(Of String)) = JsonConvert.DeserializeObject(Of Dictionary(Of String, List(Of String)))(rawStringData)
        Dim newDataTable As New Data.DataTable
        For Each singleKey As String In jsonDic.Keys
            newDataTable.Columns.Add(singleKey)
        Next
        ' Every other list needs at least as many entries or the indexing throws. An empty
        ' dictionary makes First throw. Example: {"A":["1","2"],"B":["3","4"]} gives columns A
        ' and B with rows 1|3 and 2|4.
        Dim lastRowIndex As Integer = jsonDic.Values.First.Count - 1
        For singleIndex As Integer = 0 To lastRowIndex
            Dim singleRow As Data.DataRow = newDataTable.NewRow()
            For Each singleKey As String In jsonDic.Keys
                singleRow(singleKey) = jsonDic(singleKey)(singleIndex)
            Next
            newDataTable.Rows.Add(singleRow)
        Next
        displayDataGrid.ItemsSource = newDataTable.DefaultView
    End Sub

    ''' <summary>
    ''' Expects an array of jobs, each an array of objects with JobDataKonfig and JobValue. Each job
    ''' becomes one row numbered from 1 under DisplayCounterName, with values as strings. Example:
    ''' [[{"JobDataKonfig":"a","JobValue":5}]] gives a row with Job count "1" and a "5". A repeated
    ''' key within a job keeps the last value.
    ''' </summary>
    Private Sub CreateDataTableFromSimulationJobJSON(rawStringData As String)
        Dim newDataTable As New Data.DataTable
        Dim rawDataAsJArray As JArray = JArray.Parse(rawStringData)
        Dim JobJSON As New JArray
        Dim JobCounter As Integer = 1
        For Each element As JArray In rawDataAsJArray
            Dim newJob = New JObject
            newJob(DisplayCounterName) = JobCounter.ToString
            For Each singleEntry As JObject In element
                Dim key As String = singleEntry("JobDataKonfig").ToString
                Dim value As String = singleEntry("JobValue").ToString
                newJob(key) = value
            Next
            JobJSON.Add(newJob)
            JobCounter += 1
        Next
        ' Serializing the JArray and reading it back as a DataTable lets Newtonsoft build the
        ' columns from the job objects' keys.
        newDataTable = JsonConvert.DeserializeObject(Of Data.DataTable)(JsonConvert.SerializeObject(JobJSON, Formatting.Indented))
        displayDataGrid.ItemsSource = newDataTable.DefaultView
        ' Stores the raw text as the last saved value, which SendChangedDataStringToHost compares
        ' against before posting.
        _LastSavedString = rawStringData
    End Sub

    ''' <summary>
    ''' Expects an array of objects, each with JobCount and a ListOfResults array of JobDataKonfig
    ''' and JobValue pairs. The row number comes from JobCount instead of a counter, and JobValue
    ''' tokens are kept as-is, so numbers stay numbers when Newtonsoft builds the DataTable.
    ''' </summary>
    Private Sub CreateDataTableFromSimulationJobResultJSON(rawStringData As String)
        Dim newDataTable As New Data.DataTable
        Dim rawDataAsJArray As JArray = JArray.Parse(rawStringData)
        Dim JobJSON As New JArray
        For Each element As JObject In rawDataAsJArray
            Dim newJob = New JObject
            newJob(DisplayCounterName) = element("JobCount")
            For Each singleEntry As JObject In CType(element("ListOfResults"), IEnumerable(Of JToken))
                Dim key As String = singleEntry("JobDataKonfig").ToString
                newJob(key) = singleEntry("JobValue")
            Next
            JobJSON.Add(newJob)
        Next
        newDataTable = JsonConvert.DeserializeObject(Of Data.DataTable)(JsonConvert.SerializeObject(JobJSON, Formatting.Indented))
        displayDataGrid.ItemsSource = newDataTable.DefaultView
    End Sub

    ''' <summary>
    ''' First line gives the headers and each later line one row, split on semicolons. Splitting on
    ''' LF only leaves a trailing CR, which the Trim calls remove. Example: "A;B\n1;2\n\n3" gives
    ''' rows 1|2 and 3|empty. A line with more fields than headers makes Rows.Add throw, and a
    ''' repeated header makes Columns.Add throw.
    ''' </summary>
    Private Sub CreateDataTableFromBasicCSV(rawStringData As String)
        Dim newDataTable As New Data.DataTable
        Dim allLines As String() = rawStringData.Split(vbLf)
        If allLines.Length <= 0 Then
            Exit Sub
        End If
        Dim firstLine As String() = allLines(0).Split(";")
        If firstLine.Length <= 0 Then
            Exit Sub
        End If
        For Each singleItem As String In firstLine
            newDataTable.Columns.Add(singleItem.Trim)
        Next
        For singleIndex As Integer = 1 To allLines.Length - 1
            Dim singleLine As String = allLines(singleIndex)
            If String.IsNullOrWhiteSpace(singleLine) Then
                Continue For
            End If
            Dim lineAsArray As String() = singleLine.Split(";")
            If lineAsArray.Length <= 0 Then
                Continue For
            End If
            For entryIndex As Integer = 0 To lineAsArray.Length - 1
                lineAsArray(entryIndex) = lineAsArray(entryIndex).Trim
            Next
            newDataTable.Rows.Add(lineAsArray)
        Next
        displayDataGrid.ItemsSource = newDataTable.DefaultView
    End Sub

    ''' <summary>
    ''' Uses the Windows Forms folder dialog; returns the chosen folder, or Nothing on cancel, which
    ''' Export_Click treats as no export.
    ''' </summary>
    Private Shared Function AskForExportPath() As String
        Dim exportPath As String
        Dim dialog As New Forms.FolderBrowserDialog
        If dialog.ShowDialog = Forms.DialogResult.OK Then
            exportPath = dialog.SelectedPath
        Else
            exportPath = Nothing
        End If
        Return exportPath
    End Function

    ''' <summary>
    ''' The file name is the current tick count plus "_DataExport", so repeated exports do not
    ''' overwrite each other. The folder is created if it is missing. JSON kinds are reformatted
    ''' with System.Text.Json before writing, so invalid JSON throws there, is logged, and no file
    ''' is written.
    ''' </summary>
    Private Sub WriteExportDataToFile(exportData As String, exportFilePath As String)
        If String.IsNullOrWhiteSpace(exportData) = False Then
            Try
                Dim time As DateTime = DateTime.Now
                Dim timeString As String = time.Ticks.ToString()
                Dim exportFileName As String = String.Format("{0}_DataExport", timeString)

                If Not Path.Exists(exportFilePath) Then
                    Directory.CreateDirectory(exportFilePath)
                End If

                Select Case DisplayDataType
                    Case DataDisplayKind.JSON,
                         DataDisplayKind.SimulationJobJSON,
                         DataDisplayKind.SimulationJobResultJSON
                        'format Json to look nicer
                        exportData = JsonNode.Parse(exportData).ToString

                        exportFileName = exportFileName & ".json"
                    Case DataDisplayKind.CSV
                        exportFileName = exportFileName & ".csv"
                End Select

                File.WriteAllText(Path.Combine(exportFilePath, exportFileName), exportData)
            Catch ex As Exception
                Logging.LogError(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Each named element is checked for Nothing before use. The menu expander is only ever
    ''' collapsed here, and only when all three buttons are hidden.
    ''' </summary>
    Private Sub SetInitialButtonVisibility()
        If Not export_Button Is Nothing Then
            If ShowExportButton = True Then
                export_Button.Visibility = Visibility.Visible
            Else
                export_Button.Visibility = Visibility.Collapsed
            End If
        End If
        If Not enableEdit_Button Is Nothing Then
            If ShowEditButton = True Then
                enableEdit_Button.Visibility = Visibility.Visible
            Else
                enableEdit_Button.Visibility = Visibility.Collapsed
            End If
        End If
        If Not saveEdit_Button Is Nothing Then
            If ShowSaveButton = True Then
                saveEdit_Button.Visibility = Visibility.Visible
            Else
                saveEdit_Button.Visibility = Visibility.Collapsed
            End If
        End If
        If ShowSaveButton = False AndAlso ShowExportButton = False AndAlso ShowEditButton = False Then
            menu_Expander.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Text most recently sent, or loaded by the first job layout; equal text is not posted again.
    ''' </summary>
    Private _LastSavedString As String = ""
    ''' <summary>
    ''' Fires as the user moves between cells, so with AutoSaveChanges on an edit is sent once focus
    ''' leaves the cell; with it off the event does nothing.
    ''' </summary>
    Private Sub DataDisplay_CurrentCellChanged(sender As Object, e As EventArgs)
        If AutoSaveChanges = True Then
            Dim dataDisplayGrid As DataGrid = CType(sender, DataGrid)
            SaveConfigurationBasedOnDataType(dataDisplayGrid)
        End If
    End Sub

    ''' <summary>
    ''' A grid of Nothing sends nothing. The conversion needs ItemsSource to be a DataView, as set
    ''' by the build methods.
    ''' </summary>
    Private Sub SaveConfigurationBasedOnDataType(dataDisplayGrid As DataGrid)
        If Not dataDisplayGrid Is Nothing Then
            Dim basicText As String = ""
            ' Only JSON and CSV are converted back. The other kinds send nothing.
            Select Case DisplayDataType
                Case DataDisplayKind.JSON
                    basicText = CreateBasicJSONFromDataTable(dataDisplayGrid)
                Case DataDisplayKind.CSV
                    basicText = CreateBasicCSVFromDataTable(dataDisplayGrid)
                Case Else
                    Exit Sub
            End Select

            SendChangedDataStringToHost(basicText)
        End If
    End Sub

    ''' <summary>
    ''' Converts the grid column by column into lists of cell strings. Empty cells become empty
    ''' strings. Example: columns A and B with rows 1|3 and 2|4 give {"A":["1","2"],"B":["3","4"]}.
    ''' ToTable copies the view, so its sort and filter order is what is saved.
    ''' </summary>
    Private Function CreateBasicJSONFromDataTable(dataDisplayGrid As DataGrid) As String
        Dim dTable As Data.DataTable = CType(dataDisplayGrid.ItemsSource, Data.DataView).ToTable()
        Dim jsonDic As New Dictionary(Of String, List(Of String))
        For Each singleColumn As Data.DataColumn In dTable.Columns
            Dim singleList As New List(Of String)
            For Each singleRow As Data.DataRow In dTable.Rows
                singleList.Add(singleRow(singleColumn).ToString)
            Next
            jsonDic.Add(singleColumn.ColumnName, singleList)
        Next
        Return JsonConvert.SerializeObject(jsonDic, Formatting.None)
    End Function

    Private Function CreateBasicCSVFromDataTable(dataDisplayGrid As DataGrid) As String
        Dim exportDataTable As Data.DataTable = CType(dataDisplayGrid.ItemsSource, Data.DataView).ToTable()
        Return ConvertDataTableToCSVString(exportDataTable)
    End Function

    ''' <summary>
    ''' Writes headers, then rows, with semicolons between fields and CRLF after each line, without
    ''' quoting. Whitespace-only cells are written empty. CreateDataTableFromBasicCSV reads this
    ''' back: Trim removes the CR, and the final empty line is skipped.
    ''' </summary>
    Private Function ConvertDataTableToCSVString(dTable As Data.DataTable) As String
        Dim stringWriter As New StringWriter
        For i As Integer = 0 To dTable.Columns.Count - 1
            ' Writing a DataColumn writes its ToString, which is the column name for plain
            ' columns.
            stringWriter.Write(dTable.Columns(i))

            If Not (i = dTable.Columns.Count - 1) Then
                stringWriter.Write(";")
            End If
        Next
        stringWriter.Write(vbCrLf)

        For Each row In dTable.Rows
            For j As Integer = 0 To dTable.Columns.Count - 1
                Dim currentString As String = row(j).ToString
                If Not String.IsNullOrWhiteSpace(currentString) Then
                    stringWriter.Write(row(j).ToString)
                End If

                If Not (j = dTable.Columns.Count - 1) Then
                    stringWriter.Write(";")
                End If
            Next
            stringWriter.Write(vbCrLf)
        Next

        Return stringWriter.ToString
    End Function

    ''' <summary>
    ''' Posts only changed text. The text is recorded as saved before the checks for a target, cache
    ''' and sender, so identical text is not posted again even if none of those was available.
    ''' </summary>
    Private Sub SendChangedDataStringToHost(dataString As String)
        If dataString = _LastSavedString Then
            Exit Sub
        End If

        _LastSavedString = dataString
        If Not TargetDataKonfigObject Is Nothing Then
            If Not CacheInstance Is Nothing Then
                With CacheInstance
                    If Not .WebsocketSender Is Nothing Then
                        .WebsocketSender.PostDKToWebsocket(TargetDataKonfigObject, dataString, "")
                    End If
                End With
            End If
        End If
    End Sub

    ''' <summary>
    ''' Flips the flag first, then applies the matching visual state, so the flag and the grid agree
    ''' after each click.
    ''' </summary>
    Private Sub SwapEditingMode()
        EnableEditing = Not EnableEditing
        If EnableEditing = True Then
            EnableEditingMode()
        Else
            DisableEditingMode()
        End If
    End Sub

    ''' <summary>
    ''' Makes the grid editable and swaps which of the two edit grids is shown; DisableEditingMode
    ''' does the reverse.
    ''' </summary>
    Private Sub EnableEditingMode()
        displayDataGrid.IsReadOnly = False
        enableEdit_Grid.Visibility = Visibility.Collapsed
        disableEdit_Grid.Visibility = Visibility.Visible
    End Sub

    Private Sub DisableEditingMode()
        displayDataGrid.IsReadOnly = True
        enableEdit_Grid.Visibility = Visibility.Visible
        disableEdit_Grid.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Applies the current flag without changing it, for the initial state on load.
    ''' </summary>
    Private Sub InitializeVisualBasedOnEditingMode()
        If EnableEditing = True Then
            EnableEditingMode()
        Else
            DisableEditingMode()
        End If
    End Sub

    ''' <summary>
    ''' Callback handed to clsSiMonLoginData for a failed login; its body is empty, so nothing is
    ''' shown here.
    ''' </summary>
    Private Sub RaiseUnsuccessfulLogin(input As String)
    End Sub

#End Region 'Methods end

#Region "Functions"

#End Region 'FUnctions end

#Region "Enums"
    ''' <summary>
    ''' JSON is 0 and CSV 1 by default, while the job layouts are fixed at 10 and 11; the parser,
    ''' converter and file extension are all chosen from this value.
    ''' </summary>
    Public Enum DataDisplayKind
        JSON
        CSV
        SimulationJobJSON = 10
        SimulationJobResultJSON = 11
    End Enum
#End Region 'Enums end
End Class
