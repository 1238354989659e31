' Shows the LastValue of one clsDataKonfig in the AvalonLastValue editor and keeps that text
' current as the object raises ValueChanged. It can also reformat the text as indented JSON or
' XML. The constructor fills the editor and subscribes, Loaded re-subscribes and refreshes, and
' Unloaded unsubscribes. The toggle handlers set JsonFormatActive or XmlFormatActive, and
' clsDataKonfig_LastValueChanged reads these flags to choose PrettyJson or PrettyXml for each
' later value. The close button only raises WantsToClose, so listeners decide what happens to the
' control.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Text.Json
Imports System.Windows
Imports System.Xml.Linq
Imports SiMon_Classes

Public Class ucDebugDKDetail
    Implements INotifyPropertyChanged

#Region "Property"

#Region "SelectedDK"
    Private _SelectedDK As clsDataKonfig
    Public Property SelectedDK As clsDataKonfig
        Get
            Return _SelectedDK
        End Get
        Set(value As clsDataKonfig)
            _SelectedDK = value
            RaisePropertyChanged()
        End Set
    End Property

#Region "Property JsonFormatActive"
    ''' <summary>
    ''' The toggle handlers never set both format flags true, and clsDataKonfig_LastValueChanged
    ''' checks JSON first.
    ''' </summary>
    Private _JsonFormatActive As Boolean = False
    Public Property JsonFormatActive As Boolean
        Get
            Return _JsonFormatActive
        End Get
        Set(value As Boolean)
            _JsonFormatActive = value
            RaisePropertyChanged()
        End Set
    End Property
#End Region


#Region "Property XmlFormatActive"
    Private _XmlFormatActive As Boolean = False
    Public Property XmlFormatActive As Boolean
        Get
            Return _XmlFormatActive
        End Get
        Set(value As Boolean)
            _XmlFormatActive = value
            RaisePropertyChanged()
        End Set
    End Property
#End Region

#End Region

#End Region

