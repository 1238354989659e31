// Stand-in for the host instance builder that the program using the login library hands in. The
// real builder starts a local SiMon host (the monitoring server with its database), which is not
// part of this repository; this one keeps the settings it is given and builds a HostInstanceStandIn
// from them.

using SiMon_Classes;
using SiMon_Host.Instance;

namespace ClientExample;

public class HostInstanceBuilderStandIn : IHostInstanceBuilder
{
    public clsIniOutput? DatabaseSettings { get; private set; }
    public HostStartupSettings? StartupSettings { get; private set; }

    public Task Reset()
    {
        DatabaseSettings = null;
        StartupSettings = null;
        return Task.CompletedTask;
    }

    public void InitDatabaseSettings(clsIniOutput iniOutput) => DatabaseSettings = iniOutput;

    public void InitHostStartupSettings(HostStartupSettings startupSettings) => StartupSettings = startupSettings;

    public void InitialiseServices()
    {
    }

    public IHostInstance BuildHostInstance() => new HostInstanceStandIn(DatabaseSettings!, StartupSettings!);
}
