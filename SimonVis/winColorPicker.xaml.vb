' Code-behind for a colour-picker window with a nullable Color dependency property. Each change of
' that property is also raised as INotifyPropertyChanged for "Color", so bindings of either kind
' see updates.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Media

Public Class winColorPicker
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Defaults to Transparent; AffectsRender triggers a re-render, and ColorChanged runs on each
    ''' value change.
    ''' </summary>
    Public Shared ReadOnly ColorProperty As DependencyProperty = System.Windows.DependencyProperty.Register("Color", GetType(Color?), GetType(winColorPicker), New FrameworkPropertyMetadata(Colors.Transparent, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf ColorChanged)))
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged


    Public Property Color() As Color?
        Get
            Return DirectCast(GetValue(ColorProperty), Color?)
        End Get

        Set
            SetValue(ColorProperty, Value)
        End Set
    End Property

    Private Shared Sub ColorChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If d Is Nothing Then Exit Sub
        If TypeOf d Is winColorPicker Then
            Dim thisControl As winColorPicker = DirectCast(d, winColorPicker)
            ' Routes the shared callback to the instance so its PropertyChanged fires with
            ' "Color".
            thisControl.RaisePropertyChanged(NameOf(Color))
        End If


    End Sub

    Private Sub RaisePropertyChanged(<CallerMemberName> Optional propertyName As String = "")

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub
End Class
