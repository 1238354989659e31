using System;
using System.IO;
using System.Reflection;
using WebSockets.Common;
using WebSockets.Server.Http;

namespace WebSockets.Server {
    public class ConnectionDetails {
        public Stream Stream { get; private set; }
        public System.Net.Sockets.TcpClient TcpClient { get; private set; }
        public ConnectionType ConnectionType { get; private set; }
        public string Header { get; private set; }
        public string Path { get; private set; }
        public bool NoDelay { get; private set; }

        /// <summary>
        /// This object contains all the fields necessary to establish an HTTP or websocket session.
        /// </summary>
        /// <param name="stream"></param>
        /// <param name="tcpClient"></param>
        /// <param name="path"></param>
        /// <param name="connectionType"></param>
        /// <param name="header"></param>
        /// <param name="noDelay">If true, this will call Nagle's algorithm to disable delaying of sends.</param>
        public ConnectionDetails(Stream stream, System.Net.Sockets.TcpClient tcpClient, string path, ConnectionType connectionType, string header, bool noDelay = true) {
            Stream = stream;
            TcpClient = tcpClient;
            Path = path;
            ConnectionType = connectionType;
            Header = header;
            NoDelay = noDelay;
        }
    }

    /// <summary>
    /// This proivdes the Listener with a mechanism to thread off new sessions.
    /// </summary>
    public class ServiceFactory : IServiceFactory {
        readonly IWebSocketLogger _logger;
        readonly string _webRoot;

        /// <summary>
        /// Gets the web root directory.
        /// </summary>
        /// <returns></returns>
        private string GetWebRoot() {
            if (!string.IsNullOrWhiteSpace(_webRoot)) {
                if (Directory.Exists(_webRoot)) {
                    return _webRoot;
                }
            }

            return Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
        }

        /// <summary>
        /// Constructs the factory service
        /// </summary>
        /// <param name="webRoot"></param>
        public ServiceFactory( string webRoot, IWebSocketLogger logger ) 
        {
            _logger = logger;
            _webRoot = string.IsNullOrWhiteSpace(webRoot) ? GetWebRoot() : webRoot;
            if ( !Directory.Exists(_webRoot) )
            {
                _logger.Warning("[Websocket] Web root not found: {0}", _webRoot);
            }
            else
            {
                _logger.Information("[Websocket] Web root: {0}", _webRoot);
            }

        }

        /// <summary>
        /// This method factors a new
        /// service.
        /// </summary>
        /// <param name="connectionDetails"></param>
        /// <returns></returns>
        public IService CreateInstance(ConnectionDetails connectionDetails) {
            switch (connectionDetails.ConnectionType) {
                case ConnectionType.WebSocket:
                    if (connectionDetails.Path == "/router")
                    {
                        return new SiMonRouterWebSocketService(connectionDetails, _logger);
                    }
                    else if (connectionDetails.Path == "/simon")
                    {
                        return new SimonWebSocketService(connectionDetails.Stream, connectionDetails.TcpClient, connectionDetails.Header, _logger);
                    }
                    break;
                case ConnectionType.Http:
                    return new HttpService(connectionDetails.Stream, connectionDetails.Path, _webRoot, _logger);
                default:
                    return new BadRequestService(connectionDetails.Stream, connectionDetails.Header, _logger);
            }
            return new BadRequestService(connectionDetails.Stream, connectionDetails.Header, _logger);
        }
    }
}
