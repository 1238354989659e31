Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports OxyPlot
Imports OxyPlot.Series
Imports SiMon_Classes

''' <summary>
''' Which end of a diagram range a Von/Bis text gives.
''' </summary>
Public Enum DiagramFromTo
    von
    bis
End Enum

''' <summary>
''' Reads the Von and Bis texts of simonDiagramm. An empty text gives the last day (from one day
''' before now up to now); any other text goes through the diagram date syntax of SiMon_Classes
''' ("now", "today", "today|-3|days" or a date).
''' </summary>
Public Module DiagramFromToParser

    Public Function ParseFromToValue(value As String, dateType As DiagramFromTo, now As Date) As Date
        If String.IsNullOrWhiteSpace(value) Then
            Return If(dateType = DiagramFromTo.von, now.AddDays(-1), now)
        End If
        Dim identifier = If(dateType = DiagramFromTo.von, DateIdentifier.FromDate, DateIdentifier.ToDate)
        Return DiagramSettingsParser.ParseDateStringToDate(value, identifier)
    End Function

End Module

''' <summary>
''' Orders values by their time stamp.
''' </summary>
Public Class ValueDateComparer
    Implements IComparer(Of clsValueDate)

    Public Function Compare(x As clsValueDate, y As clsValueDate) As Integer Implements IComparer(Of clsValueDate).Compare
        Return x.Datum.CompareTo(y.Datum)
    End Function

End Class

''' <summary>
''' One series of simonDiagramm's own legend, with the value under the mouse.
''' </summary>
Public Class CustomLegendEntry
    Implements INotifyPropertyChanged

    Public Enum ChartType
        Line
        Bar
    End Enum

    Private _CurrDate As Date
    Private _CurrDateDateString As String
    Private _CurrDateTimeString As String
    Private _CurrValue As Double
    Private _CurrValueUnit As String
    Private _TextColorString As String

    Public Property Series As Series
    Public Property SeriesType As ChartType

    ''' <summary>
    ''' Setting the date also sets its date and time texts.
    ''' </summary>
    Public Property CurrDate As Date
        Get
            Return _CurrDate
        End Get
        Set(value As Date)
            _CurrDate = value
            RaisePropertyChanged()
            CurrDateDateString = value.ToString("dd.MM.yyyy")
            CurrDateTimeString = value.ToString("HH:mm:ss")
        End Set
    End Property

    Public Property CurrDateDateString As String
        Get
            Return _CurrDateDateString
        End Get
        Set(value As String)
            _CurrDateDateString = value
            RaisePropertyChanged()
        End Set
    End Property

    Public Property CurrDateTimeString As String
        Get
            Return _CurrDateTimeString
        End Get
        Set(value As String)
            _CurrDateTimeString = value
            RaisePropertyChanged()
        End Set
    End Property

    Public Property CurrValue As Double
        Get
            Return _CurrValue
        End Get
        Set(value As Double)
            _CurrValue = value
            RaisePropertyChanged()
        End Set
    End Property

    Public Property CurrValueUnit As String
        Get
            Return _CurrValueUnit
        End Get
        Set(value As String)
            _CurrValueUnit = value
            RaisePropertyChanged()
        End Set
    End Property

    Public Property TextColorString As String
        Get
            Return _TextColorString
        End Get
        Set(value As String)
            _TextColorString = value
            RaisePropertyChanged()
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub RaisePropertyChanged(<CallerMemberName> Optional propertyName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

End Class

''' <summary>
''' Links a bar series of simonDiagramm to its data point, its raw points by time and the column
''' items it shows.
''' </summary>
Public Class ColumnSeriesWrapper
    Public Property MyDK As clsDataKonfig
    Public Property Series As ColumnSeries
    Public Property LegendItem As CustomLegendEntry
    Public Property ValueColl As List(Of DataPoint)
    Public Property CurrValueColl As List(Of ColumnItem)
End Class
