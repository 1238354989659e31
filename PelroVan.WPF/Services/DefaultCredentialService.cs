/*
 * Stores, reads and deletes a profile's password in a credential store, keyed by an application ID
 * formed from AppIDFormat and a hash of the profile. Each write and each profile delete covers two
 * IDs, one from the advanced hash and one from the simple (legacy) hash. A read tries the advanced
 * ID first, then falls back to the legacy ID. When the fallback hits, the password is written
 * again under both IDs.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using SiMon_Classes;
using PelroVan.WPF.Interfaces;
using PelroVan.WPF.Interfaces.Services;
using System;
using System.Diagnostics;
using System.Linq;

namespace PelroVan.WPF.Services
{
    public class DefaultCredentialService : ICredentialService
    {
        #region Constants

        /// <summary>
        /// The prefix of this format is also what the parameterless RemoveStoredCredentials matches
        /// on, so the two must stay in step.
        /// </summary>
        public const string AppIDFormat = "SiMonEnv//{0}";

        #endregion

        #region Fields

        private readonly ICredentialHandler _CredentialHandler;

        #endregion

        #region CTOR

        public DefaultCredentialService(ICredentialHandler credentialHandler)
        {
            _CredentialHandler = credentialHandler;
        }

        #endregion

        #region Write Credentials

        /// <summary>
        /// Writes the same password under both hash IDs, so a lookup by either hash finds it. The
        /// hash itself is passed along with the ID.
        /// </summary>
        public void WriteCredentials(clsUserProfile profile, string password)
        {
            string hash = profile.GetAdvancedHash();
            string applicationID = string.Format(AppIDFormat, hash);
            string hashLegacy = profile.GetSimpleHash();
            string applicationIDLegacy = string.Format(AppIDFormat, hashLegacy);

            _CredentialHandler.WriteCredential(applicationID, hash, password);
            _CredentialHandler.WriteCredential(applicationIDLegacy, hashLegacy, password);
        }
        #endregion

        #region Read Credentials

        /// <summary>
        /// On success, password holds the stored value; when neither ID is found, password is null
        /// and the result is false.
        /// </summary>
        public bool TryReadCredentials(clsUserProfile profile, out string password)
        {
            string hash = profile.GetAdvancedHash();
            string applicationID = string.Format(AppIDFormat, hash);
            bool credentialFound = _CredentialHandler.TryReadCredential(applicationID, out password);
            if (credentialFound)
            {
                return true;
            }

            string hashLegacy = profile.GetSimpleHash();
            string applicationIDLegacy = string.Format(AppIDFormat, hashLegacy);
            credentialFound = _CredentialHandler.TryReadCredential(applicationIDLegacy, out password);
            if (credentialFound)
            {
                // A legacy hit rewrites both entries, so later reads succeed on the first,
                // advanced lookup.
                Trace.WriteLine("Migrating the profile password to the new hash");
                WriteCredentials(profile, password);
                return true;
            }

            password = null;
            return false;
        }

        /// <summary>
        /// Returns null when no credential is stored for the profile.
        /// </summary>
        public string ReadCredentials(clsUserProfile profile)
        {
            TryReadCredentials(profile, out string password);
            return password;
        }
        #endregion

        #region Delete Credentials

        public void RemoveStoredCredentials(clsUserProfile profile)
        {
            string hash = profile.GetAdvancedHash();
            string applicationID = string.Format(AppIDFormat, hash);
            string hashLegacy = profile.GetSimpleHash();
            string applicationIDLegacy = string.Format(AppIDFormat, hashLegacy);

            _CredentialHandler.DeleteCredential(applicationID);
            _CredentialHandler.DeleteCredential(applicationIDLegacy);
        }

        public void RemoveStoredCredentials()
        {
            // The matching IDs are materialised before deleting, so the deletes never run while
            // the store's ID list is being enumerated. This removes every SiMonEnv entry, not just
            // one profile's.
            var simonCredentialIDs = _CredentialHandler.GetCredentialIDs().Where(name => name.StartsWith("SiMonEnv//")).ToList();
            foreach(var simonCredentialID in simonCredentialIDs)
            {
                _CredentialHandler.DeleteCredential(simonCredentialID);
            }
        }
        #endregion
    }
}
