/*
 * Shows one recently opened project backed by a database file, building on
 * RecentDevOpsProjectControl. On each Loaded with a RecentIniDevOpsProject DataContext, it checks
 * whether the database file exists and stores the result in DBFileExists. The file name,
 * directory, last-open time and host settings are filled only on the first load, guarded by
 * _DataHasBeenLoaded. When the file is missing at that first load, Filename and DirectoryPath keep
 * their registered defaults.
 */
using MahApps.Metro.IconPacks;
using SiMon_Classes;
using SiMon_Common.Models;
using System.Windows;

namespace PelroVan.WPF.Login.Controls
{
    /// <summary>
    /// Interaction logic for RecentIniDevOpsProjectControl.xaml
    /// </summary>
    public partial class RecentIniDevOpsProjectControl : RecentDevOpsProjectControl
    {
        /// <summary>
        /// Guards the one-time fill below; it only changes after the first Loaded that sees a
        /// matching DataContext.
        /// </summary>
        bool _DataHasBeenLoaded = false;
        public RecentIniDevOpsProjectControl() : base()
        {
            InitializeComponent();
            this.Loaded += RecentDevOpsProjectControl_Loaded;
        }

        private void RecentDevOpsProjectControl_Loaded(object sender, RoutedEventArgs e)
        {

            if (DataContext is not RecentIniDevOpsProject recent) return;

            string dbfile = recent.DBFilePath;

            // The existence check runs on every Loaded, so a file deleted or restored between
            // loads updates DBFileExists.
            bool exists = CheckIfFileExists(dbfile);
          
            this.DBFileExists = exists;

            // The guard sits after the DBFileExists update so the existence flag is refreshed even
            // when the other fields are not refilled.
            if (_DataHasBeenLoaded) return;

            // The path is split only for an existing file: for "C:\proj\data.db", Filename becomes
            // "data.db" and DirectoryPath becomes "C:\proj"; blank parts fall back to the
            // placeholder texts.
            if(exists)
            {
                string actual_file_name = System.IO.Path.GetFileName(dbfile);
                string path_to_file = System.IO.Path.GetDirectoryName(dbfile);

                this.Filename = string.IsNullOrWhiteSpace(actual_file_name) ? "<unknown file>" : actual_file_name;
                this.DirectoryPath = string.IsNullOrWhiteSpace(path_to_file) ? "<unknown path>" : path_to_file;
            }
            
          
            this.LastTimeOpened = recent.LastTimeOpened;
         
           
            // A null StartupSettings gives "<unknown settings>" through BuildHostSettingsString.
            this.HostSettings = BuildHostSettingsString(recent?.StartupSettings);

            _DataHasBeenLoaded = true;
        }

        private static string BuildHostSettingsString(HostStartupSettings? settings)
        {
            if (settings == null) return "<unknown settings>";

            return settings.GetPrintableString();
        }

        /// <summary>
        /// A null or blank path returns false without touching the file system; File.Exists itself
        /// returns false rather than throwing for invalid or inaccessible paths.
        /// </summary>
        static bool CheckIfFileExists(string filePath)
        {
            if (string.IsNullOrWhiteSpace(filePath)) return false;

            return System.IO.File.Exists(filePath);
        }


        /// <summary>
        /// Stays false until the first Loaded check, so the control reports a missing file before
        /// it is loaded.
        /// </summary>
        public static readonly DependencyProperty DBFileExistsProperty =
        DependencyProperty.Register("DBFileExists",
                  typeof(bool),
                  typeof(RecentIniDevOpsProjectControl),
                  new PropertyMetadata(defaultValue: false, DBFileExistsPropertyChanged));



        public bool DBFileExists
        {
            get { return (bool)GetValue(DBFileExistsProperty); }
            set { SetValue(DBFileExistsProperty, value); }
        }
        private static void DBFileExistsPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is RecentIniDevOpsProjectControl bpc && e.NewValue is bool c)
            {

            }
        }


        /// <summary>
        /// This default text stays in place whenever the file did not exist at the first load.
        /// </summary>
        public static readonly DependencyProperty FilenameProperty =
        DependencyProperty.Register("Filename",
                  typeof(string),
                  typeof(RecentIniDevOpsProjectControl),
                  new PropertyMetadata(defaultValue: "Filename", FilenamePropertyChanged));



        public string Filename
        {
            get { return (string)GetValue(FilenameProperty); }
            set { SetValue(FilenameProperty, value); }
        }
        private static void FilenamePropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is RecentIniDevOpsProjectControl bpc && e.NewValue is string c)
            {

            }
        }


        /// <summary>
        /// This registered default stays in place whenever the file did not exist at the first
        /// load.
        /// </summary>
        public static readonly DependencyProperty DirectoryPathProperty =
        DependencyProperty.Register("DirectoryPath",
                  typeof(string),
                  typeof(RecentIniDevOpsProjectControl),
                  new PropertyMetadata(defaultValue: "dwadwa", DirectoryPathPropertyChanged));



        public string DirectoryPath
        {
            get { return (string)GetValue(DirectoryPathProperty); }
            set { SetValue(DirectoryPathProperty, value); }
        }

        private static void DirectoryPathPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is RecentIniDevOpsProjectControl bpc && e.NewValue is string c)
            {

            }
        }
    }
}
