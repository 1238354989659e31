/*
 * Wraps a Docker daemon client so callers can ping the daemon, list and find containers, pull
 * images, create, start, stop and remove containers, attach to their output and run shell commands
 * inside them. Each public operation except ContainerIsRunning first pings the daemon and returns
 * DaemonOffline if the ping fails. Client exceptions are turned into ErrorData errors rather than
 * thrown. Container lookups share one listing routine that joins containers with the local image
 * list to build a display image name. ContainerIsRunning and StartContainer build on
 * FindContainer, so a start first checks the current state.
 */
using Docker.DotNet;
using Docker.DotNet.Models;
using OneOf.Types;
using SiMon_Common.Extensions;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.ReturnValues;

namespace SiMon_Common.Services.Docker;

public class DockerService : IDockerService
{
    /// <summary>
    /// One client, built in the constructor from a default configuration with no endpoint given,
    /// serves every call.
    /// </summary>
    private readonly DockerClient _Client;

    public DockerService()
    {
        _Client = new DockerClientConfiguration().CreateClient();
    }

    public void InitialiseLocalService()
    {
    }

    public async Task<bool> CheckDockerDaemonRunning()
    {
        // Any exception from the ping is read as the daemon being unreachable.
        try
        {
            await _Client.System.PingAsync();
            return true;
        }
        catch (Exception)
        {
            return false;
        }
    }

    public async Task<FindContainerResult> FindContainer(string id)
    {
        if (!await CheckDockerDaemonRunning()) return new DaemonOffline();
        // TryFetchContainers catches nothing itself, so a client failure after a successful ping
        // propagates out of this method.
        var foundContainers = await TryFetchContainers();

        // Matches by exact equality on the full ID the daemon reports, so an abbreviated ID finds
        // nothing and yields the error below.
        var foundContainer = foundContainers.Find(x => x.ContainerID == id);
        if (foundContainer == null) return new ErrorData($"Did not find container with id {id}", null).AsError();

        return foundContainer;
    }

    
    public async Task<ListContainerResult> ListContainers()
    {
        if (!await CheckDockerDaemonRunning()) return new DaemonOffline();

        return await TryFetchContainers();
    }

    private async Task<List<ContainerInfo>> TryFetchContainers()
    {
        // All local images are fetched once up front so each container is matched to its image in
        // memory rather than with one request per container.
        var images = await _Client.Images.ListImagesAsync(new ImagesListParameters {All = true, Digests = true});

        // Limit caps the listing at 100 containers, so a container outside that listing cannot be
        // found by FindContainer.
        var containers = await _Client.Containers.ListContainersAsync(new ContainersListParameters {Limit = 100});
        var returnContainers = new List<ContainerInfo>();

        foreach (var container in containers)
        {
            var info = new ContainerInfo
            {
                ContainerID = container.ID,
                Created = container.Created,
                State = container.State,
                Status = container.Status
            };

            var imageID = container.ImageID;
            // If no image matches, image is null, the null-conditional comparison below is false,
            // and the name falls back to "unknown?".
            var image = images.FirstOrDefault(x => x.ID == imageID);
            if (image?.RepoDigests.Count > 0)
            {
                var digest = image.RepoDigests[0];
                // Keeps the repository part before the digest, e.g. "repo/app@sha256:…" becomes
                // "repo/app", and with an OCI version label of "2.1" the name becomes
                // "repo/app:2.1".
                var imageName = digest[..digest.IndexOf("@")];
                if (image.Labels != null && image.Labels.TryGetValue("org.opencontainers.image.version", out var version))
                    imageName += ":" + version;

                info.ImageName = imageName;
            }
            else
            {
                info.ImageName = "unknown?";
            }

            returnContainers.Add(info);
        }


        return returnContainers;
    }

