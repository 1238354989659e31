Imports System.Globalization

''' <summary>
''' Converters the controls' XAML uses.
''' </summary>
Public Class SimonConverter

    ''' <summary>
    ''' Nothing or an empty text gives Collapsed, any other value Visible.
    ''' </summary>
    Public Shared ReadOnly NullOrEmptyVisibilityConverter As IValueConverter = New NullOrEmptyToVisibilityConverter()

    Private Class NullOrEmptyToVisibilityConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If value Is Nothing OrElse String.IsNullOrEmpty(value.ToString()) Then Return Visibility.Collapsed
            Return Visibility.Visible
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Binding.DoNothing
        End Function
    End Class

End Class

''' <summary>
''' Divides a number by the integer given as converter parameter (1 without one); a value or
''' parameter that is no number, or a parameter of 0, leaves the value as it is.
''' </summary>
Public Class DoubleDivideIntConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim number As Double
        If value Is Nothing OrElse Not Double.TryParse(value.ToString(), NumberStyles.Any, CultureInfo.InvariantCulture, number) Then Return value
        Dim divisor As Integer = 1
        If parameter IsNot Nothing AndAlso Not Integer.TryParse(parameter.ToString(), divisor) Then Return number
        If divisor = 0 Then Return number
        Return number / divisor
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function

End Class
