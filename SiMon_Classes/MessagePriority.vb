''' <summary>
''' Values are explicit and not consecutive. Default is 0, which Report uses when no priority is
''' given.
''' </summary>
Public Enum MessagePriority

    [Default] = 0

    Warning = 1
    ''' <summary>
    ''' Only used in relation to a System Operation Error
    ''' </summary>
    OperationError = 11

    ''' <summary>
    ''' Error is cricital, means usually I/o Wertung wenn in Kombination mit ERGEBNIS:NIO -> TestSchrittNio wäre
    ''' </summary>
    Severe = 31
    [Information] = 101
    [Info] = 102
    [Low] = 103
    [Medium] = 104
    [Normal] = 105
    [PriorityInfo] = 106
    [Success] = 107
    [Trace] = 108
    [Warn] = 109
    [Error] = 110
    [iDefaultList] = 111
End Enum
