/*
 * The contract for storing host profiles, the bags that group them, and integer, string and bool
 * key-value settings. Profiles, bags and values are written through upsert methods. Removal works
 * on one profile, one bag, or all profile data. Each key lookup has a nullable result for when no
 * entry matches the key. Bag queries can list every bag or only the bags holding a given profile,
 * or return everything together as one profile container.
 */
#nullable enable
using SiMon_Classes;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace SiMon_Common.Interfaces
{
    public interface ILocalStorageHandler
    {
        Task AssureProfileIsContainedInBag(clsUserProfile profile);

        Task<List<clsUserProfile>> GetStoredProfilesAsync();

        Task<List<clsUserProfileBag>> GetStoredProfileBagsAsync();

        Task<List<clsUserProfileBag>> GetBagsForProfile(clsUserProfile profile);

        Task<clsUserProfileContainer> GetStoredProfileContainerAsync();

        Task UpdateOrInsertProfileAsync(clsUserProfile profile);

        Task UpdateOrInsertProfileBagAsync(clsUserProfileBag profilebag);


        Task RemoveProfileAsync(clsUserProfile profile);

        Task RemoveProfileBagAsync(clsUserProfileBag profilebag);

        Task RemoveAllProfileData();

        Task<List<clsStringIntegerKeyVal>> GetStoredStringIntegerValuesAsync();

        Task<List<clsStringStringKeyVal>> GetStoredStringStringValuesAsync();

        Task<List<clsStringBoolKeyVal>> GetStoredStringBoolValuesAsync();

        Task<clsStringIntegerKeyVal?> GetStoredStringIntegerValueAsync(string key);

        Task<clsStringStringKeyVal?> GetStoredStringStringValueAsync(string key);

        Task<clsStringBoolKeyVal?> GetStoredStringBoolValueAsync(string key);

        Task UpdateOrInsertStringIntValueAsync(clsStringIntegerKeyVal keyVal);

        Task UpdateOrInsertStringStringValueAsync(clsStringStringKeyVal keyVal);

        Task UpdateOrInsertStringBoolValueAsync(clsStringBoolKeyVal keyVal);
    }
}
