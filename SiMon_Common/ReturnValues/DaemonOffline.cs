namespace SiMon_Common.ReturnValues;

/// <summary>
/// The Docker engine could not be reached.
/// </summary>
public record DaemonOffline;