    public async Task<DockerResult> CreateImage(string imageIdentifier, string tag = "latest",
        IProgress<JSONMessage>? progress = null, CancellationToken token = default)
    {
        if (!await CheckDockerDaemonRunning()) return new DaemonOffline();

        var imageParameters = new ImagesCreateParameters
        {
            FromImage = imageIdentifier,
            Tag = tag
        };

        // A no-op reporter is substituted so CreateImageAsync always receives a progress instance
        // when the caller passes none.
        if (progress == null)
            progress = new Progress<JSONMessage>();

        try
        {
            // Pulls the image named by FromImage at the given tag; the null argument means no
            // registry credentials are sent.
            await _Client.Images.CreateImageAsync(imageParameters, null, progress, token);
            return new Success();
        }
        catch (Exception e)
        {
            return new ErrorData("Failed to create image", e).AsError();
        }
    }

    private static Dictionary<string, IList<PortBinding>> CreatePortBindingCollection(Dictionary<int, PortBindingData> ports)
    {
        return ports.ToDictionary(x => x.Key.ToString(),
            x => (IList<PortBinding>)new List<PortBinding>
            {
                new()
                {
                    HostIP = x.Value.HostIP,
                    HostPort = x.Value.HostPort.ToString()
                }
            });
    }

    private static Dictionary<string, EmptyStruct> CreatePortBindingsForExposedPorts(Dictionary<int, PortBindingData> ports)
    {
        // Uses the same keys as CreatePortBindingCollection so every bound port is also declared
        // as exposed; the values carry no data.
        return ports.ToDictionary(x => x.Key.ToString() , _ => new EmptyStruct());
    }
    
    public async Task<CreateContainerResult> CreateContainer(string imageIdentifier,
        DockerDatabaseContainerData data)
    {
        if (!await CheckDockerDaemonRunning()) return new DaemonOffline();

        var containerName = data.ContainerName;
        var hostName = data.ContainerHostName;
        var attachOutputs = data.AttachOutputs;
        
        var environmentParams = data.GetEnvironmentParameters();
        var volumeParams = data.GetVolumeParameters();

        var ports = data.PortBindings;
               
        var portBindings = CreatePortBindingCollection(ports);
        var ExposedPorts = CreatePortBindingsForExposedPorts(ports);

        var createParameters = new CreateContainerParameters
        {
            AttachStderr = attachOutputs,
            AttachStdout = attachOutputs,
            Image = imageIdentifier,
            Env = environmentParams,
            ExposedPorts = ExposedPorts,
            HostConfig = new HostConfig
            {
                Binds = volumeParams,
                PortBindings = portBindings
            }
        };

        // Name and hostname are set only when non-blank, leaving the daemon to pick its own values
        // otherwise.
        if (!string.IsNullOrWhiteSpace(containerName))
            createParameters.Name = containerName;

        if (!string.IsNullOrWhiteSpace(hostName)) 
            createParameters.Hostname = hostName;

        CreateContainerResponse? response = null;
        try
        {
            response = await _Client.Containers.CreateContainerAsync(createParameters);
        }
        catch (Exception e)
        {
            return new ErrorData("Failed to create container", e).AsError();
        }

        // Covers a call that returns without throwing but yields no response.
        if (response == null) 
            return new ErrorData("Failed to create container", null).AsError();

        return response.AsSuccess();
    }

    public async Task<DockerAttachResult> AttachOutput(string containerID, CancellationToken token = default)
    {
        
        if (!await CheckDockerDaemonRunning()) return new DaemonOffline();
        
        // Stream keeps the attachment open for output as it is produced, on both stdout and
        // stderr.
        var attachParameters = new ContainerAttachParameters();
        attachParameters.Stdout = true;
        attachParameters.Stderr = true;
        attachParameters.Stream = true;

        try
        {
            // The false argument states the container has no TTY, so stdout and stderr arrive as a
            // multiplexed stream. The stream is not disposed here, so the caller holds it and must
            // dispose it.
            var attachResult = await _Client.Containers.AttachContainerAsync(containerID, false, attachParameters, token);
            return attachResult.AsSuccess();
        }
        catch (Exception e)
        {
            return new ErrorData("Could not attach outputs", e).AsError();
        }
    }

    
    public async Task<OneOf.OneOf<Success<string>, Error<ErrorData>, DaemonOffline>> RunContainerCommand(string containerID, string command, 
        CancellationToken token = default)
    {
        if (!await CheckDockerDaemonRunning()) 
            return new DaemonOffline();

        var cmdParameters = new ContainerExecCreateParameters
        {
            AttachStderr = true,
            AttachStdout = true,
            Cmd = new List<string>() { "/bin/bash", "-c" , command }
        };

        try
        {
        
            var createCommandResult = await _Client.Exec.ExecCreateContainerAsync(containerID,cmdParameters, token);
            using var attachCommandResult =
                await _Client.Exec.StartAndAttachContainerExecAsync(createCommandResult.ID, false, token);

            // Reads both streams until the exec ends; the using above disposes the stream
            // afterwards.
            var (stdOut, stdErr ) = await attachCommandResult.ReadOutputToEndAsync(token);

            // The outcome is judged only by stderr: any non-whitespace text there makes an error
            // carrying that text, even if stdout also has output, and the exit code is not read.
            if (!string.IsNullOrWhiteSpace(stdErr))
                return new ErrorData(stdErr, null).AsError();

            return stdOut.AsSuccess();
        }
        catch (Exception e)
        {
            return new ErrorData("Could not run container command", e).AsError();
        }
        
    }

