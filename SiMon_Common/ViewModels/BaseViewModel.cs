using System.Diagnostics;
using System.Threading.Tasks;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Common.Messages;
using SiMon_Common.Models;
using SiMon_Common.Messages.Async;
using SiMon_Common.Utility;
// ReSharper disable MemberCanBePrivate.Global
// ReSharper disable PropertyCanBeMadeInitOnly.Global

namespace SiMon_Common.ViewModels;

/// <summary>
///     Base class for view model implementations with dedicated functions for a main menu and navigation over <see cref="IMessenger" />
/// </summary>
public abstract partial class BaseViewModel : ObservableRecipient, IViewModel
{
    /// <summary>
    ///     Random number generator shared by derived view models
    /// </summary>
    protected static readonly Random RandomGenerator = new();

    /// <summary>
    ///     Creates a new instance of <see cref="BaseViewModel" /> with a <see cref="IMessenger" /> instance
    /// </summary>
    /// <param name="messenger">Instance of the <see cref="IMessenger" /> object to be used</param>
    protected BaseViewModel(IMessenger messenger) : base(messenger)
    {
        //Set Active to be able to receive Message without requiring to register, e.g. in UnitTests
        IsActive = true;

        // Set the default value. Might be overruled in derived classes
        ViewModelTitle = GetType().Name;

        // Set the default value. Should be turned off in derived classes that are responsible for ionic controls which would get a title chain within it. e.g. Tabview
        ShowViewModelTitle = true;
    }

    /// <summary>
    ///     Name of the view model that is used in page navigation
    /// </summary>
    public virtual string ViewModelTitle { get; protected set; }

    /// <summary>
    ///     Defines if <see cref="ViewModelTitle" /> shall be shown at navigation
    /// </summary>
    public virtual bool ShowViewModelTitle { get; protected set; }

    #region Navigation

    /// <summary>
    ///     Switches the view to the <see cref="BaseViewModel" /> of the specified <see cref="Type" />
    /// </summary>
    /// <param name="targetType">Type of the <see cref="BaseViewModel" /> the view should get switched to</param>
    [RelayCommand]
    private void SwitchView(Type targetType)
    {
        // The command form accepts only the target type, so navigation started through it never
        // carries a payload and never allows navigating back.
        SwitchView(targetType, null);
    }

    /// <summary>
    ///     Switches the view to the previous <see cref="BaseViewModel" />
    /// </summary>
    [RelayCommand]
    protected void NavigateBack(object payload = null)
    {
        // The navigation itself is done by whoever receives NavigateBackMessage on this messenger.
        // If no recipient is registered, sending has no effect.
        Messenger.Send(new NavigateBackMessage(payload));
    }

    /// <summary>
    ///     Always hit a <see cref="Debugger.Break" /> if <see cref="Debugger" /> is attached
    /// </summary>
    [RelayCommand]
    protected void HitBreakpoint()
    {
        // Break is only reached with a debugger attached, so binding this command outside a debug
        // session does nothing.
        if (!Debugger.IsAttached)
        {
            return;
        }

        Debugger.Break();
    }

    /// <summary>
    ///     Does nothing
    /// </summary>
    [RelayCommand]
    protected void DoNothing()
    {
        // The trace entry shows that a command bound here actually fired.
        Trace.TraceInformation("Nothing happened");
    }

    /// <summary>
    ///     Switches the view to the <see cref="BaseViewModel" /> of the specified <see cref="Type" />
    /// </summary>
    /// <typeparam name="TTarget">Type of the <see cref="BaseViewModel" /> the view should get switched to</typeparam>
    protected void SwitchView<TTarget>(object payload = null, bool canNavigateBack = false)
        where TTarget : BaseViewModel
    {
        // The constraint limits the target to BaseViewModel types at compile time. The Type
        // overloads accept any type.
        SwitchView(typeof(TTarget), payload, canNavigateBack);
    }

        /// <summary>
    ///     Switches the view to the <see cref="BaseViewModel" /> of the specified <see cref="Type" />
    /// </summary>
    /// <param name="targetType">Type of the <see cref="BaseViewModel" /> the view should get switched to</param>
    protected void SwitchView(Type targetType, object payload, bool canNavigateBack = false)
    {
        // Returns as soon as the message is sent and does not wait for the view switch.
        // canNavigateBack defaults to false, so callers must opt in.
        Messenger.Send(new SwitchViewMessage(targetType, payload, canNavigateBack));
    }

