using Docker.DotNet.Models;
using SiMon_Common.ReturnValues;
using SiMon_Common.Services.Docker;

namespace SiMon_Common.Interfaces.Services;

/// <summary>
/// Runs one SQL Server container as the database of an offline host: creates or adopts it,
/// initialises its databases and hands out its connection settings.
/// </summary>
public interface IMsSqlDockerDatabaseService
{
    string CurrentActiveContainerID { get; }
    bool ContainerHasBeenStarted { get; }
    Task<DockerResult> PullImage(IProgress<JSONMessage>? progress = null, CancellationToken token = default);
    void SetDBUserCredentials(string loginname, string password);
    CreateScriptDirectoryResult CreateSqlScriptDirectory();
    Task<RunningContainerResult> GetRunningMsSqlServerContainers();
    Task<StartContainerResult> SelectContainerAsDBContainer(MsSqlDockerContainerStartupData data, CancellationToken token = default);
    Task<StartContainerResult> CreateAndStartContainer(DockerDatabaseContainerData data, CancellationToken token = default);
    Task<ContainerStatusResult> ContainerIsRunning();
    Task<DockerResult> RunInitScript(CancellationToken token = default);
    Task<DockerResult> CheckHealth(CancellationToken token = default);
    Task<DatabaseSettingsResult> GetDatabaseSettings(string containerID);
    Task CleanUp();
}
