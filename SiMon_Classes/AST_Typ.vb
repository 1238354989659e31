Option Strict On
Option Explicit On
Option Infer Off

''' <summary>
''' Definitions for a Act against a <see cref="clsDataKonfig"/>
''' </summary>


Public Enum AST_Typ
    ''' <summary>
    ''' no Condition
    ''' </summary>
    noCondition
    ''' <summary>
    ''' eql to greaterThan take the implicit values 1 to 4, so reordering them changes their
    ''' numbers.
    ''' </summary>
    eql
    unequal
    lessThan
    greaterThan
End Enum
