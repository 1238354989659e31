/*
 * Keeps host profiles, the bags that group them, and integer, string and bool key-value settings
 * in one SQLite file, all through a single async connection. InitialiseDatabaseAsync, which the
 * shared Instance uses, prepares the folder, opens the connection, creates the tables and makes
 * sure a bag named CommonDefaults.DefaultProfileBagName exists. Bag membership lives in a table of
 * bag and profile ID pairs. Reads resolve these pairs into each bag's Profiles list. Saving a bag
 * writes the bag, then its profiles, then compares the mapping rows with that list.
 * GetStoredProfileBagsAsync and GetStoredProfileContainerAsync first put every profile that is in
 * no bag into the default bag. Write failures are logged and swallowed, except in
 * RemoveAllProfileData.
 */
#nullable enable
using SiMon_Classes;
using SiMon_Logging;
using SQLite;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using PelroVan.WPF.Interfaces;

namespace PelroVan.WPF.Business
{
    public class SQLiteLocalStorageHandler : ILocalStorageHandler
    {
        #region Props

        /// <summary>
        /// When no path is given, GetDefaultDatabasePath places the file at
        /// CommonApplicationData/SiMon/SiMonAppStorage.db3.
        /// </summary>
        public const string SiMonDirectory = "SiMon";
        public const string DefaultDatabaseFilename = "SiMonAppStorage.db3";

        public const SQLiteOpenFlags Flags = // open the DB in read-write mode
            SQLiteOpenFlags.ReadWrite |
            // create the DB if it doesn't exist
            SQLiteOpenFlags.Create |
            // enable multi-threaded database access
            SQLiteOpenFlags.SharedCache;

        private readonly ILogger _Logger;

        #endregion

        #region Initialisation

        /// <summary>
        /// Every query here goes through this connection; it is set once in the constructor and
        /// closed by CloseDatabaseConnection.
        /// </summary>
        public SQLiteAsyncConnection DBConn { get; }

        /// <summary>
        /// The constructor is private, so this is the only way to get an instance. The folder must
        /// exist before the file is opened, and the tables must exist before the default bag is
        /// looked up. A null path skips the folder step here, because the constructor then uses
        /// GetDefaultDatabasePath, which creates its own folder.
        /// </summary>
        internal static async Task<SQLiteLocalStorageHandler> InitialiseDatabaseAsync(string? databaseFilePath = null)
        {
            TryCreateDirectory(databaseFilePath);
            var instance = new SQLiteLocalStorageHandler(databaseFilePath);
            await CreateDatabaseTables(instance.DBConn);
            await instance.AssureDefaultProfileBagExists();
            return instance;
        }

        private SQLiteLocalStorageHandler(string? databasePath = null)
        {
            databasePath ??= GetDefaultDatabasePath();
            DBConn = new SQLiteAsyncConnection(databasePath, Flags);
            // Guid text is five hex groups joined by hyphens, so the logger name becomes
            // ConfigSQLite- plus the first group of eight hex digits, which tells instances apart.
            var splitGUID = Guid.NewGuid().ToString().Split('-', StringSplitOptions.TrimEntries);
            var firstPartGUID = splitGUID.Length > 0 ? splitGUID[0] : "";
            _Logger = new clsSimpleLogger("ConfigSQLite-" + firstPartGUID);
        }

        internal async Task CloseDatabaseConnection()
        {
            await DBConn.CloseAsync();
        }

        #endregion

        #region Helpers

        private static string GetDefaultDatabasePath()
        {
            var databaseFilePath = Path.Combine(
                Path.Combine(
                    Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), 
                    SiMonDirectory),
                DefaultDatabaseFilename);
            TryCreateDirectory(databaseFilePath);
            return databaseFilePath;
        }

        /// <summary>
        /// Does nothing for a null or blank path, and CreateDirectory does nothing for an existing
        /// folder. Any exception, such as one for a path with no folder part, goes to Trace and is
        /// not rethrown, so initialisation carries on.
        /// </summary>
        private static void TryCreateDirectory(string? databaseFilePath)
        {
            if (string.IsNullOrWhiteSpace(databaseFilePath))
            {
                return;
            }
            try
            {
                var dirPath = Path.GetDirectoryName(databaseFilePath);
                Directory.CreateDirectory(dirPath);
            }
            catch (Exception e)
            {
                Trace.WriteLine(e);
            }
        }

