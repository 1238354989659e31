/*
 * Row model stored through SQLite attributes, holding the name, host name, port and credentials
 * for an MS SQL container, keyed by its Docker container ID.
 */
using SQLite;

namespace SiMon_Common.Services.Docker;

public class MsSqlDockerContainerStartupData
{
    /// <summary>
    /// The database assigns ID on insert.
    /// </summary>
    [AutoIncrement] [PrimaryKey] public int ID { get; set; }

    [Indexed] public string ContainerID { get; set; } = string.Empty;

    public string ContainerName { get; set; } = string.Empty;
    public string ContainerHostName { get; set; } = string.Empty;

    public int ContainerPort { get; set; }

    public string SAPassword { get; set; } = string.Empty;
    public string Username { get; set; } = string.Empty;
    public string Password { get; set; } = string.Empty;

    //timestamp for last update
    public DateTime LastUpdate { get; set; }
}
