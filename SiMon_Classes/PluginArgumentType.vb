Public Enum PluginArgumentType

    ''' <summary>
    ''' SelectedDKM is 0 and is the default for an unset argument.
    ''' </summary>
    SelectedDKM
    ''' <summary>
    ''' Also used for DKM related stuff (XNETMACRODUPLICATE, Lookup/DKM)
    ''' </summary>
    SelectedDK
    ''' <summary>
    ''' Also used for DK related stuff (XNETMACRODUPLCATE)
    ''' </summary>
    SelectedDKM_DK



End Enum
