Public Enum SiMonModuleResult
    ''' <summary>
    ''' Initial value
    ''' </summary>
    unknown

    ''' <summary>
    ''' Operation failed
    ''' </summary>
    fail

    ''' <summary>
    ''' Operation success
    ''' </summary>
    success
End Enum