        /// <summary>
        /// Awaited one at a time; sqlite-net creates a table only when it is missing and keeps
        /// existing rows, so this runs on every start.
        /// </summary>
        private static async Task CreateDatabaseTables(SQLiteAsyncConnection database)
        {
            await database.CreateTableAsync<clsUserProfileBag>();
            await database.CreateTableAsync<clsUserProfile>();
            await database.CreateTableAsync<clsUserProfileBagMapping>();
            await database.CreateTableAsync<clsStringIntegerKeyVal>();
            await database.CreateTableAsync<clsStringStringKeyVal>();
            await database.CreateTableAsync<clsStringBoolKeyVal>();
            await database.CreateTableAsync<clsBilderBinary>();
        }

        #endregion

        #region UserProfilesBags

        // Return the bag in the db with the name Default, or a new instance with the default values assigned
        private async Task<clsUserProfileBag?> GetOrCreateDefaultProfileBag()
        {
            string defaultProfileBagName = CommonDefaults.DefaultProfileBagName;
            var defaultProfileBag = await GetDefaultProfileBagFromDB();

            if (defaultProfileBag is null)
            {
                defaultProfileBag = new clsUserProfileBag
                {
                    BagName = defaultProfileBagName
                };
                await UpdateOrInsertProfileBagAsync(defaultProfileBag);
            }

            // Reads the row back instead of returning the local object; if the insert above
            // failed, that error was only logged, and this returns null.
            return await GetDefaultProfileBagFromDB();
        }

        private async Task<clsUserProfileBag?> GetDefaultProfileBagFromDB()
        {
            string defaultProfileBagName = CommonDefaults.DefaultProfileBagName;
            return await DBConn.Table<clsUserProfileBag>()
                .FirstOrDefaultAsync(x => x.BagName == defaultProfileBagName);
        }

        /// <summary>
        /// Callers that go on to save this bag rely on Profiles being complete, because saving
        /// deletes the mapping of any profile missing from the list.
        /// </summary>
        private async Task<clsUserProfileBag> AssureDefaultProfileBagExists()
        {
            var defaultProfileBag = await GetOrCreateDefaultProfileBag();
            await SetMappedProfilesForProfileBag(defaultProfileBag);
            return defaultProfileBag;
        }

        /// <summary>
        /// A profile that is mapped to any bag is left alone. One in no bag is added to the default
        /// bag, and the bag is saved. Example: the default bag holds profiles 1 and 2 and profile 7
        /// has no mapping, so saving adds one mapping row for 7 and removes none.
        /// </summary>
        public async Task AssureProfileIsContainedInBag(clsUserProfile profile)
        {
            var bags = await GetBagsForProfile(profile);
            if (bags.Count == 0)
            {
                var defaultBag = await AssureDefaultProfileBagExists();
                defaultBag.Profiles.Add(profile);
                await UpdateOrInsertProfileBagAsync(defaultBag);
            }
        }

        /// <summary>
        /// Checks each stored profile on its own, and each check reloads every bag and profile
        /// through GetBagsForProfile.
        /// </summary>
        public async Task AssureAllProfilesAreContainedInBag()
        {
            await AssureDefaultProfileBagExists();
            var storedProfiles = await GetStoredProfilesAsync();
            foreach (var profile in storedProfiles)
            {
                await AssureProfileIsContainedInBag(profile);
            }
        }

        public async Task<List<clsUserProfileBag>> GetStoredProfileBagsAsync()
        {
            await AssureAllProfilesAreContainedInBag();
            return await GetProfileBagsAndResolveMappedProfiles();
        }

