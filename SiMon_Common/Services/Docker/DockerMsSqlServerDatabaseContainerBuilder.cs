/*
 * Preconfigures a SQL Server container. The constructor accepts the EULA through an environment
 * variable, sets a random GUID as the SA password and binds container port 1433 to host port 1433.
 * The specialised setters write to the same keys, so calling them afterwards replaces these
 * defaults instead of adding to them.
 */
using SiMon_Common.Interfaces.Builder;
using System;
using System.Collections.Generic;

namespace SiMon_Common.Services.Docker;

public class DockerMsSqlServerDatabaseContainerBuilder
    : DockerDatabaseContainerBuilder<DockerMsSqlServerDatabaseContainerBuilder>,
      IDockerMsSqlServerDatabaseContainerBuilder
{
    private static readonly Dictionary<string, string> _DefaultEnvironmentVariables = new()
    {
        {"ACCEPT_EULA", "Y" }
    };

    public DockerMsSqlServerDatabaseContainerBuilder() : base()
    {
        foreach (var (key, value) in _DefaultEnvironmentVariables)
            SetEnvironmentVariable(key, value);

        // Each builder gets a different random password unless SetSAPassword is called afterwards.
        SetSAPassword(Guid.NewGuid().ToString());
        SetDefaultDatabasePort();
    }

    public override DockerDatabaseContainerData Build() => BuildBasicDataItem();

    public DockerMsSqlServerDatabaseContainerBuilder SetSAPassword(string password)
    {
        // The same value is written under both variable names so that they stay equal.
        SetEnvironmentVariable("SA_PASSWORD", password);
        SetEnvironmentVariable("MSSQL_SA_PASSWORD", password);
        return this;
    }

    public DockerMsSqlServerDatabaseContainerBuilder SetDatabasePort(int databasePort)
    {
        // This uses the same key, 1433, as the default binding and therefore replaces it; for
        // example, SetDatabasePort(14330) yields "14330:1433".
        SetPortBinding(1433, databasePort, "localhost");
        return this;
    }

    public DockerMsSqlServerDatabaseContainerBuilder SetDefaultDatabasePort()
    {
        SetPortBinding(1433, 1433, "localhost");
        return this;
    }

    public DockerMsSqlServerDatabaseContainerBuilder SetDataVolume(string hostPath)
    {
        SetVolume("/var/opt/mssql/data", hostPath);
        return this;
    }

    public DockerMsSqlServerDatabaseContainerBuilder SetScriptVolume(string hostPath, bool removeWhenContainerIsRemoved = false)
    {
        SetVolume("/var/sqlscripts", hostPath, removeWhenContainerIsRemoved);
        return this;
    }
}
