using System;

namespace WebSockets.Server
{
    /// <summary>
    /// Answers one connection that the server accepted.
    /// </summary>
    public interface IService : IDisposable
    {
        void Respond();
    }

    public interface IServiceFactory
    {
        IService CreateInstance(ConnectionDetails connectionDetails);
    }
}
