using SiMon_Classes;
using PelroVan.WPF.Models;
using System.Collections.Generic;
using System.Globalization;
using System.Threading;
using System.Threading.Tasks;

namespace PelroVan.WPF.Interfaces.Services;

/// <summary>
/// The static SetThreadCulture methods are called through the interface name, not through an
/// instance.
/// </summary>
public interface ILocalisationService
{
    /// <summary>
    /// If you need to access the LocalisationHelpers directly
    /// </summary>
    public Dictionary<LocalisationType, LocalisationHelper> AvailableLocalisations { get; }

    /// <summary>
    /// Lets us translate a localisation key to a LocalisationHelper
    /// </summary>
    LocalisationHelper MatchLocalisationString(string key);

    /// <summary>
    /// Get the stored CultureInfo.
    /// </summary>
    Task<CultureInfo> GetStoredCultureInfo();

    /// <summary>
    /// Get the stored LocalisationHelper.
    /// </summary>
    Task<LocalisationHelper> GetStoredLocalisationHelper();

    /// <summary>
    /// Get the stored localisation type.
    /// </summary>
    Task<LocalisationType> GetStoredLocalisationType();

    /// <summary>
    /// Gets the stored localisation identifier.
    /// </summary>
    Task<string?> GetStoredLocalisationIdentifier();

    /// <summary>
    /// The default culture info.
    /// </summary>
    CultureInfo GetDefaultCultureInfo();

    /// <summary>
    /// The default localisation type.
    /// </summary>
    LocalisationType GetDefaultLocalisation();

    /// <summary>
    /// The default LocalisationHelper.
    /// </summary>
    LocalisationHelper GetDefaultLocalisationHelper();

    /// <summary>
    /// Gets the default localisation identifier.
    /// </summary>
    string GetDefaultLocalisationIdentifier();

    /// <summary>
    /// Sets the current thread's CultureInfo to the one provided from a LocalisationHelper.
    /// </summary>
    public static void SetThreadCulture(LocalisationHelper helper)
    {
        // The culture is built once, so all four settings share one instance.
        CultureInfo ci = helper.CreateCultureInfo();
        // The defaults reach threads that have no culture of their own, thread-pool work included.
        // The current thread is also set directly, so it changes even if its culture was set
        // explicitly before.
        CultureInfo.DefaultThreadCurrentCulture = ci;
        CultureInfo.DefaultThreadCurrentUICulture = ci;
        Thread.CurrentThread.CurrentCulture = ci;
        Thread.CurrentThread.CurrentUICulture = ci;
    }

    /// <summary>
    /// Sets the current thread's CultureInfo to the one provided.
    /// </summary>
    public static void SetThreadCulture(CultureInfo ci)
    {
        // Same four assignments as the helper overload. If one overload changes, change the other
        // to match.
        CultureInfo.DefaultThreadCurrentCulture = ci;
        CultureInfo.DefaultThreadCurrentUICulture = ci;
        Thread.CurrentThread.CurrentCulture = ci;
        Thread.CurrentThread.CurrentUICulture = ci;
    }
}
