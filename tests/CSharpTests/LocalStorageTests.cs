/*
 * Each test runs SiMon_Common's SQLiteLocalStorageHandler against its own database file in a new
 * temporary folder, opened before the test and closed and deleted after it through IAsyncLifetime.
 * The tests write profiles, profile groups (bags), key-value settings, recent projects and
 * container startup data, then read them back, in one case after closing and reopening the file so
 * the values must come from disk. Along the way they pin rules of the store: a Default bag is
 * present in a new file and made again when removed, a profile in no group falls into it,
 * display-only bags are not written, and removing an item removes what belongs to it.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using SiMon_Classes;
using SiMon_Common.Models;
using SiMon_Common.Services.Docker;
using SiMon_Common.Utility;
using Xunit;

namespace CSharpTests
{
    /// <summary>
    /// SiMon_Common's SQLite local store (SQLiteLocalStorageHandler) on a database file of its own per test.
    /// </summary>
    public class LocalStorageTests : IAsyncLifetime
    {
        /// <summary>
        /// The Guid gives each test its own folder, since xUnit makes a new class instance per
        /// test, so tests never share a database file.
        /// </summary>
        private readonly string _DatabasePath = Path.Combine(Path.GetTempPath(), "LocalStorageTests_" + Guid.NewGuid().ToString("N"), "store.db3");
        private SQLiteLocalStorageHandler _Store;

        /// <summary>
        /// xUnit calls this before each test; the handler it returns is the one every test method
        /// works on.
        /// </summary>
        public async Task InitializeAsync() => _Store = await SQLiteLocalStorageHandler.InitialiseDatabaseAsync(_DatabasePath);

        public async Task DisposeAsync()
        {
            // The connection is closed first so the database file is released before its folder is
            // removed.
            await _Store.CloseDatabaseConnection();
            Directory.Delete(Path.GetDirectoryName(_DatabasePath), true);
        }

        [Fact]
        public async Task ProfilesGroupsAndTheirMappingAreStoredInTheFile()
        {
            var profile = clsUserProfile.CreateUser("admin", "PC1", false, "PC1 admin", "Prod");
            // Saving a profile that belongs to no bag is what puts it into the Default bag checked
            // next.
            await _Store.UpdateOrInsertProfileAsync(profile);

            // A profile in no group lands in the default group.
            var defaultBag = Assert.Single(await _Store.GetStoredProfileBagsAsync());
            Assert.Equal("Default", defaultBag.BagName);
            Assert.Equal(profile.ID, Assert.Single(defaultBag.Profiles).ID);

            // A new bag holding the already stored profile; saving it adds a Prod mapping while
            // the Default mapping stays, so the profile now sits in two bags.
            var prod = new clsUserProfileBag { BagName = "Prod" };
            prod.Profiles.Add(profile);
            await _Store.UpdateOrInsertProfileBagAsync(prod);
            Assert.Equal(new[] { "Default", "Prod" }, (await _Store.GetBagsForProfile(profile)).Select(x => x.BagName).OrderBy(x => x));

            // Read anew from the file: the profile is listed once although two groups hold it.
            await _Store.CloseDatabaseConnection();
            // The handler is replaced by a new one on the same file, and DisposeAsync later closes
            // this new one.
            _Store = await SQLiteLocalStorageHandler.InitialiseDatabaseAsync(_DatabasePath);
            var container = await _Store.GetStoredProfileContainerAsync();
            Assert.Equal("PC1 admin", Assert.Single(container.Profiles).DisplayName);
            // Two bags but one profile and no profile outside a bag show the shared profile is not
            // counted twice.
            Assert.Equal(2, container.ProfileBags.Count);
            Assert.Empty(container.ProfilesWithoutBag);

            // Taking the profile out of a group removes only that mapping.
            prod = (await _Store.GetStoredProfileBagsAsync()).Single(x => x.BagName == "Prod");
            // Clearing Profiles and saving the bag again drops only the Prod mapping, so the
            // profile is left in Default alone.
            prod.Profiles.Clear();
            await _Store.UpdateOrInsertProfileBagAsync(prod);
            Assert.Equal("Default", Assert.Single(await _Store.GetBagsForProfile(profile)).BagName);
        }

        [Fact]
        public async Task SettingsAreUpdatedUnderTheirKey()
        {
            // Integer, string and bool settings each have their own insert and read methods, all
            // keyed by a string.
            await _Store.UpdateOrInsertStringIntValueAsync(new clsStringIntegerKeyVal { Key = "TimeoutLoginAttempt", Value = 10 });
            await _Store.UpdateOrInsertStringStringValueAsync(new clsStringStringKeyVal { Key = "Localisation", Value = "de-DE" });
            await _Store.UpdateOrInsertStringBoolValueAsync(new clsStringBoolKeyVal { Key = "AnimatedDialogs", Value = true });

            var stored = await _Store.GetStoredStringIntegerValueAsync("TimeoutLoginAttempt");
            // The value read back is changed and saved under the same key; the single row holding
            // 30 below shows this updated the row instead of adding a second one.
            stored.Value = 30;
            await _Store.UpdateOrInsertStringIntValueAsync(stored);

            Assert.Equal(30, Assert.Single(await _Store.GetStoredStringIntegerValuesAsync()).Value);
            Assert.Equal("de-DE", (await _Store.GetStoredStringStringValueAsync("Localisation")).Value);
            Assert.True((await _Store.GetStoredStringBoolValueAsync("AnimatedDialogs")).Value);
            // An unknown key gives null rather than an exception.
            Assert.Null(await _Store.GetStoredStringIntegerValueAsync("Unknown"));
        }

        [Fact]
        public async Task RecentProjectsKeepTheirHostStartupSettings()
        {
            // Only the ini project carries HostStartupSettings; reading both back keeps each
            // concrete type and the ini project's settings.
            RecentDevOpsProject ini = new RecentIniDevOpsProject
            {
                DBFilePath = "/data/simon.ini",
                LastTimeOpened = new DateTime(2024, 5, 1),
                StartupSettings = new HostStartupSettings { GlobalDebugMode = 5, Silent = true }
            };
            RecentDevOpsProject docker = new RecentDockerDevOpsProject { ContainerID = "c0ffee", LastTimeOpened = new DateTime(2024, 5, 2) };
            await _Store.UpdateOrInsertRecentDevOpsProject(ini);
            await _Store.UpdateOrInsertRecentDevOpsProject(docker);

            var projects = await _Store.GetRecentDevOpsProjects();
            var storedIni = Assert.IsType<RecentIniDevOpsProject>(projects.Single(x => x is RecentIniDevOpsProject));
            Assert.Equal(5, storedIni.StartupSettings.GlobalDebugMode);
            Assert.True(storedIni.StartupSettings.Silent);
            Assert.Null(projects.OfType<RecentDockerDevOpsProject>().Single().StartupSettings);
            // The generic overload filters by project type and by the given predicate.
            Assert.Equal("c0ffee", Assert.Single(await _Store.GetRecentDevOpsProjects<RecentDockerDevOpsProject>(x => x.ContainerID == "c0ffee")).ContainerID);

            // Removing a project removes its startup settings with it.
            await _Store.RemoveRecentDevOpsProject(storedIni);
            Assert.IsType<RecentDockerDevOpsProject>(Assert.Single(await _Store.GetRecentDevOpsProjects()));
            // DBConn gives direct table access; zero rows show the removed ini project's settings
            // were deleted with it, and the docker project stored none.
            Assert.Equal(0, await _Store.DBConn.Table<HostStartupSettings>().CountAsync());
        }

        [Fact]
        public async Task ContainerDataIsFoundUpdatedAndRemovedByContainerID()
        {
            var first = new MsSqlDockerContainerStartupData { ContainerID = "a1", ContainerPort = 1433, Username = "simon" };
            await _Store.UpdateOrInsertMsSqlDockerContainerStartupData(first);
            await _Store.UpdateOrInsertMsSqlDockerContainerStartupData(new MsSqlDockerContainerStartupData { ContainerID = "b2", ContainerPort = 1434 });

            // The same object is saved again after its port changes; reading a1 then gives 1500,
            // so the row was matched by ContainerID and updated.
            first.ContainerPort = 1500;
            await _Store.UpdateOrInsertMsSqlDockerContainerStartupData(first);
            Assert.Equal(1500, (await _Store.GetMsSqlDockerContainerStartupData("a1")).ContainerPort);

            await _Store.RemoveMsSqlDockerContainerStartupData("a1");
            Assert.Null(await _Store.GetMsSqlDockerContainerStartupData("a1"));
            // After a1 is removed only b2 is left, so removal touched only the named container.
            Assert.Equal("b2", Assert.Single(await _Store.GetMsSqlDockerContainerStartupData()).ContainerID);
        }

        [Fact]
        public async Task TheDefaultGroupIsMadeAgainWhenRemoved()
        {
            // A new file holds only the Default bag.
            var defaultBag = Assert.Single(await _Store.GetStoredProfileBagsAsync());
            await _Store.RemoveProfileBagAsync(defaultBag);
            var madeAgain = Assert.Single(await _Store.GetStoredProfileBagsAsync());
            Assert.Equal("Default", madeAgain.BagName);
            // A different ID shows the removed bag was deleted and a new Default bag made in its
            // place.
            Assert.NotEqual(defaultBag.ID, madeAgain.ID);

            await _Store.UpdateOrInsertProfileAsync(clsUserProfile.CreateUser("admin", "PC1", false));
            // Removing all profile data empties the profiles yet leaves a Default bag.
            await _Store.RemoveAllProfileData();
            Assert.Empty(await _Store.GetStoredProfilesAsync());
            Assert.Equal("Default", Assert.Single(await _Store.GetStoredProfileBagsAsync()).BagName);
        }

        [Fact]
        public async Task DisplayOnlyGroupsAndTheirProfilesAreNotWritten()
        {
            // A display-only bag holding a new profile; saving it writes neither the bag nor the
            // profile, so the store still has no profiles and only Default.
            var shown = new clsUserProfileBag { BagName = "Latest logins", IsDisplayBagOnly = true };
            shown.Profiles.Add(clsUserProfile.CreateUser("admin", "PC2", true));
            await _Store.UpdateOrInsertProfileBagAsync(shown);

            Assert.Empty(await _Store.GetStoredProfilesAsync());
            Assert.Equal("Default", Assert.Single(await _Store.GetStoredProfileBagsAsync()).BagName);
        }
    }
}
