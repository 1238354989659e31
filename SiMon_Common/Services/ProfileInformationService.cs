/*
 * Decides a profile's rights by finding its user in the shared cache by login name and reading
 * that user's right fields.
 */
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;

namespace SiMon_Common.Services;

public class ProfileInformationService : IProfileInformationService
{
    private readonly clsCacheBase _Cache;

    public ProfileInformationService(clsCacheBase cache)
    {
        _Cache = cache;
    }

    public bool IsAdministratorUserProfile(clsUserProfile profile)
    {
        // An unknown or blank login name means no rights.
        if (!TryFindCachedUser(profile, out var user) || user is null)
            return false;

        return IsAdminUser(user);
    }

    public bool IsDevOpsUserProfile(clsUserProfile profile)
    {
        if (!TryFindCachedUser(profile, out var user) || user is null)
            return false;

        // Administrators count as DevOps even when rightCalcView is not 1.
        if (IsAdminUser(user))
            return true;

        return IsDevOpsUser(user);
    }

    public bool IsAdminUser(clsUser user)
    {
        return user.rightConfigView is clsUser.UserTyp.admin or clsUser.UserTyp.admin_DevOps;
    }

    public bool IsDevOpsUser(clsUser user)
    {
        return user.rightCalcView == 1;
    }

    private bool TryFindCachedUser(clsUserProfile profile, out clsUser user)
    {
        user = null;

        var loginname = profile.LoginName;

        // Blank names return false before the cache is searched.
        if (string.IsNullOrWhiteSpace(loginname))
            return false;

        // Takes the first matching cached user if several share the name.
        user = _Cache.CachedUser.Where(x => x.Benutzername.EqualTo(loginname))
            .FirstOrDefault();

        return user is not null;
    }
}
