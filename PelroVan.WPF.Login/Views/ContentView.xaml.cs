/*
 * Hosts the login area as a user control whose displayed content is swapped in response to
 * messenger messages. Views are resolved from the service provider by type, with an empty
 * UserControl as the fallback. A login-mask message switches to the login view on the UI
 * dispatcher, then resets the password box and the login view model's input, applies the message's
 * host and port, and focuses the user name field.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Messaging;
using Microsoft.Extensions.DependencyInjection;
using PelroVan.WPF.Login.Messages;
using PelroVan.WPF.Login.ViewModels;
using System;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;

namespace PelroVan.WPF.Login.Views;

[INotifyPropertyChanged]
[ObservableRecipient]
public partial class ContentView : UserControl, IRecipient<SwitchLoginMenuMessage>, IRecipient<ChangeToLoginMaskMessage>, IRecipient<MenuOpenChangedMessage>
{
    private readonly IServiceProvider _ServiceProvider;
    /// <summary>
    /// Captured once at construction, so an Application must already exist when this control is
    /// created.
    /// </summary>
    private readonly System.Windows.Threading.Dispatcher _Dispatcher = System.Windows.Application.Current.Dispatcher;

    [ObservableProperty]
    private bool _LoginMenuOpen = true;

    [ObservableProperty]
    private LoginMenuView _LoginMenuControl;

    [ObservableProperty]
    private UserControl _CurrentContentControl;

    public ContentView(IServiceProvider serviceProvider, IMessenger messenger)
    {
        _ServiceProvider = serviceProvider;
        InitializeComponent();

        CurrentContentControl = serviceProvider.GetRequiredService<StoredLoginsView>();
        LoginMenuControl = serviceProvider.GetRequiredService<LoginMenuView>();
        // The messenger has to be assigned before activation, because setting IsActive registers
        // this recipient with the current Messenger.
        Messenger = messenger;
        IsActive = true;
    }


    public void Receive(MenuOpenChangedMessage message)
    {
        LoginMenuOpen = message.IsOpen;
    }

    public async void Receive(ChangeToLoginMaskMessage message)
    {
        await HandleChangeToLoginMaskMessageAsync(message);
    }

    private async Task<bool> HandleChangeToLoginMaskMessageAsync(ChangeToLoginMaskMessage message)
    {
        var switchToLoginViewAction = new Action(async () => await this.SwitchView(typeof(LoginView), ""));

        // Awaiting the dispatcher operation waits for the queued action to run; since SwitchView
        // finishes without yielding, the content is already swapped before the reset steps below.
        await _Dispatcher.BeginInvoke(switchToLoginViewAction);

        LoginView? control = _ServiceProvider.GetRequiredService<LoginView>();
        if (control == null) return false;

        await control.ResetPasswordBox();

        // Reset UI
        LoginViewModel? loginViewModel = _ServiceProvider.GetRequiredService<LoginViewModel>();
        if (loginViewModel == null) return false;
        // Input is cleared only when the command currently allows it; otherwise the host and port
        // are still applied.
        if (loginViewModel.ClearInputCommand.CanExecute(null))
        {
            loginViewModel.ClearInputCommand.Execute(null);
        }

        loginViewModel.HostIdentifier = message.HostIdentifier;
        loginViewModel.Port = message.Port;
        loginViewModel.IsRemoteConnection = false;

        await control.TryFocusUserName();
        return true;
    }

    public async void Receive(SwitchLoginMenuMessage m)
    {
        Type? targetView = m.TargetView;
        await this.SwitchView(targetView);
    }

    private async Task<bool> SwitchView(Type targetView, string header = "")
    {
        this.CurrentContentControl = GetView(targetView);

        await Task.CompletedTask;

        return true;
    }

    private UserControl GetView(Type viewTargetType)
    {
        // Unregistered types and registered services that are not controls both yield a blank
        // UserControl instead of null.
        if (_ServiceProvider.GetService(viewTargetType) is not UserControl view)
        {
            return new UserControl();
        }

        return view;
    }
}
