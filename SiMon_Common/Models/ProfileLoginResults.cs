using Simon_MobileAppWebsocketVBHandler;
using SiMon_Classes;

namespace SiMon_Common.Models;

/// <summary>
/// The profile a login was tried with (null when none was found) and the host's answer.
/// </summary>
public record ProfileLoginResults(clsUserProfile? Profile, clsHostLoginResultArgs LoginResult);
