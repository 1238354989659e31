''' <summary>
''' Attached properties that the controls' templates read from their templated parent: the corner
''' radius, the hover and pressed colours of the slider buttons and their vertical alignment.
''' </summary>
Public Class ControlAttachedProperties

    ''' <summary>
    ''' CornerRadius defaults to 0 and, with Inherits, flows down the element tree: setting it on a
    ''' control gives the same value to each descendant without its own value, so inner parts of a
    ''' template can read it from themselves.
    ''' </summary>
    Public Shared ReadOnly CornerRadiusProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("CornerRadius", GetType(CornerRadius), GetType(ControlAttachedProperties),
                                            New FrameworkPropertyMetadata(New CornerRadius(0), FrameworkPropertyMetadataOptions.Inherits))

    ''' <summary>
    ''' XAML finds the attached property only through methods named Get and Set plus its name;
    ''' element must not be Nothing.
    ''' </summary>
    Public Shared Function GetCornerRadius(element As DependencyObject) As CornerRadius
        Return CType(element.GetValue(CornerRadiusProperty), CornerRadius)
    End Function

    Public Shared Sub SetCornerRadius(element As DependencyObject, value As CornerRadius)
        element.SetValue(CornerRadiusProperty, value)
    End Sub

    ''' <summary>
    ''' The hover and pressed properties are typed as Color, not Brush, so a template must wrap them
    ''' in a SolidColorBrush or animate a colour to paint with them. Defaults: hover is light gray
    ''' with black text, pressed is gray with white text.
    ''' </summary>
    Public Shared ReadOnly HoverBackgroundProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("HoverBackground", GetType(Color), GetType(ControlAttachedProperties),
                                            New FrameworkPropertyMetadata(Colors.LightGray, FrameworkPropertyMetadataOptions.Inherits))

    ''' <summary>
    ''' CType only unboxes; SetValue rejects a value of another type, so the stored value is always
    ''' a Color.
    ''' </summary>
    Public Shared Function GetHoverBackground(element As DependencyObject) As Color
        Return CType(element.GetValue(HoverBackgroundProperty), Color)
    End Function

    Public Shared Sub SetHoverBackground(element As DependencyObject, value As Color)
        element.SetValue(HoverBackgroundProperty, value)
    End Sub

    Public Shared ReadOnly HoverForegroundProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("HoverForeground", GetType(Color), GetType(ControlAttachedProperties),
                                            New FrameworkPropertyMetadata(Colors.Black, FrameworkPropertyMetadataOptions.Inherits))

    Public Shared Function GetHoverForeground(element As DependencyObject) As Color
        Return CType(element.GetValue(HoverForegroundProperty), Color)
    End Function

    Public Shared Sub SetHoverForeground(element As DependencyObject, value As Color)
        element.SetValue(HoverForegroundProperty, value)
    End Sub

    Public Shared ReadOnly PressedBackgroundProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("PressedBackground", GetType(Color), GetType(ControlAttachedProperties),
                                            New FrameworkPropertyMetadata(Colors.Gray, FrameworkPropertyMetadataOptions.Inherits))

    Public Shared Function GetPressedBackground(element As DependencyObject) As Color
        Return CType(element.GetValue(PressedBackgroundProperty), Color)
    End Function

    Public Shared Sub SetPressedBackground(element As DependencyObject, value As Color)
        element.SetValue(PressedBackgroundProperty, value)
    End Sub

    Public Shared ReadOnly PressedForegroundProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("PressedForeground", GetType(Color), GetType(ControlAttachedProperties),
                                            New FrameworkPropertyMetadata(Colors.White, FrameworkPropertyMetadataOptions.Inherits))

    Public Shared Function GetPressedForeground(element As DependencyObject) As Color
        Return CType(element.GetValue(PressedForegroundProperty), Color)
    End Function

    Public Shared Sub SetPressedForeground(element As DependencyObject, value As Color)
        element.SetValue(PressedForegroundProperty, value)
    End Sub

    ''' <summary>
    ''' Unlike the other properties, VerticalAlignment has no Inherits flag: only the element it is
    ''' set on carries the value, default Center. Its name equals FrameworkElement's own property,
    ''' so XAML must qualify it with this class.
    ''' </summary>
    Public Shared ReadOnly VerticalAlignmentProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("VerticalAlignment", GetType(VerticalAlignment), GetType(ControlAttachedProperties),
                                            New FrameworkPropertyMetadata(VerticalAlignment.Center))

    Public Shared Function GetVerticalAlignment(element As DependencyObject) As VerticalAlignment
        Return CType(element.GetValue(VerticalAlignmentProperty), VerticalAlignment)
    End Function

    ''' <summary>
    ''' SetValue stores a local value, which outranks a value inherited from an ancestor.
    ''' </summary>
    Public Shared Sub SetVerticalAlignment(element As DependencyObject, value As VerticalAlignment)
        element.SetValue(VerticalAlignmentProperty, value)
    End Sub

End Class
