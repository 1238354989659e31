/*
 * Code-behind that sets the given view model as DataContext, starts its UDP listener when the
 * control loads and stops it when it unloads. Double-clicking a list entry that holds a
 * HostHelloSignal clears keyboard focus and then awaits the view model's login command with that
 * signal.
 */
using CommunityToolkit.Mvvm.Input;
using SiMon_Common.Models;
using PelroVan.WPF.Login.Models;
using PelroVan.WPF.Login.ViewModels;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;

namespace PelroVan.WPF.Login.Views
{
    /// <summary>
    /// Interaction logic for FindConnectionsView.xaml
    /// </summary>
    public partial class FindConnectionsView : UserControl
    {
        /// <summary>
        /// A direct cast: this is null when DataContext is null and throws if DataContext holds
        /// another type.
        /// </summary>
        public FindConnectionsViewModel ViewModel => (FindConnectionsViewModel)DataContext;
        public FindConnectionsView(FindConnectionsViewModel vm)
        {
            InitializeComponent();
            DataContext = vm;
        }

        private void Control_Loaded(object sender, System.Windows.RoutedEventArgs e)
        {
            // The "?? false" makes a missing view model or command count as not executable, so
            // nothing runs.
            if(ViewModel?.StartUDPListenerCommand?.CanExecute(null) ?? false)
            {
                ViewModel?.StartUDPListenerCommand?.Execute(null);
            }
        }

        private void Control_Unloaded(object sender, System.Windows.RoutedEventArgs e)
        {
            if(ViewModel?.StopUDPListenerCommand?.CanExecute(null) ?? false)
            {
                ViewModel?.StopUDPListenerCommand?.Execute(null);
            }
        }

        private void ConnectionDataGrid_FocusableChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            
            Trace.WriteLine("Focus changed to connectiondatagrid");
        }

        private async void ConnectionDataGrid_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            // The handler expects a ListView sender and returns on anything else, or when the
            // selected item is not a HostHelloSignal.
            if (sender is not ListView view) return;

            if (view.SelectedItem is not HostHelloSignal signal) return;

            var focused = Keyboard.FocusedElement;
            // Focus is cleared only when the focused element is a ListViewItem that actually holds
            // focus.
            if (focused is ListViewItem item && (item.IsFocused || item.IsKeyboardFocused))
            {
                FocusManager.SetFocusedElement(FocusManager.GetFocusScope(item), null);
                Keyboard.ClearFocus();
            }

            var command = ViewModel.TryLoginCommand;
            // The command's CanExecute is checked with the same signal that is then passed to
            // ExecuteAsync.
            if (command.CanExecute(signal)) await command.ExecuteAsync(signal);
            return;
        }
    }
}