#Region "Constructor"
    ''' <summary>
    ''' With a Nothing argument nothing is bound or subscribed, and SelectedDK stays Nothing. The
    ''' editor text starts raw because both format flags start false.
    ''' </summary>
    Public Sub New(selectedDK As clsDataKonfig)
        InitializeComponent()

        'Data
        If selectedDK IsNot Nothing Then
            Me.DataContext = selectedDK
            Me._SelectedDK = selectedDK
            ' Set Text (no binding due to change with behaviour)
            Me.AvalonLastValue.Text = selectedDK.LastValue

            ' Add Eventhandling for change the contet in the Text value
            AddHandler Me._SelectedDK.ValueChanged, AddressOf clsDataKonfig_LastValueChanged
            AddHandler Me.Loaded, AddressOf ucDebugDKDetail_Loaded
            AddHandler Me.Unloaded, AddressOf ucDebugDKDetail_Unloaded
        End If

    End Sub

    ''' <summary>
    ''' Removing before adding keeps a single subscription whether Loaded follows the constructor or
    ''' an earlier Unloaded. The direct call then refreshes the text, which picks up any value
    ''' change missed while the control was unloaded.
    ''' </summary>
    Private Sub ucDebugDKDetail_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)
        If Me._SelectedDK IsNot Nothing Then
            RemoveHandler Me._SelectedDK.ValueChanged, AddressOf clsDataKonfig_LastValueChanged
            AddHandler Me._SelectedDK.ValueChanged, AddressOf clsDataKonfig_LastValueChanged
            clsDataKonfig_LastValueChanged(Me._SelectedDK, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Detaches so the data object stops calling into this control while it is out of the visual
    ''' tree; Loaded attaches it again.
    ''' </summary>
    Private Sub ucDebugDKDetail_Unloaded(sender As Object, e As System.Windows.RoutedEventArgs)
        If Me._SelectedDK IsNot Nothing Then
            RemoveHandler Me._SelectedDK.ValueChanged, AddressOf clsDataKonfig_LastValueChanged
        End If
    End Sub
#End Region

#Region "Close"
    Public Event WantsToClose As EventHandler(Of WantsToCloseEventArgs)

    Private Sub CloseButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        RaiseWantsToClose()
    End Sub

    Private Sub RaiseWantsToClose()
        RaiseEvent WantsToClose(Me, New WantsToCloseEventArgs())
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' If XML is active, the JSON toggle is forced back off, so the two formats exclude each other.
    ''' Checking it formats the current value at once, and the flag makes later values format too.
    ''' Unchecking only clears the flag, so the text shown stays as it is until the next value
    ''' arrives.
    ''' </summary>
    Private Sub Button_Click_Json(sender As Object, e As System.Windows.RoutedEventArgs)
        If Me.XmlFormatActive = True Then
            Me.JsonButton.IsChecked = False
            Me.JsonFormatActive = False
        Else
            If Me.JsonButton.IsChecked = True Then
                Dim TempText As String = Me.SelectedDK.LastValue
                Application.Current.Dispatcher.Invoke(Sub() Me.AvalonLastValue.Text = PrettyJson(TempText))
                Me.JsonFormatActive = True
            Else
                Me.JsonFormatActive = False
            End If
        End If
    End Sub

    Private Sub Button_Click_Xml(sender As Object, e As System.Windows.RoutedEventArgs)
        If Me.JsonFormatActive = True Then
            Me.XmlButton.IsChecked = False
            Me.XmlFormatActive = False
        Else
            If Me.XmlButton.IsChecked = True Then
                Dim TempText As String = Me.SelectedDK.LastValue
                Application.Current.Dispatcher.Invoke(Sub() Me.AvalonLastValue.Text = PrettyXml(TempText))
                Me.XmlFormatActive = True
            Else
                Me.XmlFormatActive = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Neither sender nor e is used, which lets Loaded call this with Nothing. Dispatcher.Invoke
    ''' runs the assignment on the UI thread and waits for it, whichever thread raised ValueChanged.
    ''' </summary>
    Private Sub clsDataKonfig_LastValueChanged(sender As Object, e As PropertyChangedEventArgs)
        Dim TempText As String = Me.SelectedDK.LastValue

        If Me.JsonFormatActive Then
            TempText = PrettyJson(TempText)
        ElseIf Me.XmlFormatActive Then
            TempText = PrettyXml(TempText)
        End If

        'Set The Text changes
        Application.Current.Dispatcher.Invoke(Sub() Me.AvalonLastValue.Text = TempText)

    End Sub

    ''' <summary>
    ''' Parsing into a JsonElement and serializing with WriteIndented spreads {"a":1} over several
    ''' lines with indentation. Any parse failure, including a Nothing input, returns the input
    ''' unchanged, so non-JSON values display as they are.
    ''' </summary>
    Public Shared Function PrettyJson(unPrettyJson As String) As String
        Dim options = New JsonSerializerOptions() With {
            .WriteIndented = True
        }
        Dim jsonElement As Object
        Try
            jsonElement = JsonSerializer.Deserialize(Of JsonElement)(unPrettyJson)
        Catch ex As Exception
            Return unPrettyJson
        End Try

        Return JsonSerializer.Serialize(jsonElement, options)
    End Function

    ''' <summary>
    ''' XDocument.ToString indents by default, so &lt;a&gt;&lt;b/&gt;&lt;/a&gt; becomes three lines
    ''' with &lt;b /&gt; indented. Text that is not well-formed XML is returned unchanged.
    ''' </summary>
    Public Shared Function PrettyXml(unPrettyXml As String) As String
        Try
            Return XDocument.Parse(unPrettyXml).ToString()
        Catch ex As Exception
            Return unPrettyXml
        End Try
    End Function
#End Region

#Region "PropertyChanged"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub RaisePropertyChanged(<CallerMemberName> Optional propertyName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

End Class
