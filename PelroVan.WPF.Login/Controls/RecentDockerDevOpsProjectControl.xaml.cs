/*
 * Shows one recently opened container-backed project, building on RecentDevOpsProjectControl. On
 * Loaded, if the DataContext is a RecentDockerDevOpsProject, it copies the container id, a
 * shortened id, the running flag, the last-open time and a printable form of the startup settings
 * into properties the XAML can bind to, and sets a heartbeat icon. With any other DataContext the
 * properties keep their registered defaults. LastTimeOpened, IconKind and HostSettings are set
 * through members of the base class.
 */
using MahApps.Metro.IconPacks;
using SiMon_Classes;
using SiMon_Common.Models;
using System.Windows;

namespace PelroVan.WPF.Login.Controls
{
    /// <summary>
    /// Interaction logic for RecentDockerDevOpsProjectControl.xaml
    /// </summary>
    public partial class RecentDockerDevOpsProjectControl : RecentDevOpsProjectControl
    {
        /// <summary>
        /// Set once Loaded has copied the data; nothing here reads it before copying, so every
        /// Loaded event copies the values again.
        /// </summary>
        bool _DataHasBeenLoaded = false;
        public RecentDockerDevOpsProjectControl() : base()
        {
            InitializeComponent();
            // Loaded can fire more than once if the control is removed from and re-added to the
            // visual tree, and each time the properties are refilled from the current DataContext.
            this.Loaded += RecentDevOpsProjectControl_Loaded;
        }

        private void RecentDevOpsProjectControl_Loaded(object sender, RoutedEventArgs e)
        {

            if (DataContext is not RecentDockerDevOpsProject recent) return;

            this.ContainerID = recent.ContainerID;
            // ShortContainerID starts as the full id and is cut only when it is longer than 12
            // characters: a 64-character id becomes its first 12 characters, while a 10-character,
            // empty or null id is left as it is.
            this.ShortContainerID = recent.ContainerID;

            if (!string.IsNullOrEmpty(ContainerID) && ContainerID.Length > 12) this.ShortContainerID = recent.ContainerID.Substring(0, 12);

            this.LastTimeOpened = recent.LastTimeOpened;
            this.ContainerIsRunning = recent.ContainerIsRunning;
            this.IconKind = PackIconForkAwesomeKind.Heartbeat;

            // A null StartupSettings gives the text "<unknown settings>" instead of a printable
            // settings string.
            this.HostSettings = BuildHostSettingsString(recent?.StartupSettings);

            _DataHasBeenLoaded = true;
        }

        /// <summary>
        /// Falls back to a fixed placeholder so the bound text is never null when no startup
        /// settings were recorded.
        /// </summary>
        private static string BuildHostSettingsString(HostStartupSettings? settings)
        {
            if (settings == null) return "<unknown settings>";

            return settings.GetPrintableString();
        }


        /// <summary>
        /// The empty-string default keeps bindings showing nothing rather than null before Loaded
        /// runs.
        /// </summary>
        public static readonly DependencyProperty ContainerIDProperty =
        DependencyProperty.Register("ContainerID",
                  typeof(string),
                  typeof(RecentDockerDevOpsProjectControl),
                  new PropertyMetadata(defaultValue: "", ContainerIDPropertyChanged));



        public string ContainerID
        {
            get { return (string)GetValue(ContainerIDProperty); }
            set { SetValue(ContainerIDProperty, value); }
        }
        private static void ContainerIDPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is RecentDockerDevOpsProjectControl bpc && e.NewValue is string c)
            {

            }
        }


        public static readonly DependencyProperty ShortContainerIDProperty =
        DependencyProperty.Register("ShortContainerID",
                  typeof(string),
                  typeof(RecentDockerDevOpsProjectControl),
                  new PropertyMetadata(defaultValue: "", ShortContainerIDPropertyChanged));



        public string ShortContainerID
        {
            get { return (string)GetValue(ShortContainerIDProperty); }
            set { SetValue(ShortContainerIDProperty, value); }
        }
        private static void ShortContainerIDPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is RecentDockerDevOpsProjectControl bpc && e.NewValue is string c)
            {

            }
        }


        /// <summary>
        /// Stays false until Loaded copies the real state, so a control without a matching
        /// DataContext shows a stopped container.
        /// </summary>
        public static readonly DependencyProperty ContainerIsRunningProperty =
        DependencyProperty.Register("ContainerIsRunning",
                  typeof(bool),
                  typeof(RecentDockerDevOpsProjectControl),
                  new PropertyMetadata(defaultValue: false, ContainerIsRunningPropertyChanged));



        public bool ContainerIsRunning
        {
            get { return (bool)GetValue(ContainerIsRunningProperty); }
            set { SetValue(ContainerIsRunningProperty, value); }
        }
        private static void ContainerIsRunningPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is RecentDockerDevOpsProjectControl bpc && e.NewValue is bool c)
            {

            }
        }
    }
}
