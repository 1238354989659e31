/*
 * Code-behind that sets the view model as DataContext and, once the control loads, runs its
 * assembly-info load command if it can execute.
 */
using CommunityToolkit.Mvvm.Input;
using PelroVan.WPF.Login.ViewModels;
using System.Windows;
using System.Windows.Controls;

namespace PelroVan.WPF.Login.Views
{
    /// <summary>
    /// Interaction logic for InfoView.xaml
    /// </summary>
    public partial class InfoView : UserControl
    {
        public InfoViewModel ViewModel => (InfoViewModel)DataContext;

        public InfoView(InfoViewModel vm)
        {
            InitializeComponent();
            DataContext = vm;
        }

        private void Control_Loaded(object sender, System.Windows.RoutedEventArgs e)
        {
            // Unlike the connections view, there are no null checks here, so a null DataContext
            // throws when Loaded fires.
            if (ViewModel.LoadAssemblyInfoCommand.CanExecute(null))
            {
                ViewModel.LoadAssemblyInfoCommand.Execute(null);
            }
        }
    }
}
