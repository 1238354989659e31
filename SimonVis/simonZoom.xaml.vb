Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Markup
Imports PelroVan.WPF.Controls
Imports PelroVan.WPF.Helper

''' <summary>
''' zoomable border for inner content
''' </summary>
<ContentProperty("InnerContent")>
Partial Public Class simonZoom

#Region "Fields"

    ''' <summary>
    ''' The ContentProperty attribute routes child XAML here, and the XAML binds it into
    ''' ZoomControl.Content.
    ''' </summary>
    Public Shared ReadOnly InnerContentProperty As DependencyProperty = DependencyProperty.Register(
                        NameOf(InnerContent),
                        GetType(Object),
                        GetType(simonZoom),
                        New FrameworkPropertyMetadata("",
                            FrameworkPropertyMetadataOptions.AffectsRender,
                        AddressOf InnerContentChanged))

    ''' <summary>
    ''' Decides per manipulation whether scaling or panning is allowed.
    ''' </summary>
    Private _GestureDetector As GestureDetector

    ''' <summary>
    ''' Messages are only collected while the debug window is open; the list outlives the
    ''' window, so reopening shows the earlier ones.
    ''' </summary>
    Private _DebugMessages As ObservableCollection(Of String) = New ObservableCollection(Of String)

    Private _DebugWindow As Window

#End Region 'Fields

#Region "Constructors"

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Gestenerkennung installieren
        _GestureDetector = New GestureDetector(ZoomControl)

    End Sub

#End Region 'Constructors

#Region "Characteristic"

    ''' <summary>
    ''' Der innere Inhalt
    ''' </summary>
    Public Property InnerContent As Object
        Get
            Return GetValue(InnerContentProperty)
        End Get
        Set(value As Object)
            SetValue(InnerContentProperty, value)
        End Set
    End Property

    Private Shared Sub InnerContentChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub
#End Region 'Characteristic

#Region "EventHandlers"

#Region "ControlLevel"

    Private Sub Control_ManipulationStarting(sender As Object, e As ManipulationStartingEventArgs)

        ' Das Eventargument 'Handled' markieren um zu verhindern, dass der 
        ' Touch"-" in andere Elemente propagiert(weitergeleitet) wird
        e.ManipulationContainer = Me
        e.Handled = True

        AddDebugMessage("####")

    End Sub

    Private Sub Control_ManipulationCompleted(sender As Object, e As ManipulationCompletedEventArgs)

        ' Die Manipulation ist beendet, eine Bereinigung kann erfolgen. Dies ist 
        ' immer dann der Fall, wenn ein Finger vom Bildschirmkontakt genommen wird

        ' Hier: nichts

        AddDebugMessage("#### ")

    End Sub

    ''' <summary>
    ''' Zoom takes precedence: a delta with scale other than 1 zooms and returns, so the same
    ''' delta never also pans.
    ''' </summary>
    Private Sub Control_ManipulationDelta(sender As Object, e As ManipulationDeltaEventArgs)

        If sender IsNot Nothing Then

            ' Only a simonZoom sender is handled; anything else is ignored.
            If TypeOf sender Is simonZoom Then

                Dim zoombord As ZoomControl = DirectCast(sender, simonZoom).ZoomControl

                'Zooming allowed?
                If _GestureDetector.IsScalingAllowed Then

                    ' Per-event factor, e.g. 1.1 enlarges by 10% since the last delta; ZoomMin
                    ' 0.25 and ZoomMax 10 are set in the XAML.
                    Dim vecScale = e.DeltaManipulation.Scale
                    Dim center = e.ManipulationOrigin

                    'Is Scale not 1?
                    If vecScale.X <> 1 OrElse vecScale.Y <> 1 Then
                        'zoom is allowed
                        zoombord.Zoom(center, vecScale)
                        Return
                    End If

                End If

                'Panning allowed?
                If _GestureDetector.IsPanningAllowed Then

                    Dim vecPan = e.DeltaManipulation.Translation
                    zoombord.Pan(vecPan)

                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' The XAML sets UseInertia to False; this handler does nothing.
    ''' </summary>
    Private Sub Control_ManipulationInertiaStarting(sender As Object, e As ManipulationInertiaStartingEventArgs)

        'Nicht unterstützt

    End Sub

#End Region 'ControlLevel

#Region "DebugLevel"

    ''' <summary>
    ''' The context menu opens the debug window of the zoom gestures.
    ''' </summary>
    Public Overrides ReadOnly Property DefaultContextMenu As ContextMenu
        Get
            Dim debugItem As New MenuItem With {.Header = "Zoom debug"}
            AddHandler debugItem.Click, AddressOf OpenZoomControlDebugMenu
            Dim menu As New ContextMenu
            menu.Items.Add(debugItem)
            Return menu
        End Get
    End Property

    ''' <summary>
    ''' Adds a debug msg which is displayed in the debug window
    ''' </summary>
    ''' <param name="msg"></param>
    Private Sub AddDebugMessage(msg As String)
        If _DebugMessages IsNot Nothing AndAlso _DebugWindow IsNot Nothing Then
            ' Minutes, seconds and milliseconds; each message is inserted at index 0, so the
            ' newest is shown first.
            Dim timestamp = DateTime.Now.ToString("[mm:ss.fff] ")
            ' The collection is bound to a ListView, so it is changed on the UI dispatcher.
            Application.Current.Dispatcher.Invoke(Sub()
                                                      _DebugMessages.Insert(0, timestamp & msg)
                                                  End Sub)
        End If
    End Sub

    Private Sub OpenZoomControlDebugMenu(sender As Object, e As RoutedEventArgs)
        ' Only one debug window exists at a time.
        If _DebugWindow Is Nothing Then

            _DebugWindow = New Window()

            Dim lstDebugMessages As New ListView() With {.ItemsSource = _DebugMessages}

            Dim ctlScrollViewer As New ScrollViewer() With
            {
                .Content = lstDebugMessages,
                .HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled,
                .VerticalScrollBarVisibility = ScrollBarVisibility.Auto
            }

            _DebugWindow.Content = ctlScrollViewer
            ' Clearing the field stops message collection and lets the menu open a new window.
            AddHandler _DebugWindow.Closing, New CancelEventHandler(Sub(s As Object, args As ComponentModel.CancelEventArgs)
                                                                        _DebugWindow = Nothing
                                                                    End Sub)
            _DebugWindow.Show()
        End If
    End Sub
#End Region 'DebugLevel

#End Region 'EventHandlers

End Class
