''' <summary>
''' Operators of a version block; the attribute lists the operator texts that select each one.
''' </summary>
Public Enum VersionCompareOperator
    <VersionOperator("=", "==")> Equal = 0
    <VersionOperator("!=")> NotEqual
    <VersionOperator(">")> Greater
    <VersionOperator(">=")> GreaterOrEqual
    <VersionOperator("<")> Less
    <VersionOperator("<=")> LessOrEqual
End Enum
