#nullable enable
using SiMon_Classes;
using PelroVan.WPF.Interfaces.Services;

namespace PelroVan.WPF.Interfaces.Facade
{
    /// <summary>
    /// Bundles every service the login control needs, so they are passed in as one dependency.
    /// </summary>
    public interface ILoginControlServices
    {
        ILocalStorageService LocalStorageService { get; }

        ICredentialService CredentialService { get; }

        IHostLoginService HostLoginService { get; }

        IDialogService DialogService { get; }

        ILogger LoggingService { get; }
        
        ICryptoService CryptoService { get; }
        ILocalisationService LocalisationService { get; }
        ITimeService TimeService { get; }
    }
}
