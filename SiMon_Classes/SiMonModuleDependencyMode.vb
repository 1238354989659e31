Public Enum SiMonModuleDependencyMode
    ''' <summary>
    ''' Initial value
    ''' </summary>
    unknown

    ''' <summary>
    ''' Can run independent of other modules
    ''' </summary>
    independent

    ''' <summary>
    ''' Runs NOT without any other module
    ''' </summary>
    dependent
End Enum
