/*
 * Code-behind for the view that chooses online or offline; it turns a double-click on a recent
 * project into the view model's selection command.
 */
using System.Threading.Tasks;
using System.Windows.Controls;
using System.Windows.Input;
using SiMon_Common.Models;
using PelroVan.WPF.Login.ViewModels;


namespace PelroVan.WPF.Login.Views
{
    public partial class OnlineOrOfflineSelectionView : UserControl
    {
        public OnlineOrOfflineSelectionView()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Direct cast of DataContext: it is null when no context is set, and it throws if the
        /// context holds another type.
        /// </summary>
        public OnlineOrOfflineSelectionViewModel? ViewModel => (OnlineOrOfflineSelectionViewModel?) DataContext;

        private void ListViewSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Don't use see Recent DevOps click opens, and close window.
            // Use double click instead.

        }
        /// <summary>
        /// Double-clicks are ignored unless the sender is a ListView whose selected item is a
        /// RecentDevOpsProject.
        /// </summary>
        private async void ListViewMouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            if (sender is not ListView listView) return;
            if (listView.SelectedItem is not RecentDevOpsProject project) return;
             
            await SelectRecentProject(project);
        }

        private async Task SelectRecentProject(RecentDevOpsProject project)
        {
            if (project == null) return;

            var selectionCommand = ViewModel?.SelectRecentDevOpsProjectCommand;
            // Runs only when the view model exists and its command accepts this project; the "??
            // false" covers a missing view model or command.
            if (selectionCommand?.CanExecute(project) ?? false)
                await selectionCommand.ExecuteAsync(project);
        }
    }
}
