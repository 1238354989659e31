using SiMon_Classes;
using System;

namespace SiMon_Common.Interfaces.Services
{
    /// <summary>
    /// Service for reading and storing credentials for host profile
    /// </summary>
    public interface ICredentialService
    {
        void WriteCredentials(clsUserProfile profile, string password);
        bool TryReadCredentials(clsUserProfile profile, out string? password);
        /// <summary>
        /// Attempts to return stored credentials
        /// </summary>
        /// <param name="profile"></param>
        /// <returns></returns>
        /// <exception cref="ArgumentNullException"></exception>
        string ReadCredentials(clsUserProfile profile);
        void RemoveStoredCredentials(clsUserProfile profile);
        void RemoveStoredCredentials();
    }
}
