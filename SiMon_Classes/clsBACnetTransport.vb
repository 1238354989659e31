''' <summary>
''' Defines a BACnet Transport
''' </summary>
''' <remarks></remarks>
Public Class clsBACnetTransport
    Implements IDevOpsChangeable(Of clsBACnetTransport)
    Implements IInputOutput

    ''' <summary>
    ''' Name of the transport; it doubles as the identifier returned by GetIdentifier and set by
    ''' SetIdentifier.
    ''' </summary>
    Private _sname As String
    Public Property sname As String
        Get
            Return _sname
        End Get
        Set(value As String)
            _sname = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike sname, this and the three settings below carry ShallowEqualProperty.
    ''' </summary>
    Private _TransportTyp As BACNetTransportType = BACNetTransportType.UDP

    <ShallowEqualProperty(True, False)>
    Public Property TransportTyp As BACNetTransportType
        Get
            Return _TransportTyp
        End Get
        Set(value As BACNetTransportType)
            _TransportTyp = value
        End Set
    End Property

    ''' <summary>
    ''' 47808 is the standard BACnet/IP UDP port.
    ''' </summary>
    Private _port As Integer = 47808

    <ShallowEqualProperty(True, False)>
    Public Property port As Integer
        Get
            Return _port
        End Get
        Set(value As Integer)
            _port = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as an empty string rather than Nothing, as does BBMD.
    ''' </summary>
    Private _localIP As String = ""

    <ShallowEqualProperty(True, False)>
    Public Property localIP As String
        Get
            Return _localIP
        End Get
        Set(value As String)
            _localIP = value
        End Set
    End Property

    Private _BBMD As String = ""

    <ShallowEqualProperty(True, False)>
    Public Property BBMD As String
        Get
            Return _BBMD
        End Get
        Set(value As String)
            _BBMD = value
        End Set
    End Property

    ''' <summary>
    ''' Returns sname as is, so an unnamed transport yields Nothing.
    ''' </summary>
    Public Function GetIdentifier() As String Implements IDevOpsChangeable(Of clsBACnetTransport).GetIdentifier
        Return Me.sname
    End Function

    ''' <summary>
    ''' Ignores a null or empty argument list and uses only the first value, so extra values are
    ''' discarded.
    ''' </summary>
    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable(Of clsBACnetTransport).SetIdentifier
        If identifierValues Is Nothing OrElse identifierValues.Length = 0 Then Return
        Me.sname = identifierValues(0)
    End Sub

    ''' <summary>
    ''' Delegates to ShallowCompareHelper; the result is either True or an UnequalPropertyValueInfo
    ''' describing a differing property.
    ''' </summary>
    Public Function ShallowEquals(other As clsBACnetTransport) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsBACnetTransport).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

    ''' <summary>
    ''' Always reports the BACNetTransport save type, whatever the instance holds.
    ''' </summary>
    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable(Of clsBACnetTransport).GetDevOpsSaveType
        Return DevOpsSaveType.BACNetTransport
    End Function
End Class
