' Kinds of alarm engine; None is member zero, the default value.
Option Strict On
Option Explicit On

Public Enum AlarmEngineType
    None
    SimpleRange
    Formula
    GreaterThan
    LessThan
    [Equals]
End Enum
