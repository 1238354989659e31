/*
 * Hosts the local host UI in a window that builds its own dependency injection container once it
 * has loaded. The constructor sets the culture before the XAML loads, applies rounded corners and
 * an optional icon, and stores the offline host parameter. The Loaded handler then builds the
 * service provider, resolves LocalHostViewModel as DataContext, and subscribes to show and status
 * messages on the messenger from Ioc.Default. The container registers the parameter's host
 * instance, startup settings and database settings as singletons next to the service
 * implementations. It also initialises the dialog service against this window before the provider
 * is returned.
 */
#region Using Directives

using System;
using System.Globalization;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Markup;
using System.Windows.Media;
using CommunityToolkit.Mvvm.DependencyInjection;
using CommunityToolkit.Mvvm.Messaging;
using CommunityToolkit.Mvvm.Messaging.Messages;
using MahApps.Metro.Controls;
using Microsoft.Extensions.DependencyInjection;

using SiMon_Classes;

using SiMon_Common.Interfaces.Services;
using SiMon_Common.Messages;
using SiMon_Common.Models;
using SiMon_Common.Services;
using SiMon_Host.Instance;
using SiMon_Languages;
using SiMon_Logging;
using PelroVan.WPF.Services;
using PelroVan.WPF.ViewModels;
using PelroVan.WPF.Extensions;

#endregion

namespace PelroVan.WPF.Windows;

/// <summary>
/// Interaction logic for LocalHostWindow.xaml
/// </summary>
public partial class LocalHostWindow : MetroWindow
{
    #region Fields

    /// <summary>
    /// Null until Window_Loaded has finished building the container.
    /// </summary>
    private IServiceProvider? _ServiceProvider;
    private readonly OfflineHostParameter _OfflineHostParameter;

    #endregion

    #region Constructor
    public LocalHostWindow(OfflineHostParameter offlineHostParameter, ImageSource? iconSource = null, CultureInfo? initCulture = null)
    {
        // Runs before InitializeComponent so the chosen culture is already in place when the XAML
        // is loaded.
        SetCulture(initCulture);
        InitializeComponent();
        this.SetRoundedCorners();
        
        if(iconSource != null)
        {
            this.Icon = iconSource;
            this.ShowIconOnTitleBar = false;
        }

        this.Loaded += Window_Loaded;
        this._OfflineHostParameter = offlineHostParameter;
    }

    /// <summary>
    /// async void, so DataContext stays empty until the container is built, and the message
    /// subscriptions start only after that.
    /// </summary>
    private async void Window_Loaded(object sender, RoutedEventArgs e)
    {
        _ServiceProvider = await BuildServiceCollection();

        LocalHostViewModel vm = _ServiceProvider.GetRequiredService<LocalHostViewModel>();

        DataContext = vm;

        vm.RegisterMessageHandler();

        // Taken from the application-wide Ioc.Default, not the IMessenger singleton registered in
        // this window's own container.
        IMessenger messenger = Ioc.Default.GetRequiredService<IMessenger>();
        messenger.Register<HostStatusChangeMessage>(this, HandleHostStatusChangedMessage);
        messenger.Register<ShowLocalHostWindowMessage>(this, HandleShowLocalHostWindowMessage);
    }

    /// <summary>
    /// Brings the window back when it was hidden or minimised.
    /// </summary>
    private void HandleShowLocalHostWindowMessage(object recipient, ShowLocalHostWindowMessage message)
    {
        Show();
        // Show alone leaves a minimised window minimised, so it is restored first and then
        // activated.
        if (WindowState == WindowState.Minimized) WindowState = WindowState.Normal;
        Activate();
    }

    private void HandleHostStatusChangedMessage(object recipient, HostStatusChangeMessage message)
    {
        
    }
    #endregion

    #region Util

    /// <summary>
    /// All registrations are singletons within the container built here, and each call builds a
    /// separate container.
    /// </summary>
    private async Task<IServiceProvider> BuildServiceCollection()
    {
        var services = new ServiceCollection();

        services.AddSingleton<IMessenger, WeakReferenceMessenger>();
        services.AddSingleton<ICredentialHandler, WindowsCredentialHandler>();
        services.AddSingleton<ICredentialService, DefaultCredentialService>();
        services.AddSingleton<ILocalStorageService, DefaultLocalStorageService>();
        services.AddSingleton<ISimonDialogService, MetroDialogService>();
        services.AddSingleton<IDispatcherService, WindowsDispatcherService>();

        // The three parameter objects are registered under their declared types, so the container
        // can supply them to any service that asks for those types.
        services.AddSingleton(_OfflineHostParameter.HostInstance);
        services.AddSingleton(_OfflineHostParameter.StartupSettings);
        services.AddSingleton(_OfflineHostParameter.DatabaseSettings);

        services.AddSingleton<LocalHostViewModel>();

        ServiceProvider serviceProvider = services.BuildServiceProvider();

        // Cast to the concrete class to reach Init; it throws if ISimonDialogService is registered
        // with another implementation.
        MetroDialogService dialogService = (MetroDialogService)serviceProvider.GetRequiredService<ISimonDialogService>();

        // Awaited before the provider is returned, so dialogs are bound to this window before the
        // view model is resolved.
        await dialogService.Init(this, createDialogHandler: true);

        return serviceProvider;
    }

    private void SetCulture(CultureInfo? initCulture)
    {
        // Falls back to the current thread culture when no culture is passed.
        CultureInfo culture = initCulture ?? CultureInfo.CurrentCulture;

        ILocalisationService.SetThreadCulture(culture);
        // Language sets the culture WPF uses when formatting bound values in this window, while
        // Resources.Culture selects the localised strings.
        Language = XmlLanguage.GetLanguage(culture.Name);
        SiMon_Languages.Resources.Culture = culture;
    }
    #endregion


    #region Closing
    private void Window_Closed(object sender, System.EventArgs e)
    {

    }
    #endregion
}
