using SiMon_Common.Services.Docker;

namespace SiMon_Common.Interfaces.Builder;

/// <summary>
/// Collects the settings of a database container; each setter returns the builder itself.
/// </summary>
public interface IDockerDatabaseContainerBuilder<TConcrete>
{
    DockerDatabaseContainerData Build();
    TConcrete SetContainerName(string name);
    TConcrete SetContainerHostName(string name);
    TConcrete SetEnvironmentVariable(string key, string value);
    TConcrete SetPortBinding(int containerPort, int hostPort, string hostIP = "localhost");
    TConcrete SetVolume(string containerPath, string hostPath, bool removeWhenContainerIsRemoved = false);
    TConcrete AttachOutputs(bool attach = true);
    TConcrete RemoveContainerAtShutdown(bool remove = true);
}

/// <summary>
/// Adds the SQL Server settings: SA password, database port, data and script folders.
/// </summary>
public interface IDockerMsSqlServerDatabaseContainerBuilder : IDockerDatabaseContainerBuilder<DockerMsSqlServerDatabaseContainerBuilder>
{
    DockerMsSqlServerDatabaseContainerBuilder SetSAPassword(string password);
    DockerMsSqlServerDatabaseContainerBuilder SetDatabasePort(int databasePort);
    DockerMsSqlServerDatabaseContainerBuilder SetDefaultDatabasePort();
    DockerMsSqlServerDatabaseContainerBuilder SetDataVolume(string hostPath);
    DockerMsSqlServerDatabaseContainerBuilder SetScriptVolume(string hostPath, bool removeWhenContainerIsRemoved = false);
}
