/*
 * Hands out host-login objects built from a router URL, router port and host port fixed at
 * construction. The parameterless overload does the actual construction and turns the wait from
 * seconds into milliseconds. The other two overloads each build a temporary service with one value
 * swapped and delegate to it, so the stored values never change.
 */
using Simon_MobileAppWebsocketVBHandler;
using SiMon_Common.Interfaces.Services;

namespace SiMon_Common.Services;

public class DefaultHostLoginService : IHostLoginService
{
    private readonly string _RouterURL;
    private readonly int _RouterPort;
    private readonly int _HostPort;

    public DefaultHostLoginService(string routerURL, int routerPort, int hostPort)
    {
        _RouterURL = routerURL;
        _RouterPort = routerPort;
        _HostPort = hostPort;
    }

    public IHostLogin GetLogin(bool sendNotifications = true, int waitingTimeInSeconds = 10)
    {
        // Example: the default 10 seconds becomes 10000 ms.
        var waitingTimeMs = waitingTimeInSeconds * 1_000;
        return new clsHostLogin(_RouterURL, _RouterPort, _HostPort, sendNotifications, waitingTimeMs, "SiMonHostLogin");
    }

    public IHostLogin GetLogin(int routerPort, string routerUrl = "router.relay.example", bool sendNotifications = true,
        int waitingTimeInSeconds = 10)
    {
        var service = new DefaultHostLoginService(routerUrl, routerPort, _HostPort);
        return service.GetLogin(sendNotifications, waitingTimeInSeconds);
    }

    public IHostLogin GetLogin(int hostPort, bool sendNotifications = true, int waitingTimeInSeconds = 10)
    {
        var service = new DefaultHostLoginService(_RouterURL, _RouterPort, hostPort);
        return service.GetLogin(sendNotifications, waitingTimeInSeconds);
    }
}
