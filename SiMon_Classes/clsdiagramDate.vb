''' <summary>
''' Immutable diagram date kept together with its input string and date range. It is held either as
''' an absolute moment or as a relative starting time shifted by an offset unit and value. Three
''' constructors cover the input-only, absolute and relative forms, and each field is read back
''' through a read-only property.
''' </summary>
Public Class clsDiagramDate
    Public Sub New(inputString As String, dateRange As DateRange)
        _InputString = inputString
        _DateRange = dateRange
    End Sub

    ''' <summary>
    ''' Only the absolute time is supplied; the relative fields are assigned from their own
    ''' properties and so keep their default values.
    ''' </summary>
    Public Sub New(inputString As String, dateRange As DateRange, absoluteDateTime As Date)
        _InputString = inputString
        _DateRange = dateRange
        _AbsoluteDateTime = absoluteDateTime
        _RelativeStartingTime = RelativeStartingTime
        _OffsetUnit = OffsetUnit
        _OffsetValue = OffsetValue
    End Sub

    Public Sub New(inputString As String, dateRange As DateRange, relativeStartingTime As RelativeStartingTime, offsetUnit As OffsetUnit, offsetValue As Double)
        _InputString = inputString
        _DateRange = dateRange
        ' The absolute time is likewise assigned from its own property and keeps the default Date.
        _AbsoluteDateTime = AbsoluteDateTime
        _RelativeStartingTime = relativeStartingTime
        _OffsetUnit = offsetUnit
        _OffsetValue = offsetValue
    End Sub

    Public ReadOnly Property InputString As String
        Get
            Return _InputString
        End Get
    End Property
    Public ReadOnly Property DateRange As DateRange
        Get
            Return _DateRange
        End Get
    End Property
    Public ReadOnly Property AbsoluteDateTime As Date
        Get
            Return _AbsoluteDateTime
        End Get
    End Property
    Public ReadOnly Property RelativeStartingTime As RelativeStartingTime
        Get
            Return _RelativeStartingTime
        End Get
    End Property
    Public ReadOnly Property OffsetUnit As OffsetUnit
        Get
            Return _OffsetUnit
        End Get
    End Property
    Public ReadOnly Property OffsetValue As Double
        Get
            Return _OffsetValue
        End Get
    End Property

    Private _InputString As String
    Private _DateRange As DateRange
    Private _AbsoluteDateTime As Date
    Private _RelativeStartingTime As RelativeStartingTime
    Private _OffsetUnit As OffsetUnit
    Private _OffsetValue As Double
End Class
