/*
 * Window listing missing dependencies: the list given to the constructor is handed to the view
 * model's load command once the window has loaded.
 */
using CommunityToolkit.Mvvm.Input;
using MahApps.Metro.Controls;
using Microsoft.Extensions.DependencyInjection;
using SiMon_Common.ReturnValues;
using PelroVan.WPF.Views;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;

namespace PelroVan.WPF.Controls
{
    /// <summary>
    /// Interaction logic for MissingDependenciesWindow.xaml
    /// </summary>
    public partial class MissingDependenciesWindow : MetroWindow
    {        
        private readonly List<MissingDependency> _MissingPackages;    

        /// <summary>
        /// Read from the embedded view's DataContext on each access; a DataContext of another type
        /// makes the cast throw InvalidCastException.
        /// </summary>
        public ViewModels.MissingDependenciesViewModel ViewModel => (ViewModels.MissingDependenciesViewModel) MissingDependencies_View.DataContext;

        public MissingDependenciesWindow(List<MissingDependency> missingPackages)
        {
            InitializeComponent();
            _MissingPackages = missingPackages;
        }

        #region Event handlers
        private async void Control_Loaded(object sender, RoutedEventArgs e)
        {
            // Load all packages
            var packages = _MissingPackages;
            IAsyncRelayCommand loadCommand = ViewModel.LoadDependenciesCommand;
            // Runs only if the command accepts the list; the await inside this async void handler
            // lets loading continue after Loaded returns.
            if (loadCommand.CanExecute(packages))
                await loadCommand.ExecuteAsync(packages);
        }

        private void Control_Unloaded(object sender, RoutedEventArgs e)
        {
            
        }
        #endregion
    }
}
