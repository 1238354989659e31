/*
 * Maps credential operations onto the Windows Credential Manager, with the id passed in used as
 * the credential's application name throughout.
 */
using SiMon_Common.Interfaces.Services;
using Meziantou.Framework.Win32;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;

namespace PelroVan.WPF.Services;

public class WindowsCredentialHandler : ICredentialHandler
{
    public bool DeleteCredential(string id)
    {
        try
        {
            // Any failure, such as an id that does not exist, is traced and turned into false.
            CredentialManager.DeleteCredential(id);
            return true;
        }
        catch(Exception ex)
        {
            Trace.TraceError(ex.ToString());
            return false;
        }
    }

    /// <summary>
    /// Returns the application name of every stored credential, which is the id that
    /// WriteCredential stores and the other methods look up.
    /// </summary>
    public List<string> GetCredentialIDs()
                => CredentialManager.EnumerateCredentials().Select(x => x.ApplicationName).ToList();

    public bool TryReadCredential(string id, [NotNullWhen(true)] out string? password)
    {
        password = default;
        var credential = CredentialManager.ReadCredential(id);
        if (credential is not null)
        {
            password = credential.Password;
            // A stored credential with an empty password counts as absent, although password is
            // still set to that empty value.
            return !string.IsNullOrEmpty(password);
        }
        return false;
    }

    public void WriteCredential(string id, string username, string password)
        => CredentialManager.WriteCredential(id, username, password, CredentialPersistence.LocalMachine);
}