        public async Task<clsUserProfileContainer> GetStoredProfileContainerAsync()
        {
            await AssureAllProfilesAreContainedInBag();
            Dictionary<int, clsUserProfile> uniqueProfiles = new Dictionary<int, clsUserProfile>();
            var profileBags = await GetProfileBagsAndResolveMappedProfiles();
            var strayProfiles = await GetStoredProfilesAsync();

            // Check for profiles with the same id in bags. They all have the same GUI representation, so shouldn't be shown twice separately
            foreach (var profileBag in profileBags)
            {
                foreach (var profile in profileBag.Profiles)
                {
                    // First occurrence wins, so a profile found in several bags is listed once
                    // under its ID.
                    if (!uniqueProfiles.ContainsKey(profile.ID))
                    {
                        uniqueProfiles.Add(profile.ID, profile);
                    }
                }
            }

            var profileContainerBags = profileBags;
            var profileContainerProfiles = uniqueProfiles.Select(x => x.Value);
            
            // A stray is a stored profile that no bag references; after the step above, that is
            // one whose mapping could not be written. Example: bag A holds 1 and 2, bag B holds 2
            // and 3, and profiles 1 to 4 are stored, so the unique profiles are 1, 2 and 3 and the
            // strays are just 4.
            List<clsUserProfile> trueStrays = new List<clsUserProfile>();
            foreach (var profile in strayProfiles)
            {
                if (!uniqueProfiles.ContainsKey(profile.ID))
                {
                    trueStrays.Add(profile);
                }
            }
            
            return new clsUserProfileContainer(profileContainerBags, profileContainerProfiles, trueStrays);
        }

        /// <summary>
        /// Loads the profile table once and shares it with every bag, so a profile mapped to two
        /// bags is the same object in both.
        /// </summary>
        private async Task<List<clsUserProfileBag>> GetProfileBagsAndResolveMappedProfiles()
        {
            var profileBags = await DBConn.Table<clsUserProfileBag>().ToListAsync();
            var allProfiles = await GetStoredProfilesAsync();
            foreach (var profileBag in profileBags)
            {
                await SetMappedProfilesForProfileBag(profileBag, allProfiles);
            }

            return profileBags;
        }

        /// <summary>
        /// Appends to Profiles without clearing it, so it expects a bag just read from the table;
        /// calling it twice on one bag would add every profile again.
        /// </summary>
        private async Task<List<clsUserProfile>> SetMappedProfilesForProfileBag(clsUserProfileBag profileBag, List<clsUserProfile>? allProfiles = null)
        {
            allProfiles ??= await GetStoredProfilesAsync();
            var profilesInCurrentBag = await GetMappedUserProfiles(profileBag, allProfiles);
            foreach (var profile in profilesInCurrentBag)
            {
                profileBag.Profiles.Add(profile);
            }

            return profilesInCurrentBag;
        }

        /// <summary>
        /// Mapping rows whose profile no longer exists, such as those left by RemoveProfileAsync,
        /// are skipped, so deleted profiles drop out of their bags.
        /// </summary>
        private async Task<List<clsUserProfile>> GetMappedUserProfiles(clsUserProfileBag profileBag, List<clsUserProfile>? allProfiles = null)
        {
            var groupMappings = await DBConn.Table<clsUserProfileBagMapping>() 
                .Where(mapping => profileBag.ID == mapping.BagID).ToListAsync();

            // Dictionary for fast lookup
            var profileLookup = (allProfiles ?? await GetStoredProfilesAsync()).ToDictionary(x => x.ID, x => x);

            var profilesInCurrentBag = new List<clsUserProfile>();
            foreach (var mapping in groupMappings)
            {
                int profileID = mapping.ProfileID;
                if (profileLookup.TryGetValue(profileID, out var profile))
                {
                    profilesInCurrentBag.Add(profile);
                }
            }

            return profilesInCurrentBag;
        }

        // Return all bags that contain the profile
        public async Task<List<clsUserProfileBag>> GetBagsForProfile(clsUserProfile profile)
        {
            var mappings = await DBConn.Table<clsUserProfileBagMapping>()
                .Where(mapping => profile.ID == mapping.ProfileID).ToListAsync();
            var profileBagIDs = mappings.Select(x => x.BagID);
            var allProfileBags = await GetProfileBagsAndResolveMappedProfiles();
            return allProfileBags.Where(x => profileBagIDs.Contains(x.ID)).ToList();
        }

        #endregion
        #region UserProfiles

        public Task<List<clsUserProfile>> GetStoredProfilesAsync()
        {
            return DBConn.Table<clsUserProfile>().ToListAsync();
        }

