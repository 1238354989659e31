/*
 * Declares the life of a container: pull an image, create a container from
 * DockerDatabaseContainerData, start it, run commands in it, check whether it runs, stop it and
 * remove it. Calls that may take long accept a CancellationToken.
 */
using Docker.DotNet.Models;
using OneOf;
using OneOf.Types;
using SiMon_Common.ReturnValues;
using SiMon_Common.Services.Docker;

namespace SiMon_Common.Interfaces.Services;

/// <summary>
/// Talks to the local Docker engine; every call reports DaemonOffline when the engine is not reachable.
/// </summary>
public interface IDockerService
{
    Task<FindContainerResult> FindContainer(string id);
    Task<ListContainerResult> ListContainers();
    /// <summary>
    /// Progress receives the engine's JSON messages while the image is pulled; the tag is "latest"
    /// unless given.
    /// </summary>
    Task<DockerResult> CreateImage(string imageIdentifier, string tag = "latest", IProgress<JSONMessage>? progress = null, CancellationToken token = default);
    Task<CreateContainerResult> CreateContainer(string imageIdentifier, DockerDatabaseContainerData data);
    /// <summary>
    /// Success carries a string, a failure carries ErrorData, and DaemonOffline is a case of its
    /// own.
    /// </summary>
    Task<OneOf<Success<string>, Error<ErrorData>, DaemonOffline>> RunContainerCommand(string containerID, string command, CancellationToken token = default);
    Task<DockerResult> StartContainer(string containerID, CancellationToken token = default);
    Task<ContainerStatusResult> ContainerIsRunning(string containerID);
    Task<DockerResult> StopContainer(string containerID, CancellationToken token = default);
    Task<DockerResult> RemoveContainer(string containerID, CancellationToken token = default);
}
