using SiMon_Common.Models;

namespace SiMon_Common.Interfaces.Services;

/// <summary>
/// Reads a startup string that names a stored profile, either by its display name or as
/// login@host[:port]/type.
/// </summary>
public interface IProfileStringService
{
    bool IsSimpleMatch(string profileString);
    bool IsExtendedMatch(string profileString);
    ProfileParams? GetExtendedMatch(string profileString);
}
