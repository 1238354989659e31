Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports SiMon_Classes
Imports SiMon_Common.Interfaces.Services

''' <summary>
''' Base of the simon* controls that a schema's XAML holds. XamlReader creates them without
''' arguments, so the cache, the dialog service and the preview flag reach them as inherited
''' dependency properties that XamlDisplay sets on itself: they are Nothing until the control
''' stands in a XamlDisplay's tree, which is the case from Loaded on.
''' </summary>
Public Class SimonControlBase
    Inherits UserControl
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' The culture in which the schema's numbers are written (the viewer input culture of
    ''' SiMon_Classes).
    ''' </summary>
    Public Shared ReadOnly _ViewerInputCulture As Globalization.CultureInfo = modCultureExtensions._ViewerInputCulture

    Private Const _ResourceDictionaryUri As String = "pack://application:,,,/SiMon_ViewerLibrary;component/SimonResources.xaml"

    ''' <summary>
    ''' The first control merges the library's resource dictionary into the application resources,
    ''' where the StaticResource keys of the controls' XAML are looked up.
    ''' </summary>
    Shared Sub New()
        Try
            If Application.Current Is Nothing Then Return
            Dim merged = Application.Current.Resources.MergedDictionaries
            If merged.Any(Function(x) x.Source IsNot Nothing AndAlso x.Source.OriginalString = _ResourceDictionaryUri) Then Return
            merged.Add(New ResourceDictionary With {.Source = New Uri(_ResourceDictionaryUri, UriKind.Absolute)})
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

#Region "Inherited properties"

    Public Shared ReadOnly CacheInstanceProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("CacheInstance", GetType(clsCache), GetType(SimonControlBase),
            New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.Inherits, AddressOf CacheInstanceChanged))

    Public Shared ReadOnly DialogServiceProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("DialogService", GetType(ISimonDialogService), GetType(SimonControlBase),
            New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.Inherits))

    Public Shared ReadOnly IsPreviewViewProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("IsPreviewView", GetType(Boolean), GetType(SimonControlBase),
            New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.Inherits))

    Public Shared Sub SetCacheInstance(element As DependencyObject, value As clsCache)
        element.SetValue(CacheInstanceProperty, value)
    End Sub

    Public Shared Function GetCacheInstance(element As DependencyObject) As clsCache
        Return CType(element.GetValue(CacheInstanceProperty), clsCache)
    End Function

    Public Shared Sub SetDialogService(element As DependencyObject, value As ISimonDialogService)
        element.SetValue(DialogServiceProperty, value)
    End Sub

    Public Shared Function GetDialogService(element As DependencyObject) As ISimonDialogService
        Return CType(element.GetValue(DialogServiceProperty), ISimonDialogService)
    End Function

    Public Shared Sub SetIsPreviewView(element As DependencyObject, value As Boolean)
        element.SetValue(IsPreviewViewProperty, value)
    End Sub

    Public Shared Function GetIsPreviewView(element As DependencyObject) As Boolean
        Return CBool(element.GetValue(IsPreviewViewProperty))
    End Function

    ''' <summary>
    ''' The cache of the viewer that shows this control, kept in a field when it reaches the
    ''' control: the host's answers (a diagram's values) are handled on the websocket's thread,
    ''' where the dependency property cannot be read.
    ''' </summary>
    Public ReadOnly Property CacheInstance As clsCache
        Get
            Return _CacheInstance
        End Get
    End Property
    Private _CacheInstance As clsCache

    Private Shared Sub CacheInstanceChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim control = TryCast(d, SimonControlBase)
        If control IsNot Nothing Then control._CacheInstance = CType(e.NewValue, clsCache)
    End Sub

    Public ReadOnly Property DialogService As ISimonDialogService
        Get
            Return GetDialogService(Me)
        End Get
    End Property

    ''' <summary>
    ''' True when the control is shown in a preview, which loads no data.
    ''' </summary>
    Public ReadOnly Property IsPreviewView As Boolean
        Get
            Return GetIsPreviewView(Me)
        End Get
    End Property

#End Region

    ''' <summary>
    ''' The context menu the controls' XAML binds. The base offers none.
    ''' </summary>
    Public Overridable ReadOnly Property DefaultContextMenu As ContextMenu
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shows text in the cache's info window at a screen position (the Ctrl+click info).
    ''' </summary>
    Public Sub ShowSimonInfoWithText(text As String, screenPosition As Point)
        Try
            Dim cache = CacheInstance
            If cache Is Nothing OrElse cache.InfoWin Is Nothing Then Return
            cache.InfoWin.setText(text)
            cache.InfoWin.Left = screenPosition.X
            cache.InfoWin.Top = screenPosition.Y
            cache.InfoWin.Show()
            cache.InfoWin.Visibility = Visibility.Visible
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Logs a message of this control, with its type and name, in the debugger version.
    ''' </summary>
    Protected Sub LogControl(message As String)
        If AppSettings._DebuggerVersion Then Logging.LogInfo($"{Me.GetType().Name} '{Name}': {message}")
    End Sub

#Region "INotifyPropertyChanged"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(<CallerMemberName> Optional propertyName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Sets the field and raises PropertyChanged when the value differs.
    ''' </summary>
    Protected Function SetProperty(Of T)(ByRef field As T, value As T, <CallerMemberName> Optional propertyName As String = "") As Boolean
        If EqualityComparer(Of T).Default.Equals(field, value) Then Return False
        field = value
        RaisePropertyChanged(propertyName)
        Return True
    End Function

#End Region

End Class
