using SiMon_Classes;
using System.Diagnostics.CodeAnalysis;

namespace SiMon_Common.Interfaces.Services;

/// <summary>
/// Service for reading and storing credentials for host profile
/// </summary>
public interface ICredentialService
{
    void WriteCredentials(clsUserProfile profile, string password);
    bool TryReadCredentials(clsUserProfile profile, [NotNullWhen(true)] out string? password);
    /// <summary>
    /// Attempts to return stored credentials, null when none are stored.
    /// </summary>
    string? ReadCredentials(clsUserProfile profile);
    void RemoveStoredCredentials(clsUserProfile profile);
    void RemoveStoredCredentials();
}
