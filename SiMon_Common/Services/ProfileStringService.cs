/*
 * Recognises profile strings and splits the extended form loginname@hostname[:port]/type into a
 * ProfileParams. The simple check only requires non-blank text. The extended check and the parse
 * share one regex, which is not anchored, so a match anywhere in the string counts.
 */
using System.Text.RegularExpressions;

using SiMon_Common.Interfaces.Services;
using SiMon_Common.Models;

using SiMon_Classes;

namespace SiMon_Common.Services;

public class ProfileStringService
	: IProfileStringService
{
	/// <summary>
	/// The lazy groups stop at the first '@' and then at an optional ':port' followed by '/'. For
	/// example, "a@b@c:1433/1" gives login "a", host "b@c", port 1433 and type 1.
	/// </summary>
	private readonly Regex _ExtendedProfileStringRegex = new Regex("(?<loginname>.+?)@(?<hostname>.+?)(:(?<port>[0-9]+))?/(?<profiletype>[01])");


	public bool IsSimpleMatch(string profileString)
	{
		return !string.IsNullOrWhiteSpace(profileString);
	}


	public bool IsExtendedMatch(string profileString)
	{
		if (string.IsNullOrWhiteSpace(profileString)) return false;

		return _ExtendedProfileStringRegex.IsMatch(profileString);
	}


	public ProfileParams? GetExtendedMatch(string profileString)
	{
		var matchResult = _ExtendedProfileStringRegex.Match(profileString);
		if (!matchResult.Success) return null;

		var loginname = "";
		var hostname = "";
		var profiletype = UserProfileType.Simple;
		var port = 80;
		var matchGroups = matchResult.Groups;
		if (matchGroups.TryGetValue("loginname", out var loginnameGroup))
		{
			if (loginnameGroup?.Value is { } loginnameString)
			{
				loginname = loginnameString;
			}
		}
		if (matchGroups.TryGetValue("hostname", out var hostnameGroup))
		{
			if (hostnameGroup?.Value is { } hostnameString)
			{
				hostname = hostnameString;
			}
		}
		if (matchGroups.TryGetValue("profiletype", out var profileTypeGroup))
		{
			if (profileTypeGroup?.Value is { } profileTypeString)
			{
				profiletype = profileTypeString is "1" ? UserProfileType.Extended : UserProfileType.Simple;
			}
		}
		// The port group always exists in the pattern but may not take part in a match. In that
		// case its Value is empty, int.TryParse fails and the port stays 80, as with
		// "admin@host/0".
		if (matchGroups.TryGetValue("port", out var portGroup))
		{
			if (portGroup?.Value is { } portString && int.TryParse(portString, out var parsedPort))
			{
				port = parsedPort;
			}
		}

		return new ProfileParams(loginname, hostname, profiletype, port);
	}
}
