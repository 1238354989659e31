' Holds one timestamped reading, with Datum as the time, refID and istOnline, and separate slots
' for numeric, integer, Boolean-as-Integer, text and DateTime values. DataType chooses which slot
' WertFromDataType reads and returns as a Double.
Imports Microsoft.VisualBasic

''' <summary>
''' The debugger shows WertNumeric whatever DataType is set.
''' </summary>
<DebuggerDisplay("V:{WertNumeric} | D:{Datum}")>
Public Class clsValueDate

    Private _refID As Long
    Public Property refID As Long
        Get
            Return _refID
        End Get
        Set(ByVal value As Long)
            _refID = value
        End Set
    End Property

    ''' <summary>
    ''' A new instance counts as numeric until DataType is set.
    ''' </summary>
    Public Property DataType As clsDataKonfig.DataKonfigTyp = clsDataKonfig.DataKonfigTyp._Numeric

    Private _Datum As DateTime
    Public Property Datum As DateTime
        Get
            Return _Datum
        End Get
        Set(ByVal value As DateTime)
            _Datum = value
        End Set
    End Property

    Private _WertNumeric As Double
    Public Property WertNumeric As Double
        Get
            Return _WertNumeric
        End Get
        Set(ByVal value As Double)
            _WertNumeric = value
        End Set
    End Property

    Private _WertInt As Long
    Public Property WertInt As Long
        Get
            Return _WertInt
        End Get
        Set(value As Long)
            _WertInt = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as an Integer, and WertFromDataType returns that number unchanged.
    ''' </summary>
    Private _WertBool As Integer
    Public Property WertBool As Integer
        Get
            Return _WertBool
        End Get
        Set(value As Integer)
            _WertBool = value
        End Set
    End Property

    Private _WertText As String
    Public Property WertText() As String
        Get
            Return _WertText
        End Get
        Set(ByVal value As String)
            _WertText = value
        End Set
    End Property

    Private _WertDateTime As DateTime
    Public Property WertDateTime() As DateTime
        Get
            Return _WertDateTime
        End Get
        Set(ByVal value As DateTime)
            _WertDateTime = value
        End Set
    End Property

    Private _WertAsString As String
    Public Property WertAsString() As String
        Get
            Return _WertAsString
        End Get
        Set(ByVal value As String)
            _WertAsString = value
        End Set
    End Property

    Private _istOnline As Long
    Public Property istOnline As Long
        Get
            Return _istOnline
        End Get
        Set(ByVal value As Long)
            _istOnline = value
        End Set
    End Property

    ''' <summary>
    ''' Converts the chosen slot to Double. Long values above 2^53 lose precision. DateTime gives
    ''' ticks: near 6.4e17 ticks a Double steps by 128 ticks, so sub-13-microsecond detail is lost.
    ''' </summary>
    Public ReadOnly Property WertFromDataType As Double
        Get

            Select Case Me.DataType
                Case clsDataKonfig.DataKonfigTyp._Integer
                    Return WertInt
                Case clsDataKonfig.DataKonfigTyp._Bool
                    Return WertBool
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    Return WertNumeric
                Case clsDataKonfig.DataKonfigTyp._DateTime
                    Return WertDateTime.Ticks
                Case Else
                    ' Any other DataType gives NaN, and NaN never equals itself, so callers must
                    ' test it with Double.IsNaN.
                    Return Double.NaN
            End Select
        End Get

    End Property


End Class
