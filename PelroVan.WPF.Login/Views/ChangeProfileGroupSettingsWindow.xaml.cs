/*
 * Hosts a profile-group settings view model and answers its requests through a private messenger.
 * The window creates its own WeakReferenceMessenger, passes it to the view model, and while loaded
 * handles yes/no/cancel questions, notifications and close requests sent on it. Async requests are
 * answered by replying with the task that shows a MahApps dialog, so the sender can await the
 * user's choice. Handlers are registered on Loaded and removed on Unloaded, so no handler is
 * registered for messages sent before loading or after unloading.
 */
using CommunityToolkit.Mvvm.Messaging;
using MahApps.Metro.Controls;
using MahApps.Metro.Controls.Dialogs;
using SiMon_Classes;
using PelroVan.WPF.Login.ViewModels;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Messages;
using SiMon_Common.Messages.Async;
using System.Threading.Tasks;
using System.Windows;

namespace PelroVan.WPF.Login.Views;

/// <summary>
/// Interaction logic for ChangeProfileGroupSettingsWindow.xaml
/// </summary>
public partial class ChangeProfileGroupSettingsWindow : MetroWindow
{
    // Privates
    private readonly IMessenger _Messenger;
    /// <summary>
    /// Shared by every instance of the window. Cancel is the auxiliary button, and animations are
    /// off so dialogs open and close at once.
    /// </summary>
    private static readonly MetroDialogSettings _YesNoDialogSettings = new MetroDialogSettings()
    {
        AffirmativeButtonText = "Yes",
        NegativeButtonText = "No",
        FirstAuxiliaryButtonText = "Cancel",
        AnimateShow = false,
        AnimateHide = false
    };

    // Props
    public ChangeProfileGroupSettingsViewModel ViewModel => (ChangeProfileGroupSettingsViewModel)this.DataContext;

    // Constructors
    public ChangeProfileGroupSettingsWindow(ILocalStorageService localStorageService, clsUserProfileBag bag)
    {
        this.InitializeComponent();

        // Each window gets its own messenger, so its messages stay apart from other windows and
        // view models.
        _Messenger = new WeakReferenceMessenger();

        // The view model gets this same messenger, which is how its requests reach the handlers
        // registered in Window_Loaded.
        this.DataContext = new ChangeProfileGroupSettingsViewModel(localStorageService, bag, _Messenger);
    }

    // Methods
    private void Window_Loaded(object sender, RoutedEventArgs e)
    {
        _Messenger.Register<YesNoCancelRequestMessageAsync>(
            recipient: this, 
            handler: HandleYesNoCancelRequestMessage);

        _Messenger.Register<NotificationMessageAsync>(
            recipient: this,
            handler: HandleNotificationMessage);

        _Messenger.Register<CloseRequestMessage>(
            recipient: this,
            handler: HandleCloseMessage);
    }

    private void Window_Unloaded(object sender, RoutedEventArgs e)
    {
        _Messenger.Unregister<YesNoCancelRequestMessageAsync>(this);

        _Messenger.Unregister<NotificationMessageAsync>(this);

        _Messenger.Unregister<CloseRequestMessage>(this);
    }

    private void HandleNotificationMessage(object r, NotificationMessageAsync m)
    {
        // The handler is synchronous, so it replies with the pending dialog task instead of
        // awaiting it, and the sender awaits that task.
        m.Reply(ShowUserNotificationAsync(m));
    }

    private async Task<bool> ShowUserNotificationAsync(NotificationMessageAsync m)
    {
        await DialogManager.ShowMessageAsync(
            metroWindow: this, 
            title: m.Title, 
            message: m.Message);

        // The value only signals that the dialog was closed.
        return true;
    }

    private void HandleYesNoCancelRequestMessage(object r, YesNoCancelRequestMessageAsync m)
    {
        m.Reply(AskForYesNoCancelAsync(m));
    }

    private async Task<YesNoCancelMessageResults> AskForYesNoCancelAsync(YesNoCancelRequestMessageAsync m)
    {
        MessageDialogResult resultData = await DialogManager.ShowMessageAsync(
            metroWindow: this,
            title: m.Title,
            message: m.Message,
            style: MessageDialogStyle.AffirmativeAndNegativeAndSingleAuxiliary,
            settings: _YesNoDialogSettings);

        // Affirmative maps to Yes and Negative to No. Any other result, including the auxiliary
        // Cancel button, becomes Cancel.
        YesNoCancelDialogResult result = resultData switch
        {
            MessageDialogResult.Affirmative => YesNoCancelDialogResult.Yes,
            MessageDialogResult.Negative => YesNoCancelDialogResult.No,
            _ => YesNoCancelDialogResult.Cancel,
        };

        return new YesNoCancelMessageResults(result, false);
    }

    private void HandleCloseMessage(object r, CloseRequestMessage m)
    {
        this.Close();
    }

}
