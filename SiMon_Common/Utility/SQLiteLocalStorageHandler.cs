/*
 * Stores user profiles, profile bags and the rows linking them, key/value settings, Docker
 * container startup data and recent DevOps projects in one SQLite file through sqlite-net's async
 * connection. A handler is built only by the async factory, which creates the folder, opens the
 * connection, creates every table and then makes sure a bag named "Default" exists. Profiles and
 * bags are linked through clsUserProfileBagMapping rows; reading bags fills each bag's Profiles
 * collection from those rows, and saving a bag saves its profiles and then adjusts the rows to
 * match the collection. Upserts update when ID is non-zero and insert otherwise. Many write
 * methods log and swallow exceptions, while the plain removal methods let them propagate.
 */
using System.Collections.ObjectModel;
using System.Diagnostics;
using SiMon_Classes;
using SQLite;
using SiMon_Common.Models;
using SiMon_Common.Services.Docker;
using SiMon_Common.Interfaces;

namespace SiMon_Common.Utility
{
    /// <summary>
    /// Instances come only from InitialiseDatabaseAsync or the shared Instance, because the
    /// constructor is private and table creation is async.
    /// </summary>
    public class SQLiteLocalStorageHandler : ILocalStorageHandler
    {
        /// <summary>
        /// Each handler gets its own logger, tagged with a random GUID segment so that output from
        /// different instances can be told apart.
        /// </summary>
        private readonly ILogger _Logger;

        public const string SiMonDirectory = "SiMon";
        public const string DefaultDatabaseFilename = "SiMonAppStorage.db3";

        /// <summary>
        /// The file is opened for reading and writing and is created if absent. Shared cache mode
        /// is set for the connection this class opens.
        /// </summary>
        public const SQLiteOpenFlags Flags =
            // Open the database in read/write mode
            SQLiteOpenFlags.ReadWrite |
            // Create db if not exists
            SQLiteOpenFlags.Create |
            // Enable shared cache mode
            SQLiteOpenFlags.SharedCache;

        /// <summary>
        /// Every query in the class goes through this single connection.
        /// </summary>
        public SQLiteAsyncConnection DBConn { get; }

        /// <summary>
        /// Factory constructor to create and await async constructor
        /// </summary>
        /// <returns></returns>
        internal static async Task<SQLiteLocalStorageHandler> InitialiseDatabaseAsync(string? databaseFilePath = null)
        {
            TryCreateDirectory(databaseFilePath);

            var instance = new SQLiteLocalStorageHandler(databaseFilePath);
            await CreateDatabaseTables(instance.DBConn);
            await instance.AssureDefaultProfileBagExists();

            return instance;
        }

        /// <summary>
        /// private empty constructor to use in async factory constructor only
        /// </summary>
        private SQLiteLocalStorageHandler(string? databasePath = null)
        {
            // A null path falls back to <CommonApplicationData>/SiMon/SiMonAppStorage.db3.
            databasePath ??= GetDefaultDatabasePath();

            // With storeDateTimeAsTicks, DateTime values are stored as integer tick counts rather
            // than text.
            DBConn = new SQLiteAsyncConnection(
                databasePath,
                Flags,
                storeDateTimeAsTicks: true);

            // A GUID string has the form of five hyphen-separated groups, so the first element is
            // its first 8 hex characters. The "" fallback only covers an empty split result.
            string guidSubStr = Guid.NewGuid().ToString().Split('-', StringSplitOptions.TrimEntries).FirstOrDefault() ?? "";
            _Logger = new clsSimpleLogger($"ConfigSQLite-{guidSubStr}");
        }

        internal async Task CloseDatabaseConnection()
        {
            await DBConn.CloseAsync();
        }

        /// <summary>
        /// Builds the default path and ensures its parent folder exists before the connection is
        /// opened.
        /// </summary>
        private static string GetDefaultDatabasePath()
        {
            string defaultStorageFolderPath = Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                SiMonDirectory);
            string defaultDatabasePath = Path.Combine(defaultStorageFolderPath, DefaultDatabaseFilename);
            TryCreateDirectory(defaultDatabasePath);

            return defaultDatabasePath;
        }

