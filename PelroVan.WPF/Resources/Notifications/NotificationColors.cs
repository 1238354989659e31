/*
 * Exposes four fixed WPF brushes, one per notification level (information, warning, error,
 * success), each getter returning a predefined frozen brush from Brushes rather than building a
 * new one.
 */
#region Imports

using System.Windows.Media;

#endregion

namespace PelroVan.WPF.Resources.Notifications
{
    public static class NotificationColors
    {
        public static SolidColorBrush Information
        {
            get { return Brushes.White; }
        }

        public static SolidColorBrush Warning
        {
            get { return Brushes.Orange; }
        }

        public static SolidColorBrush Error
        {
            get { return Brushes.IndianRed; }
        }

        public static SolidColorBrush Success
        {
            get { return Brushes.PaleGreen; }
        }
    }
}
