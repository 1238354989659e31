''' <summary>
''' The look of the sliders, each a MahApps slider style.
''' </summary>
Public Enum SliderTheme
    Regular
    RegularAlternative
    Flat
End Enum