        /// <summary>
        /// Takes the database file path, not the folder, and creates its parent directory. Errors
        /// are traced and not thrown, so a missing folder only surfaces later when the connection
        /// opens the file. A bare file name yields an empty directory string, which
        /// Directory.CreateDirectory rejects; that exception is caught here.
        /// </summary>
        private static void TryCreateDirectory(string? databaseFilePath)
        {
            if (string.IsNullOrWhiteSpace(databaseFilePath))
            {
                return;
            }

            try
            {
                string? directory = Path.GetDirectoryName(databaseFilePath);
                if (directory is null)
                {
                    return;
                }

                Directory.CreateDirectory(directory);
            }
            catch (Exception ex)
            {
                Trace.TraceError(ex.ToString());
            }
        }

        /// <summary>
        /// The shared handler, built on first use by the factory with the default database path.
        /// </summary>
        public static readonly AsyncLazy<SQLiteLocalStorageHandler> Instance = new AsyncLazy<SQLiteLocalStorageHandler>(async () =>
        {
            return await InitialiseDatabaseAsync();
        });

        /// <summary>
        /// sqlite-net creates each table if it is absent and adds any missing columns to an
        /// existing one. Every type read or written by this class must be registered here before
        /// use.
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


            await database.CreateTableAsync<HostStartupSettings>();
            await database.CreateTableAsync<RecentIniDevOpsProject>();
            await database.CreateTableAsync<RecentDockerDevOpsProject>();

