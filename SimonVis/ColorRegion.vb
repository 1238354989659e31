' Describes one value band of a bar. It holds a lower and an upper bound as text, a flag for each
' bound saying whether the bound itself belongs to the band, and the brush to use when a value
' falls inside. ParsedMinValue and ParsedMaxValue parse the text again on every read, so an edit
' to MinValue or MaxValue takes effect at the next read with no cached state. Every setter goes
' through SetProperty, which raises PropertyChanged only when the stored value really changes.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows.Media
Imports SiMon_Classes

Public Class ColorRegion
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged


    Public ReadOnly Property ParsedMinValue As Double
        Get
            ' Starts at 0 and returns whatever the parse helper leaves in it; the helper's success
            ' result is not consulted here.
            Dim parsedMin As Double = 0
            TryParseDoubleForViewerCulture(MinValue, parsedMin)
            Return parsedMin
        End Get
    End Property

    Public ReadOnly Property ParsedMaxValue As Double
        Get
            Dim parsedMax As Double = 0
            TryParseDoubleForViewerCulture(MaxValue, parsedMax)
            Return parsedMax
        End Get
    End Property

    Private _MinValue As String
    Public Property MinValue() As String
        Get
            Return _MinValue
        End Get
        Set(ByVal value As String)
            SetProperty(_MinValue, value)
        End Set
    End Property

    Private _MaxValue As String
    Public Property MaxValue() As String
        Get
            Return _MaxValue
        End Get
        Set(ByVal value As String)
            SetProperty(_MaxValue, value)
        End Set
    End Property

    ''' <summary>
    ''' Both bounds default to inclusive, so a new region covers the closed range from min to max.
    ''' </summary>
    Private _MinValueIsInclusive As Boolean = True
    Public Property MinValueIsInclusive() As Boolean
        Get
            Return _MinValueIsInclusive
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_MinValueIsInclusive, value)
        End Set
    End Property

    Private _MaxValueIsInclusive As Boolean = True
    Public Property MaxValueIsInclusive() As Boolean
        Get
            Return _MaxValueIsInclusive
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_MaxValueIsInclusive, value)
        End Set
    End Property

    Private _Background As Brush
    Public Property Background() As Brush
        Get
            Return _Background
        End Get
        Set(ByVal value As Brush)
            SetProperty(_Background, value)
        End Set
    End Property

    Private Sub RaisePropertyChanged(<CallerMemberName> Optional propertyName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Equals uses the Object overload, so values match by their own equality and an unchanged
    ''' value raises no event; the event name comes from the calling property through
    ''' CallerMemberName.
    ''' </summary>
    Protected Sub SetProperty(Of T)(ByRef [property] As T, value As T, <CallerMemberName> Optional propertyName As String = "")
        Try
            If Equals([property], value) Then Return

            [property] = value
            RaisePropertyChanged(propertyName)
        Catch ex As Exception
        End Try
    End Sub
End Class
