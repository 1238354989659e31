/*
 * Turns the user's choice of offline hosting into messages on the shared IMessenger. Each command
 * sends either a back-navigation message or a HostOfflineModeHasBeenSelectedMessage carrying the
 * chosen HostOfflineModeSelection, and the receivers act on it.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Common.Interfaces;
using SiMon_Common.Messages;
using PelroVan.WPF.Login.Enums;
using PelroVan.WPF.Login.Messages;

namespace PelroVan.WPF.Login.ViewModels;

public partial class SelectOfflineModeViewModel : ObservableObject, ICanNavigateBack
{
    private readonly IMessenger _Messenger;
    
    public SelectOfflineModeViewModel(IMessenger messenger)
    {
        _Messenger = messenger;
    }
    
    #region Commands
    /// <summary>
    /// The payload argument is never read; it only lets the generated command accept a command
    /// parameter from the view.
    /// </summary>
    [RelayCommand]
    private void NavigateBack(object? payload = null)
        => _Messenger.Send(new NavigateBackMessage());

    [RelayCommand]
    private void SelectRunningDatabaseService()
        => _Messenger.Send(new HostOfflineModeHasBeenSelectedMessage(HostOfflineModeSelection.ExistingDatabase));
    
    [RelayCommand]
    private void SelectDockerContainer()
        => _Messenger.Send(new HostOfflineModeHasBeenSelectedMessage(HostOfflineModeSelection.Docker));
    #endregion
}
