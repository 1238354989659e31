/*
 * Checks that SiMon_Common's LocalisationService turns the language read from a faked
 * ILocalStorageService into a culture, and that setting that culture switches the strings
 * SiMon_Languages' Resources returns. Because this changes process-wide culture, the test class is
 * in a collection that xUnit runs with parallelism turned off, and it puts back all four culture
 * properties afterwards.
 */
using System.Globalization;
using System.Threading.Tasks;
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Services;
using SiMon_Languages;
using Xunit;

namespace CSharpTests
{
    /// <summary>
    /// Tests that change the process-wide culture run alone.
    /// </summary>
    [CollectionDefinition(nameof(CultureChangingTests), DisableParallelization = true)]
    public class CultureChangingTests
    {
    }

    /// <summary>
    /// SiMon_Common's LocalisationService reads the stored language and switches the culture that the SiMon_Languages
    /// strings follow.
    /// </summary>
    [Collection(nameof(CultureChangingTests))]
    public class LocalisationTests
    {
        /// <summary>
        /// The fake answers GetStoredStringSetting with the given language, or with the call's
        /// second argument when that language is null, so a null here yields whatever the service
        /// passes as that argument.
        /// </summary>
        private static LocalisationService ServiceWithStoredLanguage(string stored)
        {
            var (storage, fake) = Fake.Of<ILocalStorageService>();
            fake.On(nameof(ILocalStorageService.GetStoredStringSetting), args => Task.FromResult(stored ?? (string)args[1]));
            return new LocalisationService(storage);
        }

        [Fact]
        public async Task StoredLanguageSwitchesTheResourceStrings()
        {
            // Current and default cultures are saved so the finally block restores them for later
            // tests, even after a failed assertion.
            var culture = CultureInfo.CurrentCulture;
            var uiCulture = CultureInfo.CurrentUICulture;
            var defaultCulture = CultureInfo.DefaultThreadCurrentCulture;
            var defaultUiCulture = CultureInfo.DefaultThreadCurrentUICulture;
            try
            {
                var german = await ServiceWithStoredLanguage("de-DE").GetStoredLocalisationHelper();
                // The helper from GetStoredLocalisationHelper and the culture from
                // GetStoredCultureInfo are both accepted by SetThreadCulture, and each switch is
                // seen at once in Resources.load_cache.
                ILocalisationService.SetThreadCulture(german);
                Assert.Equal("Cache wird geladen...", Resources.load_cache);

                ILocalisationService.SetThreadCulture(await ServiceWithStoredLanguage("en-US").GetStoredCultureInfo());
                Assert.Equal("Loading cache...", Resources.load_cache);
            }
            finally
            {
                CultureInfo.CurrentCulture = culture;
                CultureInfo.CurrentUICulture = uiCulture;
                CultureInfo.DefaultThreadCurrentCulture = defaultCulture;
                CultureInfo.DefaultThreadCurrentUICulture = defaultUiCulture;
            }
        }

        [Fact]
        public async Task NothingStoredMeansEnglishAndAnUnknownLanguageMatchesNone()
        {
            // With nothing stored the service's own fallback comes back and gives English, while
            // "fr-FR" gives no helper at all.
            Assert.Equal(LocalisationType.English, await ServiceWithStoredLanguage(null).GetStoredLocalisationType());
            Assert.Null(await ServiceWithStoredLanguage("fr-FR").GetStoredLocalisationHelper());
        }
    }
}
