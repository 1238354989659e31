/*
 * Grants the Everyone group full control of an existing directory by adding an access rule to its
 * ACL. It reports false when the directory is missing or the update fails.
 */
using SiMon_Common.Services;
using SiMon_Classes;
using System.Diagnostics;
using System.IO;
using System.Security.AccessControl;
using System.Security.Principal;

namespace PelroVan.WPF.Services;

public class WindowsFileSystemService : DefaultFileSystemService
{
    /// <summary>
    /// WorldSid is Everyone; the inherit flags extend the rule to files and subfolders, while
    /// NoPropagateInherit limits that to direct children.
    /// </summary>
    private static readonly FileSystemAccessRule _FullAccessRule = new(new SecurityIdentifier(WellKnownSidType.WorldSid, null), FileSystemRights.FullControl, InheritanceFlags.ContainerInherit | InheritanceFlags.ObjectInherit, PropagationFlags.NoPropagateInherit, AccessControlType.Allow);

    public WindowsFileSystemService(IExtendedLogger logger) : base(logger) { }

    public override bool SetFullDirectoryAccess(DirectoryInfo directory)
    {
        try
        {
            if (!directory.Exists) return false;

            // The rule is added to the existing ACL, so current entries are kept.
            var security = directory.GetAccessControl();
            security.AddAccessRule(_FullAccessRule);
            directory.SetAccessControl(security);

            return true;
        }
        catch (Exception ex)
        {
            Trace.TraceError($"Error while trying to set full directory permissions: {ex}");
            return false;
        }
    }
}