    /// <summary>
    ///     Switches the view to the <see cref="BaseViewModel" /> of the specified <see cref="Type" />
    /// </summary>
    /// <typeparam name="TTarget">Type of the <see cref="BaseViewModel" /> the view should get switched to</typeparam>
    protected async Task SwitchViewAsync<TTarget>(object payload = null, bool canNavigateBack = false)
        where TTarget : BaseViewModel
    {
        await SwitchViewAsync(typeof(TTarget), payload, canNavigateBack);
    }

    /// <summary>
    ///     Switches the view to the <see cref="BaseViewModel" /> of the specified <see cref="Type" />
    /// </summary>
    /// <param name="targetType">Type of the <see cref="BaseViewModel" /> the view should get switched to</param>
    protected async Task SwitchViewAsync(Type targetType, object payload = null, bool canNavigateBack = false)
    {
        // Send returns the sent message, and that message is what gets awaited here. Completion
        // therefore follows SwitchViewMessageAsync, not just its delivery.
        await Messenger.Send(new SwitchViewMessageAsync(targetType, payload, canNavigateBack));
    }

    /// <summary>
    ///     Logic executed on arrival on a page
    /// </summary>
    public virtual void OnNavigation(object payload)
    {
    }

    /// <summary>
    ///     Logic executed on navigation away from a page (before being navigated to)
    /// </summary>
    public virtual void OnAwayNavigation()
    {
    }

    /// <summary>
    ///     Logic executed on navigation back to a page (NavigateBack scenario)
    /// </summary>
    public virtual void OnNavigationAfterBackNavigation(object payload)
    {
    }

    #endregion

    #region Helper

    /// <summary>
    ///     Sends a message to set the view in a busy state
    /// </summary>
    /// <param name="isBusy">True, if the page shall be disabled</param>
    /// <param name="message">To be shown message to the user</param>
    protected async Task SendBusyAsync(bool isBusy, string message = "")
    {
        // Runs synchronously. The returned task has already completed once the message is sent.
        SendBusy(isBusy, message);
        await Task.CompletedTask;
    }
        

    /// <summary>
    ///     Sends a message to set the view in a busy state
    /// </summary>
    /// <param name="isBusy">True, if the page shall be disabled</param>
    /// <param name="message">To be shown message to the user</param>
    protected void SendBusy(bool isBusy, string message)
    {
        // Only the busy flag and text vary. Messages sent from here always carry false and an
        // empty string for the last two arguments.
        Messenger.Send(new BusyMessage(isBusy, message, false, ""));
    }

    /// <summary>
    ///     Sends a message to set the view in a busy state
    /// </summary>
    /// <param name="isBusy">True, if the page shall be disabled</param>
    /// <param name="message">To be shown message to the user</param>
    protected async Task SendBusyIndicationAsync(bool isBusy, string message = "")
    {
        // Runs synchronously, like SendBusyAsync.
        SendBusyIndication(isBusy, message);
        await Task.CompletedTask;
    }

    /// <summary>
    ///     Sends a message to set the view in a busy state
    /// </summary>
    /// <param name="isBusy">True, if the page shall be disabled</param>
    /// <param name="message">To be shown message to the user</param>
    protected void SendBusyIndication(bool isBusy, string message)
    {
        Messenger.Send(new BusyIndicationMessage(isBusy, message));
    }

    #endregion

    #region Main Menu

    /// <summary>
    ///     Provides the menu for the current ViewModel
    /// </summary>
    public virtual List<MenuItemData> GetViewModelMenu()
    {
        // Returns a new empty list on every call, so callers may modify the result without
        // affecting other calls.
        return new List<MenuItemData>();
    }

    /// <summary>
    ///     This Command is executed when a Main Menu Command is expected by misconfiguration
    /// </summary>
    [RelayCommand]
    private void NotSet(MenuItemData menuItem)
    {
        // A null command parameter is ignored rather than traced.
        if (menuItem is not { } data) return;
        Trace.TraceWarning($"Main menu command '{data.DisplayValue}' was executed, but has no handler yet");
    }

    /// <summary>
    ///     Defines the target of the BaseViewModel
    /// </summary>
    protected static CommandArgs NavigationTarget<T>() where T : BaseViewModel
    {
        // The target type itself becomes the command parameter.
        return CommandArgs.WithCommandParameter(typeof(T));
    }

    /// <summary>
    ///     Is used as parameter for SwitchView if CommandInvoke scenario is used
    /// </summary>
    /// <param name="shortcut">Input shortcut value that is used to navigate to the viewmodel</param>
    protected static CommandArgs Shortcut(string shortcut)
    {
        return CommandArgs.WithShortcut(shortcut);
    }

    #endregion
}
