/*
 * Set by WebServer: Unknown unless a GET, WebSocket when upgraded, else Http.
 */
namespace WebSockets.Server
{
    public enum ConnectionType
    {
        Unknown,
        Http,
        WebSocket
    }
}
