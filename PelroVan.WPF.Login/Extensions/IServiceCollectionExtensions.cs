/*
 * Registers the login module's services, view models and views in a Microsoft DI collection. One
 * AddBasicServices overload takes instances the caller has already built. The other builds the
 * logger, crypto, credential, storage, messenger, dialog and host-login services from
 * ServiceSettings and configuration. Both register LoginService by type and always register an
 * IConfiguration, using an empty in-memory one when none is given. AddViewModels and
 * AddViewContainers are independent of each other and only add registrations.
 */
using CommunityToolkit.Mvvm.Messaging;
using CryptoLib;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using SiMon_Classes;
using SiMon_Common.Interfaces.Facade;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Utility;
using PelroVan.WPF.Login.Models;
using SiMon_Common.Services;
using PelroVan.WPF.Services;
using SiMon_Logging;

#nullable enable
namespace PelroVan.WPF.Login.Extensions;
static class IServiceCollectionExtensions
{
    /// <summary>
    /// Registers instances the caller has already built, then ILoginService and LoginOptions as the
    /// other overload does.
    /// </summary>
    public static IServiceCollection AddBasicServices(this IServiceCollection collection, ILoginControlServices preconfiguredServices, LoginOptions? options = null, IConfiguration? configuration = null)
    {
        var loggingService = preconfiguredServices.LoggingService;
        var cryptoService = preconfiguredServices.CryptoService;
        var dialogService = preconfiguredServices.DialogService;
        // The messenger is not a member of the supplied services. It comes from the dialog service
        // cast to IBasicDialogService, and that cast throws InvalidCastException if the dialog
        // service does not implement it.
        var messengerService = ((IBasicDialogService)dialogService).GetMessenger();
        var hostLoginService = preconfiguredServices.HostLoginService;
        var credentialService = preconfiguredServices.CredentialService;
        var localStorageService = preconfiguredServices.LocalStorageService;
        var localisationService = preconfiguredServices.LocalisationService;
        var timeService = preconfiguredServices.TimeService;

        collection.AddSingleton<ILogger>(loggingService);
        collection.AddSingleton<ICryptoService>(cryptoService);
        collection.AddSingleton<ISimonDialogService>(dialogService);
        collection.AddSingleton<IHostLoginService>(hostLoginService);
        collection.AddSingleton<ICredentialService>(credentialService);
        collection.AddSingleton<ILocalStorageService>(localStorageService);
        collection.AddSingleton<IMessenger>(messengerService);
        collection.AddSingleton<ILocalisationService>(localisationService);
        collection.AddSingleton<ITimeService>(timeService);
        // When options is null, this method adds no LoginOptions registration.
        if (options != null) collection.AddSingleton<LoginOptions>(options);
        // LoginService is registered by type rather than as an instance, so the container
        // constructs one instance the first time it is resolved.
        collection.AddSingleton<Interfaces.ILoginService, Services.LoginService>();

        // Defaulting here means an IConfiguration is registered even when the caller passes none.
        if (configuration == null) configuration = MemoryConfiguration.EmptyConfiguration();
        // The generic argument is inferred from the static type, so this registers the instance as
        // IConfiguration.
        collection.AddSingleton(configuration);
        return collection;
    }

    public static IServiceCollection AddBasicServices(this IServiceCollection collection, ServiceSettings settings, LoginOptions? options = null, IConfiguration? configuration = null)
    {
        //Create a services manually, so the developer does not have to deal with this.
        ILogger loggingService = new DefaultLoggerService(new clsMainLogger(true, true, settings.LoggingSystemName));
        // The crypt is keyed with the AES password and salt constants held on clsCacheBase.
        ICrypt simonCrypt = new CryptWithSalt(clsCacheBase.AES_Pass, clsCacheBase.AES_Salt);
        ICryptoService cryptoService = new DefaultCryptoService(simonCrypt);

        // Credential handler, credential service and local storage service are built as a chain,
        // each wrapping the previous one.
        ICredentialHandler credentialStorage = new WindowsCredentialHandler();
        ICredentialService credentialService = new DefaultCredentialService(credentialStorage);
        ILocalStorageService localStorageService = new DefaultLocalStorageService(credentialService);

        // This one messenger instance goes to the dialog service and is also registered as
        // IMessenger, so resolvers and the dialog service share it.
        IMessenger messengerService = new StrongReferenceMessenger();

        // The dialog is owned by settings.Owner and is created with its dialog guard enabled.
        ISimonDialogService dialogService = new MetroDialogService(localStorageService, messengerService, settings.Owner, allowDialogGuard: true);
        // The router comes from the configuration (router-ip, router-port).
        if (configuration == null) configuration = MemoryConfiguration.EmptyConfiguration();
        // If the keys are missing, for example with the empty default configuration, the host is
        // "router.example" and the port is 80. The third argument is fixed at 80 whatever the
        // configuration says.
        IHostLoginService hostLoginService = new DefaultHostLoginService(configuration.GetValue("router-ip", "router.example"), configuration.GetValue("router-port", 80), 80);

        if (options != null) collection.AddSingleton<LoginOptions>(options);
        collection.AddSingleton<ILogger>(loggingService);
        collection.AddSingleton<ICryptoService>(cryptoService);
        collection.AddSingleton<ISimonDialogService>(dialogService);
        collection.AddSingleton<IHostLoginService>(hostLoginService);
        collection.AddSingleton<ICredentialService>(credentialService);
        collection.AddSingleton<ILocalStorageService>(localStorageService);
        // Unlike the other overload, localisation and time services are built by the container
        // here rather than supplied by the caller.
        collection.AddSingleton<ILocalisationService, LocalisationService>();
        collection.AddSingleton<ITimeService, TimeService>();
        collection.AddSingleton<Interfaces.ILoginService, Services.LoginService>();
        // Two IConfiguration registrations remain in the collection. A single resolve returns the
        // one added last, while IEnumerable<IConfiguration> returns both.
        collection.AddSingleton<IConfiguration>(MemoryConfiguration.EmptyConfiguration());
        collection.AddSingleton<IMessenger>(messengerService);
        if (configuration == null) configuration = MemoryConfiguration.EmptyConfiguration();
        collection.AddSingleton(configuration);
        return collection;
    }

    /// <summary>
    /// View models are singletons, so their state lasts across view switches for the life of the
    /// provider.
    /// </summary>
    public static IServiceCollection AddViewModels(this IServiceCollection collection)
    {
        collection.AddSingleton<ViewModels.LoginViewModel>();
        collection.AddSingleton<ViewModels.FindConnectionsViewModel>();
        collection.AddSingleton <ViewModels.StoredLoginsViewModel>();
        collection.AddSingleton <ViewModels.LoginSettingsViewModel>();

        collection.AddSingleton <ViewModels.InfoViewModel>();
        return collection;
    }

    public static IServiceCollection AddViewContainers(this IServiceCollection collection)
    {
        // The content host and menu view are singletons, unlike the switched content views below.
        collection.AddSingleton<Views.ContentView>();
        collection.AddSingleton<Views.LoginMenuView>();
        //Scoped services, since the content is switched in the content window
        collection.AddScoped<Views.StoredLoginsView>();
        // Each scope created from the provider gets its own instance of these views.
        collection.AddScoped<Views.FindConnectionsView>();
        collection.AddScoped <Views.LoginView>();
        collection.AddScoped <Views.LoginSettingsView>();

        collection.AddScoped <Views.InfoView>();
        return collection;
    }
}
