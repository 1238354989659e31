/*
 * Edits a single profile by wiring its view model to a per-window messenger and to a
 * MetroDialogService bound to this window for user prompts. On Loaded it registers for close
 * requests and starts loading profile bags. Unloaded drops the registration.
 */
using CommunityToolkit.Mvvm.Messaging;
using MahApps.Metro.Controls;
using SiMon_Classes;
using PelroVan.WPF.Login.ViewModels;
using PelroVan.WPF.Services;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Messages;
using System.Windows;

namespace PelroVan.WPF.Login.Views;

/// <summary>
/// Interaction logic for ChangeProfileSettingsWindow.xaml
/// </summary>
public partial class ChangeProfileSettingsWindow : MetroWindow
{
    // Privates
    private readonly IMessenger _Messenger;

    // Props
    public ChangeProfileSettingsViewModel ViewModel => (ChangeProfileSettingsViewModel)this.DataContext;

    // Constructors
    public ChangeProfileSettingsWindow(ILocalStorageService localStorageService,
        ICredentialService credentialService, clsUserProfile profile)
    {
        this.InitializeComponent();

        var messenger = new WeakReferenceMessenger();
        // The dialog service shares the view model's messenger and takes this window as its owner,
        // so prompts raised by the view model appear over this window.
        MetroDialogService dialogService = new(localStorageService, messenger, this, 
            isUserInterActionService: true);

        this.DataContext = new ChangeProfileSettingsViewModel(localStorageService, profile, 
            messenger, dialogService, credentialService);

        // The field is set only after the view model is created, and Window_Loaded uses it to
        // register.
        _Messenger = messenger;
    }

    // Methods
    private void Window_Loaded(object sender, RoutedEventArgs e)
    {
        // Registering before the load command runs lets a close request sent during loading reach
        // HandleClose.
        _Messenger.Register<CloseRequestMessage>(
            recipient: this,
            handler: HandleClose);

        // Loading is skipped when the command reports that it cannot run.
        if (this.ViewModel.LoadProfileBagsCommand.CanExecute(null))
        {
            this.ViewModel.LoadProfileBagsCommand.Execute(null);
        }
    }

    private void Window_Unloaded(object sender, RoutedEventArgs e)
    {
        _Messenger.Unregister<CloseRequestMessage>(this);
    }

    private void HandleClose(object r, CloseRequestMessage m)
    {
        this.Close();
    }
}
