''' <summary>
''' Holds the last known values of one numbered node: 32 digital byte values and 32 integer analog
''' values. Each slot is paired with its own set flag. It also keeps timestamps of when digital data
''' and each of eight blocks were last sent. Writing a value never touches its flag, so a caller
''' must set digitalSet or analogSet itself before valueString will report that slot. The
''' index-checked setters ignore out-of-range indices instead of raising an error.
''' </summary>
Public Class CANKnoten
    Dim _Knoten As Byte
    Dim _ipadresse As String        'Für Schwarzer IO Module
    Dim _digital(31) As Byte        '32 digitale Ein- / Ausgänge
    ''' <summary>
    ''' One flag per digital slot, true once a caller has marked that slot as holding a real value;
    ''' valueString lists only flagged slots.
    ''' </summary>
    Dim _digitalSet(31) As Boolean
    Dim _analog(31) As Integer      '32 16 bit analoge Eingänge (max 4 Byte Sign)
    Dim _analogSet(31) As Boolean
    Dim _lastDigitalSent As DateTime
    Dim _lastDigitalSent2 As DateTime
    ''' <summary>
    ''' Indexed directly by block number 1..8, so slot 0 is left at its default and is never written
    ''' by the setter or the constructor.
    ''' </summary>
    Dim _lastBlockSent(8) As DateTime

    Public Property Knoten As Byte
        Get
            Return _Knoten
        End Get
        Set(value As Byte)
            _Knoten = value
        End Set
    End Property

    Public Property ipadresse As String
        Get
            Return _ipadresse
        End Get
        Set(value As String)
            _ipadresse = value
        End Set
    End Property

    ''' <summary>
    ''' Gets/sets a digital output!
    ''' </summary>
    ''' <param name="_orderNR">value between 0..31</param>
    ''' <remarks></remarks>
    Default Public Property digital(ByVal _orderNR As Integer) As Byte
        Get
            Return _digital(_orderNR)
        End Get
        Set(value As Byte)
            ' Indices outside 0..31 are ignored and the stored value stays unchanged.
            If (_orderNR >= 0) And (_orderNR <= 31) Then
                _digital(_orderNR) = value
                'digitalSet must not be set here
            End If
        End Set
    End Property

    Public Property digitalSet(ByVal _orderNR As Integer) As Boolean
        Get
            Return _digitalSet(_orderNR)
        End Get
        Set(value As Boolean)
            If (_orderNR >= 0) AndAlso (_orderNR <= 31) Then
                _digitalSet(_orderNR) = value
            End If
        End Set
    End Property

    Public Property analog(ByVal _orderNR As Integer) As Integer
        Get
            Return _analog(_orderNR)
        End Get
        Set(value As Integer)
            If (_orderNR >= 0) AndAlso (_orderNR <= 31) Then
                _analog(_orderNR) = value
                'analogSet must not be set here
            End If
        End Set
    End Property

    Public Property analogSet(ByVal _orderNR As Integer) As Boolean
        Get
            ' An index outside 0..31 reads as not set rather than raising an exception.
            If (_orderNR >= 0) AndAlso (_orderNR <= 31) Then
                Return _analogSet(_orderNR)
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If (_orderNR >= 0) AndAlso (_orderNR <= 31) Then
                _analogSet(_orderNR) = value
            End If
        End Set
    End Property

    Public Property lastDigitalSent As DateTime
        Get
            Return _lastDigitalSent
        End Get
        Set(value As DateTime)
            _lastDigitalSent = value
        End Set
    End Property

    Public Property lastDigitalSent2 As DateTime
        Get
            Return _lastDigitalSent2
        End Get
        Set(value As DateTime)
            _lastDigitalSent2 = value
        End Set
    End Property

    ''' <summary>
    ''' Gets/sets the time a block was sent last
    ''' </summary>
    ''' <param name="_BlockNR">value between 1..8</param>
    ''' <remarks></remarks>
    Public Property lastBlockSent(ByVal _BlockNR As Integer) As DateTime
        Get
            Return _lastBlockSent(_BlockNR)
        End Get
        Set(value As DateTime)
            ' Block numbers outside 1..8, including 0, are silently dropped.
            If (_BlockNR >= 1) AndAlso (_BlockNR <= 8) Then
                _lastBlockSent(_BlockNR) = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Get a representing string of all values having a value set
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property valueString As String
        Get
            ' Builds one line per flagged slot, analog slots first, then digital, each labelled
            ' 1-based. For node 5 with analog index 0 flagged and holding 123, the result is
            ' "Knoten:5", newline, "analog 1:123", newline.
            Dim Result As String = "Knoten:" & _Knoten.ToString & vbNewLine
            For i As Integer = 0 To 31
                If _analogSet(i) = True Then
                    Result = Result & "analog " & (i + 1).ToString & ":" & Me.analog(i).ToString & vbNewLine
                End If
            Next
            For i As Integer = 0 To 31
                If _digitalSet(i) = True Then
                    Result = Result & "digital " & (i + 1).ToString & ":" & Me.digital(i).ToString & vbNewLine
                End If
            Next

            Return Result
        End Get
    End Property

#Region "New"
    Public Sub New()
        Try
            For i As Integer = 0 To 31
                _analogSet(i) = False
                _digitalSet(i) = False
            Next
            ' All send timestamps start at the same fixed past instant instead of
            ' DateTime.MinValue.
            _lastDigitalSent = New DateTime(2016, 1, 1, 0, 0, 0)
            _lastDigitalSent2 = New DateTime(2016, 1, 1, 0, 0, 0)
            For i As Integer = 1 To 8
                _lastBlockSent(i) = New DateTime(2016, 1, 1, 0, 0, 0)
            Next

        Catch ex As Exception

        End Try
    End Sub
#End Region

End Class
