' A WPF control that forwards changes of its RealXAML dependency property as a RefreshContent
' event carrying the new string. The static change callback finds the instance that changed and
' calls RaiseRefreshContent, which wraps the control and the string into
' RefreshXamlChangeContentEventArgs. WPF calls the callback only when the value actually changes,
' so assigning the same string again raises nothing. DataKonfig is stored as a separate string
' dependency property.
Imports System.Diagnostics.Tracing
Imports System.Diagnostics.Tracing.EventSource
Imports System.Windows
Public Class simonRefreshXAML
    Inherits SimonControlBase

    Public Event DKPropChanged(sender As Object, datakonfig As Object)

    Public Shared Event UpdateMyContent(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    Private m_DataKonfig As String

    Public Shared ReadOnly DataKonfigProperty As DependencyProperty =
        DependencyProperty.Register("DataKonfig", GetType(String), GetType(simonRefreshXAML),
        New FrameworkPropertyMetadata("",
            FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf DataKonfigChanged)))

    Public Property DataKonfig As String
        Get
            Return DirectCast(GetValue(DataKonfigProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(DataKonfigProperty, value)
        End Set
    End Property

    Private Shared Sub DataKonfigChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)


    End Sub

    ''' <summary>
    ''' Raised once per change of RealXAML, synchronously inside the SetValue call.
    ''' </summary>
    Public Event RefreshContent As EventHandler(Of RefreshXamlChangeContentEventArgs)

    Private m_RealXAML As String

    Public Shared ReadOnly RealXAMLProperty As DependencyProperty =
        DependencyProperty.Register("RealXAML", GetType(String), GetType(simonRefreshXAML),
        New FrameworkPropertyMetadata("",
            FrameworkPropertyMetadataOptions.AffectsRender,
            New PropertyChangedCallback(AddressOf RealXAMLChanged)))


    Public Property RealXAML As String
        Get
            Return DirectCast(GetValue(RealXAMLProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(RealXAMLProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Runs synchronously for each changed value. The Try also covers the RefreshContent handlers,
    ''' so an exception thrown by a handler is logged instead of escaping from the SetValue that
    ''' triggered it.
    ''' </summary>
    Private Shared Sub RealXAMLChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

        Try
            If d Is Nothing Then Exit Sub
            If TypeOf d Is simonRefreshXAML Then
                Dim opRefreshXAML As simonRefreshXAML = CType(d, simonRefreshXAML)
                ' The new value may be Nothing if the property is set to Nothing, and is passed on
                ' as is.
                Dim newXAML As String = CType(e.NewValue, String)
                opRefreshXAML.RaiseRefreshContent(newXAML)
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Uses Me as both the event sender and the source inside the arguments.
    ''' </summary>
    Friend Sub RaiseRefreshContent(newContent As String)
        Dim e As New RefreshXamlChangeContentEventArgs(Me, newContent)

        RaiseEvent RefreshContent(Me, e)

    End Sub

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    Private Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs)

    End Sub

End Class
