// Stand-in for MahApps.Metro's MetroWindow: a plain WPF Window with the title-bar property the callers set.
// Metro dialogs are shown for it by DialogManager.
using System.Windows;

namespace MahApps.Metro.Controls
{
    public class MetroWindow : Window
    {
        public static readonly DependencyProperty ShowIconOnTitleBarProperty = DependencyProperty.Register(
            nameof(ShowIconOnTitleBar), typeof(bool), typeof(MetroWindow), new PropertyMetadata(true));

        /// <summary>Whether the window icon is meant to be shown in the title bar.</summary>
        public bool ShowIconOnTitleBar
        {
            get => (bool)GetValue(ShowIconOnTitleBarProperty);
            set => SetValue(ShowIconOnTitleBarProperty, value);
        }
    }
}
