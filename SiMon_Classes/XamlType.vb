''' <summary>
''' The kind of XAML schema to create: a default WPF schema, a user control, a Xamarin or an
''' Avalonia schema.
''' </summary>
Public Enum XamlType
    [Default] = 0
    UserControl = 1
    Xamarin = 2
    Avalonia = 3
End Enum
