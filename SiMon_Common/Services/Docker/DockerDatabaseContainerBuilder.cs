/*
 * Collects container settings through chainable setters and turns them into a
 * DockerDatabaseContainerData snapshot. Each setter returns the derived builder type, so base and
 * subclass setters can be chained in one expression. Volumes, environment variables and port
 * bindings are keyed dictionaries, so setting the same key twice keeps only the last value.
 * Subclasses implement Build by calling BuildBasicDataItem, and the resulting data object formats
 * each dictionary into the strings passed to Docker.
 */
using SiMon_Common.Interfaces.Builder;
using System.Collections.Generic;
using System.Linq;

namespace SiMon_Common.Services.Docker;

/// <summary>
/// The self-referencing constraint lets the setters return TConcrete, so a chain started with a
/// base setter can continue with subclass-only setters.
/// </summary>
public abstract class DockerDatabaseContainerBuilder<TConcrete> : IDockerDatabaseContainerBuilder<TConcrete>
    where TConcrete : DockerDatabaseContainerBuilder<TConcrete>
{
    protected string _ContainerName = string.Empty;
    protected string _ContainerHostName = string.Empty;

    protected readonly Dictionary<string, VolumeData> _Volumes = new();
    protected readonly Dictionary<string, EnvironmentVariableData> _EnvironmentVariables = new();
    /// <summary>
    /// Keyed by container port, so each container port has one host binding; a later SetPortBinding
    /// for the same port replaces the earlier one.
    /// </summary>
    protected readonly Dictionary<int, PortBindingData> _PortBindings = new();

    protected bool _AttachOutputs;
    protected bool _RemoveContainerAtShutdown;

    protected DockerDatabaseContainerBuilder()
    {

    }

    public abstract DockerDatabaseContainerData Build();

    /// <summary>
    /// Called by each subclass's Build; it gathers all shared settings into one new data object.
    /// </summary>
    protected DockerDatabaseContainerData BuildBasicDataItem()
    {
        DockerDatabaseContainerData item =
            new DockerDatabaseContainerData()
            {
                ContainerName = _ContainerName,
                ContainerHostName = _ContainerHostName,
                AttachOutputs = _AttachOutputs,
                RemoveAtShutdown = _RemoveContainerAtShutdown
            };

        // Entries are copied into the item's own dictionaries, so further setter calls on the
        // builder do not change an item that was already built.
        foreach (var (key, value) in _Volumes)
            item.Volumes[key] = value;

        foreach (var (key, value) in _EnvironmentVariables)
            item.EnvironmentVariables[key] = value;

        foreach (var (key, value) in _PortBindings)
            item.PortBindings[key] = value;

        return item;
    }

    public TConcrete SetContainerName(string name)
    {
        _ContainerName = name;
        // The cast is valid because TConcrete is constrained to derive from this class, which
        // allows the fluent chain to keep the subclass type.
        return (TConcrete)this;
    }

    public TConcrete SetContainerHostName(string name)
    {
        _ContainerHostName = name;
        return (TConcrete)this;
    }

    public TConcrete SetEnvironmentVariable(string key, string value)
    {
        _EnvironmentVariables[key] = new EnvironmentVariableData(value);
        return (TConcrete)this;
    }

    public TConcrete SetPortBinding(int containerPort, int hostPort, string hostIP = "localhost")
    {
        _PortBindings[containerPort] = new PortBindingData(hostIP, hostPort);
        return (TConcrete)this;
    }

    public TConcrete SetVolume(string containerPath, string hostPath, bool removeWhenContainerIsRemoved = false)
    {
        _Volumes[containerPath] = new VolumeData(hostPath, removeWhenContainerIsRemoved);
        return (TConcrete)this;
    }

    public TConcrete AttachOutputs(bool attach = true)
    {
        _AttachOutputs = attach;
        return (TConcrete)this;
    }

    public TConcrete RemoveContainerAtShutdown(bool remove = true)
    {
        _RemoveContainerAtShutdown = remove;
        return (TConcrete)this;
    }
}

public class DockerDatabaseContainerData
{
    public required string ContainerName { get; init; }
    public required string ContainerHostName { get; init; }

    public List<string> GetVolumeParameters()
        => Volumes.Select(x => $"{x.Value.Path}:{x.Key}").ToList();

    public List<string> GetPortBindingParameters()
        => PortBindings.Select(x => $"{x.Value.HostPort}:{x.Key}").ToList();

    public List<string> GetEnvironmentParameters()
        => EnvironmentVariables.Select(x => $"{x.Key}={x.Value.Data}").ToList();

    public Dictionary<string, VolumeData> Volumes { get; } = new Dictionary<string, VolumeData>();
    public Dictionary<string, EnvironmentVariableData> EnvironmentVariables { get; } = new Dictionary<string, EnvironmentVariableData>();
    public Dictionary<int, PortBindingData> PortBindings { get; } = new Dictionary<int, PortBindingData>();

    public bool AttachOutputs { get; init; }
    public bool RemoveAtShutdown { get; init; }
}

public record VolumeData(string Path, bool RemoveWhenContainerIsRemoved = false);
public record EnvironmentVariableData(string Data);
public record PortBindingData(string HostIP, int HostPort);
