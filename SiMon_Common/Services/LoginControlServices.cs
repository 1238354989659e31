/*
 * Groups the eight services that login screens need into one object, so they can be passed as a
 * single dependency. Each constructor argument is stored unchecked in a read-only property and
 * never replaced, so consumers get exactly the instances the caller supplied, including null.
 */
using SiMon_Classes;
using SiMon_Common.Interfaces.Facade;
using SiMon_Common.Interfaces.Services;

namespace SiMon_Common.Services;

public class LoginControlServices : ILoginControlServices
{
    public LoginControlServices(ILocalStorageService localStorageService, ILocalisationService localisationService,
        ICredentialService credentialService, IHostLoginService hostLoginService,
        ISimonDialogService dialogService, ILogger loggingService, ICryptoService cryptoService, ITimeService timeService)
    {
        // Parameter order differs from property order; match by name when adding a service.
        LocalStorageService = localStorageService;
        LocalisationService = localisationService;
        CredentialService = credentialService;
        HostLoginService = hostLoginService;
        DialogService = dialogService;
        LoggingService = loggingService;
        CryptoService = cryptoService;
        TimeService = timeService;
    }

    public ILocalStorageService LocalStorageService { get; }
    public ICredentialService CredentialService { get; }
    public IHostLoginService HostLoginService { get; }
    public ISimonDialogService DialogService { get; }
    public ILogger LoggingService { get; }
    public ICryptoService CryptoService { get; }
    public ILocalisationService LocalisationService { get; }
    public ITimeService TimeService { get; }
}
