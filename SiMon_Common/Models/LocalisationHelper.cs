using SiMon_Classes;
using System.Globalization;

namespace SiMon_Common.Models;

/// <summary>
/// One language the client offers: its display name, its culture code (e.g. "en-US") and whether
/// it is the default.
/// </summary>
public class LocalisationHelper(string displayName, string localisationIdentifier, LocalisationType localisationType, bool isDefault)
{
    public string DisplayName { get; } = displayName;
    public string LocalisationIdentifier { get; } = localisationIdentifier;
    public LocalisationType LocalisationType { get; } = localisationType;
    public bool IsDefault { get; } = isDefault;

    public CultureInfo CreateCultureInfo() => new(LocalisationIdentifier);

    public override string ToString() => DisplayName;
}
