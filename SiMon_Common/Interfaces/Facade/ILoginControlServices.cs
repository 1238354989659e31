/*
 * Groups the eight services a login control uses into one object: local storage, credentials, host
 * login, dialogs, logging, crypto, localisation and time.
 */
#nullable enable
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;

namespace SiMon_Common.Interfaces.Facade
{
    public interface ILoginControlServices
    {
        ILocalStorageService LocalStorageService { get; }

        ICredentialService CredentialService { get; }

        IHostLoginService HostLoginService { get; }

        ISimonDialogService DialogService { get; }

        ILogger LoggingService { get; }
        
        ICryptoService CryptoService { get; }
        ILocalisationService LocalisationService { get; }
        ITimeService TimeService { get; }
    }
}