    public async Task<DockerResult> StartContainer(string containerID, CancellationToken token = default)
    {
        if (!await CheckDockerDaemonRunning())
            return new DaemonOffline();

        var startParameters = new ContainerStartParameters();

        var hasStarted = false;

        try
        {
            // Pings the daemon again through FindContainer; an already running container returns
            // Success without a start request.
            var status = await ContainerIsRunning(containerID);
            // T1 is an error, T2 DaemonOffline and T0 the running flag, so both failure cases
            // return before the flag is read.
            if (status.TryPickT1(out var error, out var containerState))
                return error;
            if (status.TryPickT2(out var daemonOffline, out var running))
                return daemonOffline;

            if (status.TryPickT0(out var isRunning, out _))
                if (isRunning)
                    return new Success();

            hasStarted = await _Client.Containers.StartContainerAsync(containerID, startParameters, token);
        }
        catch (Exception e)
        {
            return new ErrorData("Could not start container", e).AsError();
        }

        // A false result from the start call, with no exception, is reported as an error with no
        // exception attached.
        if (hasStarted)
            return new Success();

        return new ErrorData("Could not start container", null).AsError();
    }

    public async Task<ContainerStatusResult> ContainerIsRunning(string containerID)
    {
        var fetchResult = await FindContainer(containerID);

        if (fetchResult.TryPickT2(out var offline, out var remaining))
            return offline;
        if (fetchResult.TryPickT1(out var error, out _))
            return error;
        
        if (!fetchResult.TryPickT0(out var info, out _))
            return new ErrorData("Invalid container info", null).AsError();

        // Only a state of "running", in any letter case, counts; states such as "exited" or
        // "created" give false.
        return string.Equals(info.State, "running", StringComparison.CurrentCultureIgnoreCase);
    }

    public async Task<DockerResult> StopContainer(string containerID, CancellationToken token = default)
    {
        if (!await CheckDockerDaemonRunning()) return new DaemonOffline();

        var stopParameters = new ContainerStopParameters
        {
            // Specify the maximum time to wait for the container to stop
            WaitBeforeKillSeconds = 30
        };

        var hasStopped = false;

        try
        {
            // Exceptions and a false return both map to the same timeout message, whatever the
            // actual cause.
            hasStopped = await _Client.Containers.StopContainerAsync(containerID, stopParameters, token);
        }
        catch (Exception e)
        {
            return new ErrorData("Timeout while trying to stop container", e).AsError();
        }


        if (hasStopped)
            return new Success();

        return new ErrorData("Timeout while trying to stop container", null).AsError();
    }

    public async Task<DockerResult> RemoveContainer(string containerID, CancellationToken token = default)
    {
        if (!await CheckDockerDaemonRunning()) return new DaemonOffline();

        var removeParameters = new ContainerRemoveParameters
        {
            RemoveVolumes = false // If set to false, volumes will not be removed
        };

        try
        {
            // Force is not set, so the daemon refuses to remove a running container; stop it with
            // StopContainer first.
            await _Client.Containers.RemoveContainerAsync(containerID, removeParameters, token);
            return new Success();
        }
        catch (Exception e)
        {
            return new ErrorData("Timeout while trying to stop container", e).AsError();
        }
    }
}
