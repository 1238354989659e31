/*
 * Logs a stored profile in to a running HostStandIn through ProfileLoginService, with storage,
 * dialogs and the credential store replaced by Fake proxies whose recorded calls the tests
 * inspect. The fixture starts one host for the whole class with a single user; each test gets a
 * new service and new fakes, and may change the password the dialog returns before logging in. The
 * tests check the login result, the notification texts shown and the passwords written to the
 * credential store, and the last test checks parsing of extended startup strings on its own.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Simon_MobileAppWebsocketVBHandler;
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Models;
using SiMon_Common.ReturnValues;
using SiMon_Common.Services;
using SiMonHost;
using Xunit;

namespace CSharpTests
{
    /// <summary>
    /// The host stand-in on 127.0.0.1 with a free port and one user, demo/demo, shared by the profile login tests.
    /// </summary>
    public sealed class HostStandInFixture : IDisposable
    {
        public HostStandInFixture()
        {
            // The port is kept so the test profile can be pointed at this host.
            Port = RouterTests.FreePort();
            var settings = new HostSettings { Port = Port };
            settings.Users.Add(new HostUser { Username = "demo", Password = "demo", StartupSchema = "Main", XamlTag = "demo" });
            Host = new HostStandIn(settings);
            Host.Start();
        }

        public int Port { get; }
        public HostStandIn Host { get; }

        public void Dispose() => Host.Dispose();
    }

    /// <summary>
    /// SiMon_Common's ProfileLoginService with ProfileStringService: a startup string names a stored profile, the password
    /// comes from the credential store or the dialog, and the login goes to the host through DefaultHostLoginService.
    /// </summary>
    public class ProfileLoginTests : IClassFixture<HostStandInFixture>
    {
        private readonly HostStandInFixture _Host;
        private readonly Fake _Dialogs;
        private readonly Fake _CredentialStore;
        private readonly ProfileLoginService _Service;
        private PasswordDialogResult _DialogAnswer = new PasswordInput("demo", true);

        public ProfileLoginTests(HostStandInFixture host)
        {
            _Host = host;
            // The profile's display name "Demo host" is what the startup strings below name, and
            // its port is the fixture's.
            var profile = clsUserProfile.CreateUser("demo", "127.0.0.1", false, "Demo host", "No group", false, host.Port);

            var (storage, storageFake) = Fake.Of<ILocalStorageService>();
            storageFake.On(nameof(ILocalStorageService.GetUserProfiles), _ => Task.FromResult(new List<clsUserProfile> { profile }))
                       .On(nameof(ILocalStorageService.GetStoredTimeoutSetting), args => Task.FromResult((int)args[1]));
            ISimonDialogService dialogs;
            (dialogs, _Dialogs) = Fake.Of<ISimonDialogService>();
            _Dialogs.On(nameof(ISimonDialogService.SendNotification), _ => Task.FromResult(true))
                    .On(nameof(ISimonDialogService.SendPasswordRequest), _ => Task.FromResult(_DialogAnswer));
            ICredentialHandler credentialStore;
            (credentialStore, _CredentialStore) = Fake.Of<ICredentialHandler>();
            // TryReadCredential always answers false, so every password comes from the dialog.
            _CredentialStore.On(nameof(ICredentialHandler.TryReadCredential), _ => false)
                            .On(nameof(ICredentialHandler.WriteCredential), _ => null);

            _Service = new ProfileLoginService(dialogs, storage, new ProfileStringService(), new DefaultCredentialService(credentialStore),
                                               new DefaultHostLoginService("127.0.0.1", 1, 80));
        }

        /// <summary>
        /// Notifications yields the first argument of each SendNotification call, StoredPasswords
        /// the third argument of each WriteCredential call.
        /// </summary>
        private IEnumerable<object> Notifications => _Dialogs.Calls.Where(x => x.Method == nameof(ISimonDialogService.SendNotification)).Select(x => x.Arguments[0]);
        private IEnumerable<object> StoredPasswords => _CredentialStore.Calls.Where(x => x.Method == nameof(ICredentialHandler.WriteCredential)).Select(x => x.Arguments[2]);

        [Fact]
        public async Task StartupStringLogsTheStoredProfileInAndRemembersThePassword()
        {
            ProfileLoginResults result = await _Service.LoginProfileByProfileName("Demo host");

            Assert.True(result.LoginResult.WasSuccessful, result.LoginResult.UnsuccessfulReason.ToString());
            Assert.Equal(("Main", "demo"), (result.LoginResult.StartupSchema, result.LoginResult.UserXamlTag));
            Assert.Equal("Demo host", result.Profile.DisplayName);
            // Two WriteCredential calls, each with "demo" as third argument, show the accepted
            // password was written.
            Assert.Equal(new object[] { "demo", "demo" }, StoredPasswords);
            // The socket of the successful login is closed here so it does not stay open past the
            // test.
            result.LoginResult.ResultingSocket.ManuallyClose();
        }

        [Fact]
        public async Task ARefusedPasswordIsNotRemembered()
        {
            _DialogAnswer = new PasswordInput("wrong", true);

            var result = await _Service.LoginProfileByProfileName("Demo host");

            Assert.False(result.LoginResult.WasSuccessful);
            // The refused login brings exactly one notification with this text and no write to the
            // credential store.
            Assert.Equal(new object[] { "Login not successful" }, Notifications);
            Assert.Empty(StoredPasswords);
        }

        [Fact]
        public async Task UnknownProfileOrCancelledPasswordEndBeforeTheLogin()
        {
            var unknown = await _Service.LoginProfileByProfileName("Other host");
            Assert.Null(unknown.Profile);
            Assert.Equal(UnsuccessfulHostRequestReason.CouldNotDecodeRsaPublicKey, unknown.LoginResult.UnsuccessfulReason);
            Assert.Equal(new object[] { "Profile not found" }, Notifications);

            // A cancelled dialog ends the attempt with its own reason, and again nothing is
            // written to the credential store.
            _DialogAnswer = Cancelled.Default;
            var cancelled = await _Service.LoginProfileByProfileName("Demo host");
            Assert.Equal(UnsuccessfulHostRequestReason.CouldNotAqcuirePassword, cancelled.LoginResult.UnsuccessfulReason);
            Assert.Empty(StoredPasswords);
        }

        [Fact]
        public void ExtendedStartupStringsNameLoginHostPortAndType()
        {
            var strings = new ProfileStringService();
            // The /1 suffix gives Extended and /0 gives Simple, and with no port given the parsed
            // port is 80; a plain display name is not an extended match and parses to null.
            Assert.Equal(new ProfileParams("bob", "pc1", UserProfileType.Extended, 1433), strings.GetExtendedMatch("bob@pc1:1433/1"));
            Assert.Equal(new ProfileParams("bob", "pc1", UserProfileType.Simple, 80), strings.GetExtendedMatch("bob@pc1/0"));
            Assert.False(strings.IsExtendedMatch("Demo host"));
            Assert.Null(strings.GetExtendedMatch("Demo host"));
        }
    }
}
