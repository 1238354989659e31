''' <summary>
''' Tolerance comparisons for doubles. Each wrapper passes a fixed tolerance, from 0.001 down to
''' 0.0000001, to one shared absolute-difference test.
''' </summary>
Public Module modDoubleExtensions
    ''' <summary>
    ''' The digit in each name is the exponent: _3 is 10 to the power of minus 3.
    ''' </summary>
    Private Const _3 = 0.001
    Private Const _4 = 0.0001
    Private Const _5 = 0.00001
    Private Const _6 = 0.000001
    Private Const _7 = 0.0000001

    <Runtime.CompilerServices.Extension()>
    Public Function Equals3DigitPrecision(left As Double, right As Double) As Boolean
        Return EqualsXDigitPrecision(left, right, _3)

    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function Equals4DigitPrecision(left As Double, right As Double) As Boolean
        Return EqualsXDigitPrecision(left, right, _4)
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function Equals5DigitPrecision(left As Double, right As Double) As Boolean
        Return EqualsXDigitPrecision(left, right, _5)
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function Equals6DigitPrecision(left As Double, right As Double) As Boolean
        Return EqualsXDigitPrecision(left, right, _6)
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function Equals7DigitPrecision(left As Double, right As Double) As Boolean
        Return EqualsXDigitPrecision(left, right, _7)
    End Function


    ''' <summary>
    ''' Strict less-than on the absolute difference: 1.0004 against 1.0 differs by 0.0004, which is
    ''' True for three digits but False for four. A NaN operand is never equal, not even to itself.
    ''' </summary>
    Private Function EqualsXDigitPrecision(left As Double, right As Double, precision As Double) As Boolean
        Return Math.Abs(left - right) < precision
    End Function


End Module
