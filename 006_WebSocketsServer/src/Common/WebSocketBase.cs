namespace WebSockets.Common
{
    // placeholder, completed in issue B
    public abstract class WebSocketBase
    {
    }
}
