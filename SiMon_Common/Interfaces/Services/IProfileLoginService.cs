/*
 * Logs a user profile in, given either the profile itself or a profile string, with optional host
 * login options.
 */
using Simon_MobileAppWebsocketVBHandler;
using SiMon_Classes;
using SiMon_Common.Models;

namespace SiMon_Common.Interfaces.Services;

public interface IProfileLoginService
{
    Task<ProfileLoginResults> LoginProfileByProfileName(string profileString, clsHostLoginOptions? options = null);
    Task<ProfileLoginResults> LoginProfile(clsUserProfile profile, clsHostLoginOptions? options = null);
}
