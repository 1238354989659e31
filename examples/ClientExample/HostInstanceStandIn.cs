// Stand-in for the local SiMon host instance that the host instance builder builds: the local SiMon
// host (the monitoring server with its database) is not part of this repository. This one monitors
// nothing; it starts and stops by changing its status, and writes its log lines to HostLog, which
// the local host window shows.

using SiMon_Classes;
using SiMon_Host.Instance;
using Simon_MobileAppWebsocketVBHandler;

namespace ClientExample;

public class HostInstanceStandIn(clsIniOutput databaseSettings, HostStartupSettings hostStartupSettings) : IHostInstance
{
    public HostInstanceStatus Status { get; private set; } = HostInstanceStatus.Stopped;
    public clsIniOutput DatabaseSettings { get; } = databaseSettings;
    public HostStartupSettings HostStartupSettings { get; } = hostStartupSettings;
    public IHostWebsocketCache? HostWebcache => null;

    public event EventHandler<HostStatusChangedEventArgs>? StatusChanged;
    public event EventHandler<HostLoggingItem>? HostLog;

    public void StartHostThread()
    {
        SetStatus(HostInstanceStatus.Starting);
        Log($"Startup settings: {HostStartupSettings.GetPrintableString()}");
        Log("The local SiMon host is not part of this example; this stand-in monitors nothing.");
        SetStatus(HostInstanceStatus.Running);
    }

    public Task StopHostAndWaitForFinish()
    {
        if (Status == HostInstanceStatus.Stopped) return Task.CompletedTask;
        SetStatus(HostInstanceStatus.Stopping);
        SetStatus(HostInstanceStatus.Stopped);
        return Task.CompletedTask;
    }

    public Task SendHostCommand(HostCommandType command, object? payload = null)
    {
        if (command == HostCommandType.Shutdown) return StopHostAndWaitForFinish();
        Log($"{command}: the local SiMon host that carries it out is not part of this example.");
        return Task.CompletedTask;
    }

    private void SetStatus(HostInstanceStatus newStatus)
    {
        var oldStatus = Status;
        Status = newStatus;
        StatusChanged?.Invoke(this, new HostStatusChangedEventArgs(oldStatus, newStatus));
    }

    private void Log(string message) => HostLog?.Invoke(this, new HostLoggingItem("HOST", message, DateTime.Now));
}
