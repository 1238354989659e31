/*
 * One-way WPF binding converter that maps a notification type to its brush from
 * NotificationColors. Information, Warning, Error and Success each get their own brush. Null
 * input, input that is not a NotificationType, or an unlisted value gives a transparent brush.
 */
using System;
using System.Globalization;
using System.Windows.Data;
using System.Windows.Media;
using SiMon_Common.Services.Notifications;

namespace PelroVan.WPF.Resources.Notifications;

public class NotificationTypeToBrushConverter : IValueConverter
{
    public object Convert( object? value, Type targetType, object? parameter, CultureInfo culture )
        => value is not NotificationType notificationType
               ? Brushes.Transparent
               : notificationType switch
                 {
                     NotificationType.Information => NotificationColors.Information,
                     NotificationType.Warning     => NotificationColors.Warning,
                     NotificationType.Error       => NotificationColors.Error,
                     NotificationType.Success     => NotificationColors.Success,
                     _                            => Brushes.Transparent
                 };

    /// <summary>
    /// Any attempt to convert back throws, so use this converter only in one-way bindings.
    /// </summary>
    public object ConvertBack( object? value, Type targetType, object? parameter, CultureInfo culture ) => throw new NotImplementedException( "Only one-way is supported" );
}
