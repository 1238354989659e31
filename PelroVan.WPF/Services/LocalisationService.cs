/*
 * Holds the fixed set of UI localisations and maps a stored setting to one of them. The
 * "Localisation" setting is read from local storage, with English's enum description as the
 * default. It is matched against each entry key's enum description, and the stored culture, type
 * and identifier all come from that match. The default accessors always refer to English.
 */
using SiMon_Classes;
using PelroVan.WPF.Interfaces.Services;
using PelroVan.WPF.Models;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;

namespace PelroVan.WPF.Services
{
    public sealed class LocalisationService : ILocalisationService
    {
        #region Fields
        private readonly ILocalStorageService _LocalStorageService;
        #endregion

        #region CTOR
        public LocalisationService(ILocalStorageService localStorageService)
        {
            _LocalStorageService = localStorageService ?? throw new ArgumentNullException(nameof(localStorageService));
            // The table is built once per instance and is read-only afterwards, since the property
            // has no setter.
            AvailableLocalisations = CreateLocalisations();
        }
        #endregion

        #region Properties
        public Dictionary<LocalisationType, LocalisationHelper> AvailableLocalisations
        {
            get;
        }
        #endregion

        #region Private Functions
        private static Dictionary<LocalisationType, LocalisationHelper> CreateLocalisations()
        {
            return new Dictionary<LocalisationType, LocalisationHelper>()
            {
                {
                    LocalisationType.English, 
                    new LocalisationHelper("English", "en-US", LocalisationType.English, true)
                },
                {
                    LocalisationType.German, 
                    new LocalisationHelper("Deutsch/German", "de-DE", LocalisationType.German, false)
                }
            };
        }
        #endregion
        
        public LocalisationHelper? MatchLocalisationString(string key)
        {
            // Compares the key with each enum key's description, using exact, case-sensitive
            // equality. When nothing matches, FirstOrDefault gives a default pair whose Value is
            // null.
            return AvailableLocalisations.FirstOrDefault(x => string.Equals(x.Key.GetEnumDescription(), key)).Value;
        }

        public async Task<CultureInfo?> GetStoredCultureInfo()
        {
            return (await GetStoredLocalisationHelper()).CreateCultureInfo();
        }

        public async Task<LocalisationHelper?> GetStoredLocalisationHelper()
        {
            // When no setting is stored, English's own description is used, so the lookup below
            // matches the English entry.
            string? value = await _LocalStorageService.GetStoredStringSetting("Localisation",LocalisationType.English.GetEnumDescription());
            return MatchLocalisationString(value);
        }

        public async Task<LocalisationType> GetStoredLocalisationType()
        {
            return (await GetStoredLocalisationHelper()).LocalisationType;
        }

        public async Task<string?> GetStoredLocalisationIdentifier()
        {
            return (await GetStoredLocalisationHelper()).LocalisationIdentifier;
        }

        public CultureInfo GetDefaultCultureInfo()
        {
            return GetDefaultLocalisationHelper().CreateCultureInfo();
        }

        public LocalisationType GetDefaultLocalisation()
        {
            return LocalisationType.English;
        }

        public LocalisationHelper? GetDefaultLocalisationHelper()
        {
            // Indexes the table directly, so this depends on CreateLocalisations always including
            // English.
            return AvailableLocalisations[LocalisationType.English];
        }

        public string? GetDefaultLocalisationIdentifier()
        {
            return LocalisationType.English.GetEnumDescription();
        }
    }
}
