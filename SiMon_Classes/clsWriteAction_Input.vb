' Carries one value to be written, together with its timestamp and processing flags. Each of the
' four constructors fills exactly one value slot (string, Double, Integer or DateTime) and leaves
' the others at their defaults: "" for the string, 0 for the numbers and Date.MinValue for
' DateTime. Overload resolution on the first argument's type decides which slot is used. The
' constructors all copy the same flags. normalWriteRoutine is stored as
' IsLastValueDifferentFromNewValue, and the list of websockets to ignore is kept as given.
' DateIsOld is never set by a constructor.
Imports WebSockets.Common

Public Class clsWriteAction_Input
  ''' <summary>
  ''' Starts as "", so a numeric, integer or date input still returns an empty string rather than
  ''' Nothing here.
  ''' </summary>
  Private _InputValueString As String = ""
  Private _InputValueNumeric As Double
  Private _InputValueIntBool As Integer
  Private _InputValueDateTime As DateTime
  Private _InputDate As Date
  Private _IsFromUDP As Boolean
  Private _DontTrigger As Boolean
  Private _IsLastValueDifferentFromNewValue As Boolean

  ''' <summary>
  ''' If intentionally not processing websockets the original websocket "comes in" in order to be disregarded.
  ''' </summary>
  ''' <remarks>
  ''' This value is currently not being serilized.
  ''' </remarks>
  Private _WebsocketsToIgnore As List(Of WebSocketBase) = Nothing
  Private _DateIsOld As Boolean = False

  ''' <summary>
  ''' The parameters are ByRef but only read, so the caller's variables are left unchanged.
  ''' </summary>
  Public Sub New(ByRef inputValueNumeric As Double, ByRef inputDate As Date,
                 ByRef isFromUDP As Boolean, ByRef dontTrigger As Boolean, Optional ByRef normalWriteRoutine As Boolean = True,
                Optional ByVal websocketsToIgnore As List(Of WebSocketBase) = Nothing)
    Me.InputValueNumeric = inputValueNumeric
    Me.InputDate = inputDate
    Me.IsFromUDP = isFromUDP
    Me.DontTrigger = dontTrigger
    ' The optional flag defaults to True, so a caller that omits it records the value as differing
    ' from the last one.
    Me.IsLastValueDifferentFromNewValue = normalWriteRoutine
    ' Stores the caller's list reference, so later changes to that list are visible through
    ' WebsocketsToIgnore.
    Me.WebsocketsToIgnore = websocketsToIgnore
  End Sub

  Public Sub New(ByRef inputValueString As String, ByRef inputDate As Date,
                 ByRef isFromUDP As Boolean, ByRef dontTrigger As Boolean, Optional ByRef normalWriteRoutine As Boolean = True,
                 Optional ByVal websocketsToIgnore As List(Of WebSocketBase) = Nothing)
    Me.InputValueString = inputValueString
    Me.InputDate = inputDate
    Me.IsFromUDP = isFromUDP
    Me.DontTrigger = dontTrigger
    Me.IsLastValueDifferentFromNewValue = normalWriteRoutine
    Me.WebsocketsToIgnore = websocketsToIgnore

  End Sub

  Public Sub New(ByRef inputValueIntBool As Integer, ByRef inputDate As Date,
                 ByRef isFromUDP As Boolean, ByRef dontTrigger As Boolean, Optional ByRef normalWriteRoutine As Boolean = True,
                 Optional ByVal websocketsToIgnore As List(Of WebSocketBase) = Nothing)
    Me.InputValueIntBool = inputValueIntBool
    Me.InputDate = inputDate
    Me.IsFromUDP = isFromUDP
    Me.DontTrigger = dontTrigger
    Me.IsLastValueDifferentFromNewValue = normalWriteRoutine
    Me.WebsocketsToIgnore = websocketsToIgnore

  End Sub

  ''' <summary>
  ''' Both leading parameters are Dates: the first becomes the value, the second the timestamp.
  ''' </summary>
  Public Sub New(ByRef inputValueDateTime As DateTime, ByRef inputDate As Date,
                 ByRef isFromUDP As Boolean, ByRef dontTrigger As Boolean, Optional ByRef normalWriteRoutine As Boolean = True,
                 Optional ByVal websocketsToIgnore As List(Of WebSocketBase) = Nothing)
    Me.InputValueDateTime = inputValueDateTime
    Me.InputDate = inputDate
    Me.IsFromUDP = isFromUDP
    Me.DontTrigger = dontTrigger
    Me.IsLastValueDifferentFromNewValue = normalWriteRoutine
    Me.WebsocketsToIgnore = websocketsToIgnore

  End Sub

  Public Property InputValueString As String
    Get
      Return _InputValueString
    End Get
    Set(value As String)
      _InputValueString = value
    End Set
  End Property

  Public Property InputValueNumeric As Double
    Get
      Return _InputValueNumeric
    End Get
    Set(value As Double)
      _InputValueNumeric = value
    End Set
  End Property

  Public Property InputValueIntBool As Integer
    Get
      Return _InputValueIntBool
    End Get
    Set(value As Integer)
      _InputValueIntBool = value
    End Set
  End Property

  ''' <summary>
  ''' Declared As Date while the field is DateTime; in VB these are the same type.
  ''' </summary>
  Public Property InputValueDateTime As Date
    Get
      Return _InputValueDateTime
    End Get
    Set(value As Date)
      _InputValueDateTime = value
    End Set
  End Property

  Public Property InputDate As Date
    Get
      Return _InputDate
    End Get
    Set(value As Date)
      _InputDate = value
    End Set
  End Property

  Public Property IsFromUDP As Boolean
    Get
      Return _IsFromUDP
    End Get
    Set(value As Boolean)
      _IsFromUDP = value
    End Set
  End Property

  Public Property DontTrigger As Boolean
    Get
      Return _DontTrigger
    End Get
    Set(value As Boolean)
      _DontTrigger = value
    End Set
  End Property

  Public Property IsLastValueDifferentFromNewValue As Boolean
    Get
      Return _IsLastValueDifferentFromNewValue
    End Get
    Set(value As Boolean)
      _IsLastValueDifferentFromNewValue = value
    End Set
  End Property

  Public Property WebsocketsToIgnore As List(Of WebSocketBase)
    Get
      Return _WebsocketsToIgnore
    End Get
    Set(value As List(Of WebSocketBase))
      _WebsocketsToIgnore = value
    End Set
  End Property

  ''' <summary>
  ''' No constructor sets this, so it stays False until a caller sets it after construction.
  ''' </summary>
  Public Property DateIsOld As Boolean
    Get
      Return _DateIsOld
    End Get
    Set(value As Boolean)
      _DateIsOld = value
    End Set
  End Property
End Class
