/*
 * Contract for localisation lookups. Members return the stored and default culture, localisation
 * type, helper and identifier, and resolve a helper from a string key. The static SetThreadCulture
 * overloads apply one culture as both the formatting culture and the UI culture.
 */
using SiMon_Classes;
using SiMon_Common.Models;
using System.Collections.Generic;
using System.Globalization;
using System.Threading;
using System.Threading.Tasks;

namespace SiMon_Common.Interfaces.Services
{
	public interface ILocalisationService
	{
		Dictionary<LocalisationType, LocalisationHelper> AvailableLocalisations { get; }

		LocalisationHelper MatchLocalisationString(string key);
		Task<CultureInfo> GetStoredCultureInfo();
		Task<LocalisationHelper> GetStoredLocalisationHelper();
		Task<LocalisationType> GetStoredLocalisationType();
		Task<string> GetStoredLocalisationIdentifier();

		CultureInfo GetDefaultCultureInfo();
		LocalisationType GetDefaultLocalisation();
		LocalisationHelper GetDefaultLocalisationHelper();
		string GetDefaultLocalisationIdentifier();

		/// <summary>
		/// Builds the CultureInfo from the helper, then applies it exactly as the CultureInfo
		/// overload does.
		/// </summary>
		public static void SetThreadCulture(LocalisationHelper helper)
		{
			CultureInfo ci = helper.CreateCultureInfo();
			// The Default properties cover threads that have not set their own culture, so the
			// current thread is also assigned directly below.
			CultureInfo.DefaultThreadCurrentCulture = ci;
			CultureInfo.DefaultThreadCurrentUICulture = ci;
			Thread.CurrentThread.CurrentCulture = ci;
			Thread.CurrentThread.CurrentUICulture = ci;
		}

		public static void SetThreadCulture(CultureInfo ci)
		{
			CultureInfo.DefaultThreadCurrentCulture = ci;
			CultureInfo.DefaultThreadCurrentUICulture = ci;
			Thread.CurrentThread.CurrentCulture = ci;
			Thread.CurrentThread.CurrentUICulture = ci;
		}
	}
}
