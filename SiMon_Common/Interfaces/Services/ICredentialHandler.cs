using SiMon_Classes;
using System.Collections.Generic;

namespace SiMon_Common.Interfaces.Services
{
    /// <summary>
    /// Stores credentials in platform specific secure location. Or, failing that, at least in some semblance of a safe location.
    /// </summary>
    public interface ICredentialHandler
    {
        bool TryReadCredential(string id, out string? password);
        void WriteCredential(string id, string username, string password);
        bool DeleteCredential(string id);
        List<string> GetCredentialIDs();
    }
}
