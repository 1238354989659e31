/*
 * Bundles the eight services the login control needs into one object, so they can be passed as a
 * single constructor argument. Each one is set once in the constructor and exposed through a
 * get-only property.
 */
using SiMon_Classes;
using PelroVan.WPF.Interfaces.Facade;
using PelroVan.WPF.Interfaces.Services;

namespace PelroVan.WPF.Services
{
    public class LoginControlServices : ILoginControlServices
    {
        #region CTOR

        /// <summary>
        /// The arguments are stored as given, without null checks, so a null service shows up only
        /// when a caller uses that property.
        /// </summary>
        public LoginControlServices(ILocalStorageService localStorageService, ILocalisationService localisationService, ICredentialService credentialService, IHostLoginService hostLoginService, IDialogService dialogService, ILogger loggingService, ICryptoService cryptoService, ITimeService timeService)
        {
            LocalStorageService = localStorageService;
            LocalisationService = localisationService;
            CredentialService = credentialService;
            HostLoginService = hostLoginService;
            DialogService = dialogService;
            LoggingService = loggingService;
            CryptoService = cryptoService;
            TimeService = timeService;
        }

        #endregion

        public ILocalStorageService LocalStorageService
        {
            get;
        }

        public ICredentialService CredentialService
        {
            get;
        }

        public IHostLoginService HostLoginService
        {
            get;
        }

        public IDialogService DialogService
        {
            get;
        }

        public ILogger LoggingService
        {
            get;
        }

        public ICryptoService CryptoService
        {
            get;
        }

        public ILocalisationService LocalisationService
        {
            get;
        }

        public ITimeService TimeService
        {
            get;
        }
    }
}
