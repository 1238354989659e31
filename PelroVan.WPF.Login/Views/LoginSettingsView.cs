/*
 * Uses the login settings view model as the data context and runs its load-settings command once
 * the control loads, if the command allows it.
 */
using System.Windows;
using System.Windows.Controls;
using PelroVan.WPF.Login.ViewModels;

namespace PelroVan.WPF.Login.Views;

public partial class LoginSettingsView : UserControl {
    /// <summary>
    /// The cast throws when DataContext holds another type.
    /// </summary>
    public LoginSettingsViewModel ViewModel => (LoginSettingsViewModel)DataContext;

    public LoginSettingsView(LoginSettingsViewModel vm) {
        InitializeComponent();
        DataContext = vm;
    }

    private void Control_Loaded(object sender, RoutedEventArgs e) {
        if (ViewModel.LoadSettingsCommand.CanExecute(null))
            ViewModel.LoadSettingsCommand.Execute(null);
    }
}
