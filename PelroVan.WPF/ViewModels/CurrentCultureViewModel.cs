using System.Globalization;
using CommunityToolkit.Mvvm.ComponentModel;
using SiMon_Classes;

namespace PelroVan.WPF.ViewModels
{
    /// <summary>
    /// Das ViewModel zur Darstellung der aktuellen Kultur
    /// </summary>
    public class CurrentCultureViewModel : ObservableObject, ICleanUp
    {
        private string _UIThreadCultureIdentifier = "";
        private string _CultureIdentifier = "";

        /// <inheritdoc />
        public CurrentCultureViewModel()
        {
            // Both cultures are read once at construction; later culture changes on the thread are
            // not reflected.
            var currentCulture = CultureInfo.CurrentCulture;
            var currentUICulture = CultureInfo.CurrentUICulture;
            // Name is the culture tag, for example "de-DE"; the invariant culture gives an empty
            // string.
            CultureIdentifier = currentCulture.Name;
            UIThreadCultureIdentifier = currentUICulture.Name;
        }

        /// <summary>
        /// Die aktuelle Kultur des UI Threads
        /// </summary>
        public string UIThreadCultureIdentifier
        {
            get => _UIThreadCultureIdentifier;
            set => SetProperty(ref _UIThreadCultureIdentifier, value);
        }

        /// <summary>
        /// Die aktuelle Kultur des Threads
        /// </summary>
        public string CultureIdentifier
        {
            get => _CultureIdentifier;
            set => SetProperty(ref _CultureIdentifier, value);
        }

        /// <inheritdoc />
        public void CleanUp()
        {
        }
    }
}
