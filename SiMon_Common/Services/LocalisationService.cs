/*
 * Maps language choices to LocalisationHelper entries and reads the user's choice from local
 * storage. The two-entry table is built once in the constructor. Stored lookups read the
 * "Localisation" setting and match it against each enum value's description, while the default
 * methods answer English without touching storage.
 */
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Models;
using System.Globalization;

namespace SiMon_Common.Services;

public sealed class LocalisationService : ILocalisationService
{
    private readonly ILocalStorageService _LocalStorageService;

    public LocalisationService(ILocalStorageService localStorageService)
    {
        _LocalStorageService = localStorageService ?? throw new ArgumentNullException(nameof(localStorageService));

        // Built before any lookup can run, as every match and default read uses this table.
        AvailableLocalisations = CreateLocalisations();
    }

    public Dictionary<LocalisationType, LocalisationHelper> AvailableLocalisations { get; }

    private static Dictionary<LocalisationType, LocalisationHelper> CreateLocalisations()
    {
        return new Dictionary<LocalisationType, LocalisationHelper>
        {
            {LocalisationType.English, new LocalisationHelper("English", "en-US", LocalisationType.English, true)},
            {LocalisationType.German, new LocalisationHelper("Deutsch/German", "de-DE", LocalisationType.German, false)}
        };
    }

    public LocalisationHelper MatchLocalisationString(string key)
    {
        // Compares the key with each LocalisationType's description, case-sensitively via
        // string.Equals; with no match FirstOrDefault yields a default pair, so Value is the
        // default of its type.
        return AvailableLocalisations
            .FirstOrDefault(x => string.Equals(x.Key.GetEnumDescription(), key))
            .Value;
    }

    public async Task<CultureInfo> GetStoredCultureInfo()
    {
        var helper = await GetStoredLocalisationHelper();

        return helper.CreateCultureInfo();
    }

    public async Task<LocalisationHelper> GetStoredLocalisationHelper()
    {
        // When nothing is stored, English's description is the fallback, which matches the English
        // entry.
        var localisation = await _LocalStorageService.GetStoredStringSetting("Localisation",
            LocalisationType.English.GetEnumDescription());

        return MatchLocalisationString(localisation);
    }

    public async Task<LocalisationType> GetStoredLocalisationType()
    {
        var helper = await GetStoredLocalisationHelper();

        return helper.LocalisationType;
    }

    public async Task<string> GetStoredLocalisationIdentifier()
    {
        var helper = await GetStoredLocalisationHelper();

        return helper.LocalisationIdentifier;
    }

    public CultureInfo GetDefaultCultureInfo()
    {
        var localisation = GetDefaultLocalisationHelper();
        return localisation.CreateCultureInfo();
    }

    public LocalisationType GetDefaultLocalisation()
    {
        return LocalisationType.English;
    }

    public LocalisationHelper GetDefaultLocalisationHelper()
    {
        // The English key is always present, since CreateLocalisations adds it.
        return AvailableLocalisations[LocalisationType.English];
    }

    public string GetDefaultLocalisationIdentifier()
    {
        return LocalisationType.English.GetEnumDescription();
    }
}
