/*
 * Stores a profile's password in the credential handler under two IDs, one per profile hash, and
 * reads it back preferring the advanced hash. A password found only under the simple hash is
 * rewritten under both IDs during the read. Removal deletes either one profile's two IDs or every
 * ID with the shared prefix.
 */
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;

namespace SiMon_Common.Services
{
    public class DefaultCredentialService : ICredentialService
    {
        /// <summary>
        /// The hash fills the placeholder, so a profile's IDs have the form SiMonEnv//hash. The
        /// parameterless RemoveStoredCredentials matches the literal text before the placeholder
        /// and must change along with this format.
        /// </summary>
        public const string AppIDFormat = "SiMonEnv//{0}";

        private readonly ICredentialHandler _CredentialHandler;

        public DefaultCredentialService(ICredentialHandler credentialHandler)
        {
            _CredentialHandler = credentialHandler;
        }

        public void WriteCredentials(clsUserProfile profile, string password)
        {
            string advanced_hash = profile.GetAdvancedHash();
            string advanced_appid = string.Format(AppIDFormat, advanced_hash);

            string simple_hash = profile.GetSimpleHash();
            string simple_appid = string.Format(AppIDFormat, simple_hash);

            _CredentialHandler.WriteCredential(advanced_appid, advanced_hash, password);
            _CredentialHandler.WriteCredential(simple_appid, simple_hash, password);
        }

        public bool TryReadCredentials(
            clsUserProfile profile,
            [NotNullWhen(true)] out string? password)
        {
            string advanced_hash = profile.GetAdvancedHash();
            string advanced_appid = string.Format(AppIDFormat, advanced_hash);

            if (_CredentialHandler.TryReadCredential(advanced_appid, out password))
            {
                return true;
            }

            // migrate from the old profiles
            string simple_hash = profile.GetSimpleHash();
            string simple_appid = string.Format(AppIDFormat, simple_hash);

            // On a fallback hit, WriteCredentials stores the password under both IDs, so the next
            // read finds it under the advanced ID.
            if (_CredentialHandler.TryReadCredential(simple_appid, out password))
            {
                Trace.TraceInformation("Migrating the profile password to the new hash");
                WriteCredentials(profile, password);
                return true;
            }

            password = null;
            return false;
        }

        /// <summary>
        /// Returns null when neither ID has a stored password.
        /// </summary>
        public string? ReadCredentials(clsUserProfile profile)
        {
            TryReadCredentials(profile, out var password);
            return password;
        }

        public void RemoveStoredCredentials(clsUserProfile profile)
        {
            string advanced_hash = profile.GetAdvancedHash();
            string advanced_appid = string.Format(AppIDFormat, advanced_hash);

            string simple_hash = profile.GetSimpleHash();
            string simple_appid = string.Format(AppIDFormat, simple_hash);

            _CredentialHandler.DeleteCredential(advanced_appid);
            _CredentialHandler.DeleteCredential(simple_appid);
        }

        public void RemoveStoredCredentials()
        {
            var credIds = _CredentialHandler.GetCredentialIDs().Where(name => name.StartsWith("SiMonEnv//")).ToList();

            foreach (var credId in credIds)
            {
                _CredentialHandler.DeleteCredential(credId);
            }
        }
    }
}