            await database.CreateTableAsync<MsSqlDockerContainerStartupData>();
        }

        /// <summary>
        /// Gets or creates the "Default" bag, then appends its mapped profiles to the bag's
        /// Profiles so that callers receive a populated bag.
        /// </summary>
        private async Task<clsUserProfileBag> AssureDefaultProfileBagExists()
        {
            clsUserProfileBag defaultProfileBag = await GetOrCreateDefaultProfileBag();
            await SetMappedProfilesForProfileBag(defaultProfileBag);
            return defaultProfileBag;
        }

        /// <summary>
        /// After an insert the bag is read back, so the returned object is the stored row with its
        /// database ID. Saving a new bag with no profiles runs the mapping update with an empty
        /// collection, which only deletes mappings for that bag ID.
        /// </summary>
        private async Task<clsUserProfileBag> GetOrCreateDefaultProfileBag()
        {
            string defaultProfileBagName = "Default";
            clsUserProfileBag? defaultProfileBagFromDb = await GetDefaultProfileBagFromDB();
            if (defaultProfileBagFromDb is null)
            {
                defaultProfileBagFromDb = new clsUserProfileBag() { BagName = defaultProfileBagName };
                await UpdateOrInsertProfileBagAsync(defaultProfileBagFromDb);
            }

            return (await GetDefaultProfileBagFromDB())!;
        }

        /// <summary>
        /// Matches by name only; if several bags are named "Default", the first row returned is
        /// used.
        /// </summary>
        private async Task<clsUserProfileBag?> GetDefaultProfileBagFromDB()
        {
            string defaultProfileBagName = "Default";
            return await DBConn.Table<clsUserProfileBag>().FirstOrDefaultAsync(x => x.BagName == defaultProfileBagName);
        }

        /// <summary>
        /// Only profiles that no existing bag references are added. In that case the profile goes
        /// into the Default bag, and saving the bag upserts every profile in it and inserts the
        /// missing mapping row. A mapping that points at a deleted bag counts as none, because
        /// GetBagsForProfile keeps only bags that are still stored.
        /// </summary>
        public async Task AssureProfileIsContainedInBag(clsUserProfile profile)
        {
            var baglist = await GetBagsForProfile(profile);

            if (baglist.Count == 0)
            {
                var defaultProfileBag = await AssureDefaultProfileBagExists();
                defaultProfileBag.Profiles.Add(profile);
                await UpdateOrInsertProfileBagAsync(defaultProfileBag);
            }
        }

        /// <summary>
        /// Each profile check reloads all bags and their profiles, so the cost grows with profiles
        /// times bags. Example: with profiles 1, 2 and 3 where only 3 has no mapping, only profile
        /// 3 is added to Default.
        /// </summary>
        public async Task AssureAllProfilesAreContainedInBag()
        {
            await AssureDefaultProfileBagExists();

            var profiles = await GetStoredProfilesAsync();
            foreach (var profile in profiles)
            {
                await AssureProfileIsContainedInBag(profile);
            }
        }

        /// <summary>
        /// Runs the containment pass first, so any profile that had no bag is already listed under
        /// Default in the result.
        /// </summary>
        public async Task<List<clsUserProfileBag>> GetStoredProfileBagsAsync()
        {
            await AssureAllProfilesAreContainedInBag();
            return await GetProfileBagsAndResolveMappedProfiles();
        }

        /// <summary>
        /// Returns three views: every bag with its resolved profiles, each profile in any bag
        /// exactly once, and stored profiles that no loaded bag lists.
        /// </summary>
        public async Task<clsUserProfileContainer> GetStoredProfileContainerAsync()
        {
            await AssureAllProfilesAreContainedInBag();

            Dictionary<int, clsUserProfile> uniqueProfiles = new();

            var profileBags = await GetProfileBagsAndResolveMappedProfiles();
            var profiles = await GetStoredProfilesAsync();

            // extracts the unique profiles from the profilebags
            foreach (var bag in profileBags)
            {
                // A profile found in several bags is kept once, by ID. Example: profile 5 in bags
                // A and B is added when A is scanned and skipped when B is scanned.
                foreach (var profile in bag.Profiles)
                {
                    if (!uniqueProfiles.ContainsKey(profile.ID))
                    {
                        uniqueProfiles.Add(profile.ID, profile);
                    }
                }
            }

            IEnumerable<clsUserProfile> dedupedProfiles = uniqueProfiles.Select(x => x.Value);
            List<clsUserProfile> unmappedProfiles = new();

            // collect profiles that are not contained in any bag
            foreach (var profile in profiles)
            {
                if (!uniqueProfiles.ContainsKey(profile.ID))
                {
                    unmappedProfiles.Add(profile);
                }
            }

            return new clsUserProfileContainer(profileBags, dedupedProfiles, unmappedProfiles);
        }

        /// <summary>
        /// All profiles are loaded once and shared across the bags, so the profiles table is not
        /// re-read for every bag.
        /// </summary>
        private async Task<List<clsUserProfileBag>> GetProfileBagsAndResolveMappedProfiles()
        {
            var profileBags = await DBConn.Table<clsUserProfileBag>().ToListAsync();
            var allProfiles = await GetStoredProfilesAsync();

            foreach (var bag in profileBags)
            {
                await SetMappedProfilesForProfileBag(bag, allProfiles);
            }

            return profileBags;
        }

        /// <summary>
        /// Appends to the bag's existing Profiles without clearing it. The bag is therefore
        /// expected to come fresh from the database, or its profiles would appear twice.
        /// </summary>
        private async Task<List<clsUserProfile>> SetMappedProfilesForProfileBag(
            clsUserProfileBag profileBag,
            List<clsUserProfile>? allProfiles = null)
        {
            allProfiles ??= await GetStoredProfilesAsync();
            var mappedProfiles = await GetMappedUserProfiles(profileBag, allProfiles);

            foreach (var mappedProfile in mappedProfiles)
            {
                profileBag.Profiles.Add(mappedProfile);
            }

            return mappedProfiles;
        }

        /// <summary>
        /// Follows the mapping rows in the order they are returned. A mapping whose ProfileID has
        /// no stored profile is skipped silently, which is how mappings left behind by
        /// RemoveProfileAsync stay harmless.
        /// </summary>
        private async Task<List<clsUserProfile>> GetMappedUserProfiles(
            clsUserProfileBag profileBag,
            List<clsUserProfile>? allProfiles = null)
        {
            var groupMappings = await DBConn.Table<clsUserProfileBagMapping>()
                                         .Where(mapping => profileBag.ID == mapping.BagID)
                                         .ToListAsync();

            Dictionary<int, clsUserProfile> profilesByID = (allProfiles ?? await GetStoredProfilesAsync()).ToDictionary(x => x.ID, x => x);
            List<clsUserProfile> mappedProfiles = new();
            foreach (var profileID in groupMappings.Select(x => x.ProfileID))
            {
                if (profilesByID.TryGetValue(profileID, out var profile))
                {
                    mappedProfiles.Add(profile);
                }
            }

            return mappedProfiles;
        }


        /// <summary>
        /// Bags are matched against the profile's mapping rows, and each returned bag already has
        /// its Profiles resolved.
        /// </summary>
        public async Task<List<clsUserProfileBag>> GetBagsForProfile(clsUserProfile profile)
        {
            var groupMappings = await DBConn.Table<clsUserProfileBagMapping>()
                                         .Where(mapping => profile.ID == mapping.ProfileID)
                                         .ToListAsync();

            var profileBagIDs = groupMappings.Select(x => x.BagID);

            var bags = await GetProfileBagsAndResolveMappedProfiles();
            return bags.Where(x => profileBagIDs.Contains(x.ID)).ToList();
        }

        public Task<List<clsUserProfile>> GetStoredProfilesAsync()
        {
            return DBConn.Table<clsUserProfile>().ToListAsync();
        }

        /// <summary>
        /// Makes the bag's mapping rows match its Profiles collection. It relies on the caller
        /// having saved the profiles first, so each profile's ID is the stored one.
        /// </summary>
        private async Task UpdateUserGroupMappings(clsUserProfileBag profilebag)
        {
            // Fetch existing mappings for the given user profile bag
            ObservableCollection<clsUserProfile> profiles = profilebag.Profiles;
            var bagMappings = await DBConn.Table<clsUserProfileBagMapping>()
                                         .Where(mapping => profilebag.ID == mapping.BagID)
                                         .ToListAsync();

            // An empty collection means the bag should have no mappings, so all of its rows are
            // deleted.
            if (profiles.Count == 0)
            {
                await RemoveUserGroupMappings(bagMappings);
                return;
            }

            // Check if a new mapping needs to be added
            var existingProfileIDs = bagMappings.Select(x => x.ProfileID);
            var newProfileIDs = profiles.Select(x => x.ID);

            // Except yields distinct IDs. Example: stored mappings for profiles {1,3} and a
            // collection holding {1,4} add a row for 4 and delete the row for 3. A profile listed
            // twice still gets only one row.
            var addedProfileIDs = newProfileIDs.Except(existingProfileIDs);
            var removedProfileIDs = existingProfileIDs.Except(newProfileIDs);

            // Add new mappings
            foreach (var addedProfileID in addedProfileIDs)
            {
                clsUserProfileBagMapping newMapping = new clsUserProfileBagMapping()
                {
                    ProfileID = addedProfileID,
                    BagID = profilebag.ID
                };

                await UpdateOrInsertProfileBagMappingsAsync(newMapping);
            }

            // Find the removed user profile from the existing mappings
            foreach (var removedProfileID in removedProfileIDs)
            {
                // The mapping row is looked up in the list already loaded, so its own ID can be
                // used for the delete.
                var removedMapping = bagMappings.Find(mapping => mapping.ProfileID == removedProfileID && mapping.BagID == profilebag.ID);

                if (removedMapping != null)
                {
                    try
                    {
                        await DBConn.DeleteAsync<clsUserProfileBagMapping>(removedMapping.ID);
                    }
                    catch (Exception ex)
                    {
                        _Logger.LogError(ex);
                    }
                }
            }
        }


        /// <summary>
        /// The try wraps the whole loop, so the first failed delete stops the remaining deletions
        /// and is only logged.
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
            catch (Exception ex)
            {
                _Logger.LogError(ex);
            }
        }

        /// <summary>
        /// Mappings are deleted before the bag so that no rows point at a missing bag. The default
        /// bag is then ensured again in case the bag just removed was "Default".
        /// </summary>
        public async Task RemoveProfileBagAsync(clsUserProfileBag profilebag)
        {
            try
            {
                // Remove the mappings
                await DBConn.Table<clsUserProfileBagMapping>().DeleteAsync(x => x.BagID == profilebag.ID);

                await DBConn.DeleteAsync(profilebag);
                await AssureDefaultProfileBagExists();
            }
            catch (Exception ex)
            {
                _Logger.LogError(ex);
            }
        }

        /// <summary>
        /// ID 0 means the profile was never stored, so there is nothing to delete. Its mapping rows
        /// are not touched here.
        /// </summary>
        public async Task RemoveProfileAsync(clsUserProfile profile)
        {
            if (profile.ID == 0)
            {
                return;
            }

            try
            {
                await DBConn.DeleteAsync<clsUserProfile>(profile.ID);
            }
            catch (Exception ex)
            {
                _Logger.LogError(ex);
            }
        }

        /// <summary>
        /// Clears mappings, then profiles, then bags, and recreates an empty Default bag. This
        /// method has no catch, so failures reach the caller.
        /// </summary>
        public async Task RemoveAllProfileData()
        {
            await DBConn.DeleteAllAsync<clsUserProfileBagMapping>();
            await DBConn.DeleteAllAsync<clsUserProfile>();
            await DBConn.DeleteAllAsync<clsUserProfileBag>();

            await AssureDefaultProfileBagExists();
        }

        /// <summary>
        /// The key/value getters either return the whole table or match on Key. When several rows
        /// share a key, the first one found is returned, and null is returned when none matches.
        /// </summary>
        public Task<List<clsStringIntegerKeyVal>> GetStoredStringIntegerValuesAsync()
        {
            return DBConn.Table<clsStringIntegerKeyVal>().ToListAsync();
        }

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
        /// ID 0 marks a row not yet stored, which gets inserted; any other ID is updated in place.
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
            catch (Exception ex)
            {
                _Logger.LogError(ex);
            }
        }

        /// <summary>
        /// Display-only bags are never persisted, not even their profiles. The bag row is written
        /// first so that a new bag has its ID before mappings are built. Profiles are saved next,
        /// so that the mappings use their stored IDs.
        /// </summary>
        public async Task UpdateOrInsertProfileBagAsync(clsUserProfileBag profilebag)
        {
            try
            {
                if (profilebag.IsDisplayBagOnly)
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
            catch (Exception ex)
            {
                _Logger.LogError(ex);
            }
        }

        /// <summary>
        /// Saves only the profile row; bag membership is changed through
        /// UpdateOrInsertProfileBagAsync.
        /// </summary>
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
            catch (Exception ex)
            {
                _Logger.LogError(ex);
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
            catch (Exception ex)
            {
                _Logger.LogError(ex);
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
            catch (Exception ex)
            {
                _Logger.LogError(ex);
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
            catch (Exception ex)
            {
                _Logger.LogError(ex);
            }
        }

        /// <summary>
        /// Returns every stored container startup record.
        /// </summary>
        public async Task<List<MsSqlDockerContainerStartupData>> GetMsSqlDockerContainerStartupData()
        {
            return await DBConn.Table<MsSqlDockerContainerStartupData>().ToListAsync();
        }

        /// <summary>
        /// Looks up one record by container ID, or returns null when there is none.
        /// </summary>
        public async Task<MsSqlDockerContainerStartupData?> GetMsSqlDockerContainerStartupData(string containerID)
        {
            return await DBConn.Table<MsSqlDockerContainerStartupData>().FirstOrDefaultAsync(x => x.ContainerID == containerID);
        }

        public async Task UpdateOrInsertMsSqlDockerContainerStartupData(MsSqlDockerContainerStartupData item)
        {
            try
            {
                if (item.ID != 0)
                {
                    await DBConn.UpdateAsync(item);
                }
                else
                {
                    await DBConn.InsertAsync(item);
                }
            }
            catch (Exception ex)
            {
                _Logger.LogError(ex);
            }
        }

        /// <summary>
        /// Deletes every row with this container ID, with no error handling.
        /// </summary>
        public async Task RemoveMsSqlDockerContainerStartupData(string containerID)
        {
            await DBConn.Table<MsSqlDockerContainerStartupData>().DeleteAsync(x => x.ContainerID == containerID);
        }

        /// <summary>
        /// Combines both project tables, ini projects first and then Docker projects, and attaches
        /// each project's startup settings.
        /// </summary>
        public async Task<List<RecentDevOpsProject>> GetRecentDevOpsProjects()
        {
            var iniProjects = await DBConn.Table<RecentIniDevOpsProject>().ToListAsync();
            var dockerProjects = await DBConn.Table<RecentDockerDevOpsProject>().ToListAsync();

            var allProjects = new List<RecentDevOpsProject>();
            allProjects.AddRange(iniProjects);
            allProjects.AddRange(dockerProjects);

            await InitialiseProjects(allProjects);
            return allProjects;
        }

        /// <summary>
        /// The predicate is translated by sqlite-net into SQL for the table of TProject.
        /// </summary>
        public async Task<List<TProject>> GetRecentDevOpsProjects<TProject>(
            System.Linq.Expressions.Expression<Func<TProject, bool>> predicateExpression)
            where TProject : RecentDevOpsProject, new()
        {
            var projects = await DBConn.Table<TProject>().Where(predicateExpression).ToListAsync();
            await InitialiseProjects(projects);

            return projects;
        }

        private async Task InitialiseProjects(IEnumerable<RecentDevOpsProject> projects)
        {
            foreach (var project in projects)
            {
                await InitialiseProject(project);
            }
        }

        /// <summary>
        /// Null when no HostStartupSettings row has the stored StartupSettingsID.
        /// </summary>
        private async Task InitialiseProject(RecentDevOpsProject project)
        {
            project.StartupSettings = await GetStartupSettings(project.StartupSettingsID);
        }

        private async Task<HostStartupSettings?> GetStartupSettings(int id)
        {
            return await DBConn.Table<HostStartupSettings>().FirstOrDefaultAsync(x => x.ID == id);
        }

        /// <summary>
        /// Dispatches to the typed overload by runtime type. Inside each case the variable has the
        /// derived type, so the more specific overload is chosen instead of this one recursing. Any
        /// other subclass is ignored.
        /// </summary>
        public async Task UpdateOrInsertRecentDevOpsProject(RecentDevOpsProject item)
        {
            switch (item)
            {
                case RecentIniDevOpsProject ini:
                    await UpdateOrInsertRecentDevOpsProject(ini);
                    break;
                case RecentDockerDevOpsProject docker:
                    await UpdateOrInsertRecentDevOpsProject(docker);
                    break;
            }
        }

        /// <summary>
        /// The settings are saved first so that the ID they hold afterwards can be copied into
        /// StartupSettingsID before the project row is written.
        /// </summary>
        public async Task UpdateOrInsertRecentDevOpsProject(RecentIniDevOpsProject item)
        {
            try
            {
                // Handle the startup settings first
                if (item.StartupSettings != null)
                {
                    await UpdateOrInsertHostStartupSettings(item.StartupSettings);
                    item.StartupSettingsID = item.StartupSettings.ID;
                }

                if (item.ID != 0)
                {
                    await DBConn.UpdateAsync(item);
                }
                else
                {
                    await DBConn.InsertAsync(item);
                }
            }
            catch (Exception ex)
            {
                _Logger.LogError(ex);
            }
        }

        /// <summary>
        /// Mirrors the ini overload for Docker projects, with the same order of saving settings
        /// first and then the project.
        /// </summary>
        public async Task UpdateOrInsertRecentDevOpsProject(RecentDockerDevOpsProject item)
        {
            try
            {
                // Handle the startup settings first
                if (item.StartupSettings != null)
                {
                    await UpdateOrInsertHostStartupSettings(item.StartupSettings);
                    item.StartupSettingsID = item.StartupSettings.ID;
                }

                if (item.ID != 0)
                {
                    await DBConn.UpdateAsync(item);
                }
                else
                {
                    await DBConn.InsertAsync(item);
                }
            }
            catch (Exception ex)
            {
                _Logger.LogError(ex);
            }
        }

        /// <summary>
        /// The same ID-based upsert, used only for the settings attached to a project.
        /// </summary>
        private async Task UpdateOrInsertHostStartupSettings(HostStartupSettings item)
        {
            try
            {
                if (item.ID != 0)
                {
                    await DBConn.UpdateAsync(item);
                }
                else
                {
                    await DBConn.InsertAsync(item);
                }
            }
            catch (Exception ex)
            {
                _Logger.LogError(ex);
            }
        }

        /// <summary>
        /// Dispatches like the upsert above; subclasses other than ini and Docker are ignored.
        /// </summary>
        public async Task RemoveRecentDevOpsProject(RecentDevOpsProject project)
        {
            switch (project)
            {
                case RecentIniDevOpsProject ini:
                    await RemoveRecentDevOpsProject(ini);
                    break;
                case RecentDockerDevOpsProject docker:
                    await RemoveRecentDevOpsProject(docker);
                    break;
            }
        }

        /// <summary>
        /// Settings are deleted only when they are loaded on the object. A project whose
        /// StartupSettings is null leaves any settings row it references in place.
        /// </summary>
        public async Task RemoveRecentDevOpsProject(RecentIniDevOpsProject project)
        {
            // First delete the associated startup settings
            if (project.StartupSettings != null)
            {
                await RemoveHostStartupSettings(project.StartupSettings);
            }

            // Then delete the project itself
            await DBConn.Table<RecentIniDevOpsProject>().DeleteAsync(x => x.ID == project.ID);
        }

        /// <summary>
        /// Same order as the ini overload: attached settings first, then the Docker project row by
        /// ID.
        /// </summary>
        public async Task RemoveRecentDevOpsProject(RecentDockerDevOpsProject project)
        {
            // First delete the associated startup settings
            if (project.StartupSettings != null)
            {
                await RemoveHostStartupSettings(project.StartupSettings);
            }

            // Then delete the project itself
            await DBConn.Table<RecentDockerDevOpsProject>().DeleteAsync(x => x.ID == project.ID);
        }

        /// <summary>
        /// Deletes by ID through a query, so a settings ID with no matching row simply deletes
        /// nothing.
        /// </summary>
        private async Task RemoveHostStartupSettings(HostStartupSettings settings)
        {
            await DBConn.Table<HostStartupSettings>().DeleteAsync(x => x.ID == settings.ID);
        }
    }
}