        /// <summary>
        /// Makes the mapping rows match the Profiles list: IDs in the list but not in the table get
        /// a row, and IDs in the table but not in the list lose theirs. Example: rows for 1, 2 and
        /// 3 and a list of 2, 3 and 5 add a row for 5 and delete the one for 1. Profiles must be
        /// saved first so their IDs are set.
        /// </summary>
        private async Task UpdateUserGroupMappings(clsUserProfileBag profilebag)
        {
            var profiles = profilebag.Profiles;
            // Dictionary for fast lookup
            var profileLookup = profiles.ToDictionary(x => x.ID, x => x);

            var bagMappings = await DBConn.Table<clsUserProfileBagMapping>()
                .Where(mapping => profilebag.ID == mapping.BagID).ToListAsync();

            if (profiles.Count == 0)
            {
                // This group is now empty and there is no point in keeping mappings.
                await RemoveUserGroupMappings(bagMappings);
                return;
            }

            var previousIDs = bagMappings.Select(x => x.ProfileID);
            var currentIDs = profiles.Select(x => x.ID);

            // bagMappings was read before any insert, so the new rows do not change which IDs get
            // removed.
            var newProfileIdsInGroup = currentIDs.Except(previousIDs);
            var removedProfileIDs = previousIDs.Except(currentIDs);

            foreach (var profileID in newProfileIdsInGroup)
            {
                var mapping = new clsUserProfileBagMapping
                {
                    ProfileID = profileID,
                    BagID = profilebag.ID,
                };
                await UpdateOrInsertProfileBagMappingsAsync(mapping);
            }

            foreach (var removedProfileID in removedProfileIDs)
            {
                // Always finds a row, because every removed ID came from bagMappings. A failed
                // delete is logged, and the loop goes on.
                var mappingToRemove = bagMappings.Find(x => x.ProfileID == removedProfileID && x.BagID == profilebag.ID);
                try
                {
                    await DBConn.DeleteAsync<clsUserProfileBagMapping>(mappingToRemove.ID);
                }
                catch (Exception e)
                {
                    _Logger.LogError(e);
                }
            }
        }

        /// <summary>
        /// One try wraps the whole loop, so the first failed delete stops the rest; the error is
        /// logged.
        /// </summary>
        private async Task RemoveUserGroupMappings(List<clsUserProfileBagMapping> mappings)
        {
            try
            {
                foreach (var mapping in mappings)
                {
                    await DBConn.DeleteAsync<clsUserProfileBagMapping>(mapping.ID);
                }
            }
            catch (Exception e)
            {
                _Logger.LogError(e);
            }
        }
        #endregion

        #region FullDataRemoval

        /// <summary>
        /// Deletes the mapping rows before the bag row and leaves the profiles stored; profiles
        /// left in no bag go back to the default bag at the next check. Removing the default bag
        /// recreates it empty.
        /// </summary>
        public async Task RemoveProfileBagAsync(clsUserProfileBag profilebag)
        {
            try
            {
                // Remove bag and remove mappings
                await DBConn.Table<clsUserProfileBagMapping>().DeleteAsync(x => x.BagID == profilebag.ID);
                await DBConn.DeleteAsync(profilebag);
                await AssureDefaultProfileBagExists();
            }
            catch (Exception exception)
            {
                _Logger.LogError(exception);
            }
        }
        
        public async Task RemoveProfileAsync(clsUserProfile profile)
        {
            // ID 0 marks a profile that was never inserted, so there is no row to delete.
            if (profile.ID == 0)
            {
                return;
            }

            try
            {
                // Only the profile row goes; its mapping rows stay, and GetMappedUserProfiles
                // skips them.
                await DBConn.DeleteAsync<clsUserProfile>(profile.ID);
            }
            catch (Exception exception)
            {
                _Logger.LogError(exception);
            }
        }

        /// <summary>
        /// Clears mappings, then profiles, then bags, then creates an empty default bag. The
        /// key-value tables are untouched, and exceptions reach the caller.
        /// </summary>
        public async Task RemoveAllProfileData()
        {
            // Remove all mappings, profiles and bags
            await DBConn.DeleteAllAsync<clsUserProfileBagMapping>();
            await DBConn.DeleteAllAsync<clsUserProfile>();
            await DBConn.DeleteAllAsync<clsUserProfileBag>();
            await AssureDefaultProfileBagExists();
        }
        #endregion

        #region Others

        public Task<List<clsStringIntegerKeyVal>> GetStoredStringIntegerValuesAsync()
        {
            return DBConn.Table<clsStringIntegerKeyVal>().ToListAsync();
        }

        /// <summary>
        /// These lookups return the first row with a matching key, or null if none matches.
        /// </summary>
        public Task<clsStringIntegerKeyVal?> GetStoredStringIntegerValueAsync(string key)
        {
            return DBConn.Table<clsStringIntegerKeyVal>().FirstOrDefaultAsync(x => x.Key == key);
        }

