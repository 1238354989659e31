using SiMon_Classes;

namespace SiMon_Common.Interfaces.Services;

/// <summary>
/// Tells the rights of a profile's user from the users the host sent.
/// </summary>
public interface IProfileInformationService
{
    bool IsAdministratorUserProfile(clsUserProfile profile);
    bool IsDevOpsUserProfile(clsUserProfile profile);
    bool IsAdminUser(clsUser user);
    bool IsDevOpsUser(clsUser user);
}
