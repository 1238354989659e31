/*
 * One-way WPF binding converter that picks a vertical alignment from a notification insert
 * direction. BottomToTop maps to Bottom; TopToBottom, any other enum value, and null or non-enum
 * input all map to Top.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;
using SiMon_Common.Services.Notifications;

namespace PelroVan.WPF.Resources.Notifications;

public class NotificationManagerInsertDirectionToVerticalAlignmentConverter : IValueConverter
{
    public object Convert( object? value, Type targetType, object? parameter, CultureInfo culture )
        => value is not NotificationManagerInsertDirection notificationManagerInsertDirection
               ? VerticalAlignment.Top
               : notificationManagerInsertDirection switch
                 {
                     NotificationManagerInsertDirection.BottomToTop => VerticalAlignment.Bottom,
                     NotificationManagerInsertDirection.TopToBottom => VerticalAlignment.Top,
                     _                                              => VerticalAlignment.Top
                 };

    /// <summary>
    /// Converting back always throws, so bindings that use this converter must be one-way.
    /// </summary>
    public object ConvertBack( object? value, Type targetType, object? parameter, CultureInfo culture ) => throw new NotImplementedException();
}
