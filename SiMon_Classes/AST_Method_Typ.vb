Option Strict On
Option Explicit On

''' <summary>
''' Definitions for a Act against a clsDataKonfig
''' </summary>

Public Enum AST_Method_Typ
    ''' <summary>
    ''' no Condition
    ''' </summary>
    Invalid = 0
    ''' <summary>
    ''' IsTrue is -1, the numeric value of True in Visual Basic.
    ''' </summary>
    IsTrue = -1
    GreaterThan = 1
    LessThan = 2
    Equals = 3
    NotEquals = 4
End Enum
