/*
 * Login control code-behind that copies the password box text into the view model and clears the
 * password box and focuses the user name on the dispatcher thread. When a checkbox is toggled on a
 * remote connection, it sets the port to 443 when checked or 80 when unchecked.
 */
using System;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using PelroVan.WPF.Extensions;
using PelroVan.WPF.Login.ViewModels;

namespace PelroVan.WPF.Login.Views;

public partial class LoginView : UserControl {
    public LoginViewModel ViewModel => (LoginViewModel)DataContext;
    public LoginView(LoginViewModel vm) {
        InitializeComponent();
        DataContext = vm;
    }

    /// <summary>
    /// PasswordBox.Password cannot be data-bound, so each change is pushed to the view model here.
    /// </summary>
    private void PasswordBox_PasswordChanged(object sender, RoutedEventArgs e) {
        if (sender is not PasswordBox pb) return;
        ViewModel.Password = pb.Password;
    }

    public async Task ResetPasswordBox() {
        await new Action(() =>LoginPasswordBox.Clear()).OnDispatcherThreadAsync();
    }

    public async Task TryFocusUserName() {
        // Layout is refreshed first so the user name box can take focus.
        UpdateLayout();
        await new Action(() => {
            LoginUserName.Focus();
            Keyboard.Focus(LoginUserName);
        }).OnDispatcherThreadAsync();
    }

    private void CheckBox_Unchecked(object sender, RoutedEventArgs e) {
        if (DataContext is not LoginViewModel vm || !vm.IsRemoteConnection)
            return;
        vm.Port = 80;
    }

    private void CheckBox_Checked(object sender, RoutedEventArgs e) {
        if (DataContext is not LoginViewModel vm || !vm.IsRemoteConnection)
            return;

        vm.Port = 443;
    }
}
