/*
 * Hosts an embedded LoginControl for picking an online profile and passes its outcomes on through
 * the shared IMessenger. The constructor builds the control against the host window and the
 * configuration, then subscribes to its success and back-navigation events. A successful login is
 * forwarded as a HostOnlineProfileHasBeenSelectedMessage wrapping the original login message. A
 * back request from the control goes through the same NavigateBack path as the view's own back
 * command.
 */
using System;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using Microsoft.Extensions.Configuration;
using SiMon_Common.Interfaces;
using SiMon_Common.Messages;
using PelroVan.WPF.Interfaces.Services;
using PelroVan.WPF.Login.Models;

namespace PelroVan.WPF.Login.ViewModels;

public partial class SelectOnlineProfileViewModel : ObservableObject, ICanNavigateBack
{
    private readonly IHostWindowService _HostWindowService;
    private readonly IMessenger _Messenger;
    [ObservableProperty] private LoginControl _LoginControl;
    
    #region Constructor
        
    public SelectOnlineProfileViewModel(
        IHostWindowService hostWindowService, IMessenger messenger,
        IConfiguration configuration)
    {
        _HostWindowService = hostWindowService;
        _Messenger = messenger;
        
        LoginOptions _LoginOptions = new(){ HandleLocalisation = true, CanNavigateBack = true };
        LoginControl = new LoginControl(hostWindowService.HostWindow,
                                         options: _LoginOptions,
                                         configuration: configuration);
        LoginControl.SuccessfulUserLogin += LoginControl_SuccessfulUserLogin;
        LoginControl.WantsToNavigateBack += LoginControl_WantsToNavigateBack;
    }
        
    #endregion
    
    #region Commands
        
    [RelayCommand]
    private void NavigateBack(object? payload = null)
        => _Messenger.Send(new NavigateBackMessage());
        
    #endregion
        
    #region LoginControl
        
    /// <summary>
    /// Sets the login success and carries on the message
    /// </summary>
    private void LoginControl_SuccessfulUserLogin(object? sender, UserLoginAttemptMessage e)
    {
        if (sender is not LoginControl control)
            return;

        
        // Unsubscribing before sending means a later success event from this control is not
        // forwarded again, so one selection message goes out. The back-navigation handler stays
        // attached.
        control.SuccessfulUserLogin -= LoginControl_SuccessfulUserLogin;
        _Messenger.Send(new HostOnlineProfileHasBeenSelectedMessage(e));
    }

    private void LoginControl_WantsToNavigateBack(object? sender, EventArgs e)
    {
        NavigateBack();
    }
    #endregion
}
