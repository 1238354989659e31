using SiMon_Classes;

namespace SiMon_Common.Models;

/// <summary>
/// The parts of an extended profile string login@host[:port]/type.
/// </summary>
public record ProfileParams(string LoginName, string HostIdentifier, UserProfileType ProfileType, int Port);
