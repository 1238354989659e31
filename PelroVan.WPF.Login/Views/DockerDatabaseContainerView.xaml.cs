/*
 * Connects the Docker container view's UI events to its view model: each time a
 * DockerDatabaseContainerViewModel becomes the data context, its running-container search command
 * runs, and a double-click runs the select command with the current selection.
 */
using PelroVan.WPF.Login.ViewModels;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace PelroVan.WPF.Login.Views
{
    /// <summary>
    /// Interaction logic for DockerDatabaseContainerView.xaml
    /// </summary>
    public partial class DockerDatabaseContainerView : UserControl
    {
        public DockerDatabaseContainerView()
        {
            InitializeComponent();
            // Fires on every DataContext change, so each newly assigned view model gets its own
            // container search.
            this.DataContextChanged += DockerDatabaseContainerView_DataContextChanged;
        }

        private async void DockerDatabaseContainerView_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (this.DataContext is DockerDatabaseContainerViewModel vm)
            {
                var cmd = vm.TryToFindRunningContainersCommand;
                if (cmd.CanExecute(null))
                    await cmd.ExecuteAsync(null);
            }
        }
        private async void RunningContainersMouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            if (this.DataContext is DockerDatabaseContainerViewModel vm)
            {
                var selectedItem = vm.SelectedRunningContainer;
                // With no selected container there is nothing to pass, so the select command is
                // skipped.
                if (selectedItem == null) return;

                var cmd = vm.SelectRunningContainerCommand;
                if (cmd.CanExecute(selectedItem))
                    await cmd.ExecuteAsync(selectedItem);
            }
        }
    }
}
