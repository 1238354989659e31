using SiMon_Classes;
using SQLite;

namespace SiMon_Common.Models;

/// <summary>
/// A DevOps project opened before, with the host startup settings it was opened with. The settings
/// are stored in their own table and linked by StartupSettingsID.
/// </summary>
public abstract class RecentDevOpsProject
{
    [PrimaryKey, AutoIncrement]
    public int ID { get; set; }
    public DateTime LastTimeOpened { get; set; }
    public int StartupSettingsID { get; set; }
    [Ignore]
    public HostStartupSettings? StartupSettings { get; set; }
}

/// <summary>
/// A project whose database settings come from an .ini or .jini file.
/// </summary>
public class RecentIniDevOpsProject : RecentDevOpsProject
{
    public string DBFilePath { get; set; } = string.Empty;
}

/// <summary>
/// A project whose database runs in a Docker container.
/// </summary>
public class RecentDockerDevOpsProject : RecentDevOpsProject
{
    public string ContainerID { get; set; } = string.Empty;
    [Ignore]
    public bool ContainerIsRunning { get; set; }
}
