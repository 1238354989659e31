/*
 * Classifies a user profile as a DevOps admin or a DevOps user. Admin status is an exact match of
 * the profile's login name against clsCacheBase.AdminUser. User status is granted to the admin, or
 * to a cached user whose name matches the login name and whose rightCalcView is 1.
 */
using SiMon_Classes;
using PelroVan.WPF.Interfaces.Services;
using SiMon_Unsafe;
using System.Linq;

namespace PelroVan.WPF.Services
{
    public class ProfileInformationService : IProfileInformationService
    {
        #region Fields

        private readonly clsCacheBase _Cache;

        #endregion

        #region CTOR

        public ProfileInformationService(clsCacheBase cache)
        {
            _Cache = cache;
        }

        #endregion

        public bool IsDevOpsAdmin(clsUserProfile profile)
        {
            return IsAdminUser(profile);
        }

        /// <summary>
        /// The admin check runs first, so the admin counts as a DevOps user even without a cached
        /// user entry.
        /// </summary>
        public bool IsDevOpsUser(clsUserProfile profile)
        {
            if (IsAdminUser(profile))
            {
                return true;
            }
            if (TryFindCachedUser(profile, out var user) && user != null)
            {
                return IsDevOpsUser(user);
            }
            return false;
        }

        #region Private Functions

        private static bool IsAdminUser(clsUserProfile profile)
        {
            return SecureStringComparer.SecureStringEqual(profile.LoginName.ConvertToSecureString(), clsCacheBase.AdminUser);
        }

        private static bool IsDevOpsUser(clsUser user)
        {
            // Only the value 1 grants DevOps access; any other value is treated as no access.
            return user.rightCalcView == 1;
        }

        private bool TryFindCachedUser(clsUserProfile profile, out clsUser? user)
        {
            // The dictionary is rebuilt on every call. Two cached users with the same Benutzername
            // make ToDictionary throw ArgumentException, and the lookup itself is case-sensitive.
            var _CachedUserDictionary = _Cache.CachedUser.ToDictionary(x => x.Benutzername, x => x);
            return _CachedUserDictionary.TryGetValue(profile.LoginName, out user);
        }
        #endregion
    }
}