        public Task<List<clsStringStringKeyVal>> GetStoredStringStringValuesAsync()
        {
            return DBConn.Table<clsStringStringKeyVal>().ToListAsync();
        }

        public Task<clsStringStringKeyVal?> GetStoredStringStringValueAsync(string key)
        {
            return DBConn.Table<clsStringStringKeyVal>().FirstOrDefaultAsync(x => x.Key == key);
        }

        public Task<List<clsStringBoolKeyVal>> GetStoredStringBoolValuesAsync()
        {
            return DBConn.Table<clsStringBoolKeyVal>().ToListAsync();
        }

        public Task<clsStringBoolKeyVal?> GetStoredStringBoolValueAsync(string key)
        {
            return DBConn.Table<clsStringBoolKeyVal>().FirstOrDefaultAsync(x => x.Key == key);
        }

        /// <summary>
        /// ID 0 means insert and any other ID means update, as in every upsert below. Failures are
        /// only logged, so callers cannot tell whether the row was written.
        /// </summary>
        private async Task UpdateOrInsertProfileBagMappingsAsync(clsUserProfileBagMapping mapping)
        {
            try
            {
                if (mapping.ID != 0)
                {
                    await DBConn.UpdateAsync(mapping);
                }
                else
                {
                    await DBConn.InsertAsync(mapping);
                }
            }
            catch (Exception exception)
            {
                _Logger.LogError(exception);
            }
        }

        /// <summary>
        /// The bag is written first so the mapping rows can use its ID, then each profile so its ID
        /// is set, and only then are the mappings compared. An exception skips the remaining steps
        /// and is logged.
        /// </summary>
        public async Task UpdateOrInsertProfileBagAsync(clsUserProfileBag profilebag)
        {
            try
            {
                if (profilebag.IsDisplayBagOnly) // DisplayBags are NOT Stored in the db. They behave slightly differently
                {
                    return;
                }

                if (profilebag.ID != 0)
                {
                    await DBConn.UpdateAsync(profilebag);
                }
                else
                {
                    await DBConn.InsertAsync(profilebag);
                }

                foreach (var profile in profilebag.Profiles)
                {
                    await UpdateOrInsertProfileAsync(profile);
                }

                await UpdateUserGroupMappings(profilebag);
            }
            catch (Exception exception)
            {
                _Logger.LogError(exception);
            }
        }

        public async Task UpdateOrInsertProfileAsync(clsUserProfile profile)
        {
            try
            {
                if (profile.ID != 0)
                {
                    await DBConn.UpdateAsync(profile);
                }
                else
                {
                    await DBConn.InsertAsync(profile);
                }
            }
            catch (Exception exception)
            {
                _Logger.LogError(exception);
            }
        }

        public async Task UpdateOrInsertStringIntValueAsync(clsStringIntegerKeyVal keyVal)
        {
            try
            {
                if (keyVal.ID != 0)
                {
                    await DBConn.UpdateAsync(keyVal);
                }
                else
                {
                    await DBConn.InsertAsync(keyVal);
                }
            }
            catch (Exception exception)
            {
                _Logger.LogError(exception);
            }
        }

        public async Task UpdateOrInsertStringStringValueAsync(clsStringStringKeyVal keyVal)
        {
            try
            {
                if (keyVal.ID != 0)
                {
                    await DBConn.UpdateAsync(keyVal);
                }
                else
                {
                    await DBConn.InsertAsync(keyVal);
                }
            }
            catch (Exception exception)
            {
                _Logger.LogError(exception);
            }
        }

        public async Task UpdateOrInsertStringBoolValueAsync(clsStringBoolKeyVal keyVal)
        {
            try
            {
                if (keyVal.ID != 0)
                {
                    await DBConn.UpdateAsync(keyVal);
                }
                else
                {
                    await DBConn.InsertAsync(keyVal);
                }
            }
            catch (Exception exception)
            {
                _Logger.LogError(exception);
            }
        }

        #endregion

        /// <summary>
        /// Shared handler for the default path; its factory calls InitialiseDatabaseAsync without a
        /// path.
        /// </summary>
        public static readonly AsyncLazy<SQLiteLocalStorageHandler> Instance = new(
            async () =>
            {
                var instance = await InitialiseDatabaseAsync();
                return instance;
            }
            
        );
    }
}
