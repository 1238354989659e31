namespace SiMon_Common.Models;

/// <summary>
/// The local version and the one offered online.
/// </summary>
public record VersionUpdate(Version CurrentVersion, Version UpdatedVersion);
