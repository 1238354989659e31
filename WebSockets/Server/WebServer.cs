/*
 * Accepts TCP connections on a background thread and gives each connection a background thread of
 * its own. That thread reads the HTTP header, sorts the request into a ConnectionType, asks the
 * factory for a service and lets it answer. The Crypt of the server is copied to each websocket
 * service just before Respond, so a later change reaches only later connections. Dispose stops the
 * listener, which ends the accept loop.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text.RegularExpressions;
using System.Threading;
using CryptoLib;
using WebSockets.Common;
using WebSockets.Common.Extensions;

namespace WebSockets.Server
{
    /// <summary>
    /// Listens on a port and hands each connection, after reading its HTTP header, to the service that the
    /// factory makes for it. Each connection is answered on a thread of its own.
    /// </summary>
    public class WebServer : IDisposable
    {
        private readonly IServiceFactory _serviceFactory;
        private readonly IWebSocketLogger _logger;
        private TcpListener _listener;

        /// <summary>
        /// Key for encrypted texts, handed to every websocket service.
        /// </summary>
        public ICrypt Crypt { get; set; }

        public WebServer(IServiceFactory serviceFactory, IWebSocketLogger logger)
        {
            _serviceFactory = serviceFactory;
            _logger = logger ?? new WebSocketLogger();
        }

        public void Listen(IPAddress address, int port)
        {
            _listener = new TcpListener(address, port);
            _listener.Start();
            _logger.Information("Server started listening on {0}:{1}", address, port);
            // IsBackground lets the process exit while this thread still blocks in
            // AcceptTcpClient.
            new Thread(AcceptConnections) { IsBackground = true }.Start();
        }

        private void AcceptConnections()
        {
            while (true)
            {
                TcpClient tcpClient;
                try
                {
                    tcpClient = _listener.AcceptTcpClient();
                }
                catch (Exception ex) when (ex is SocketException || ex is ObjectDisposedException || ex is InvalidOperationException)
                {
                    // Once Dispose has stopped the listener, AcceptTcpClient throws one of these,
                    // and the loop ends quietly instead of ending the thread with an error.
                    _logger.Information("Server stopped listening");
                    return;
                }
                // tcpClient is a fresh local in each pass, so each lambda captures its own client.
                new Thread(() => HandleConnection(tcpClient)) { IsBackground = true }.Start();
            }
        }

        private void HandleConnection(TcpClient tcpClient)
        {
            try
            {
                Stream stream = tcpClient.GetStream();
                string header = stream.ReadHttpHeader();
                // With no header, the connection is closed without an answer.
                if (header == null)
                {
                    tcpClient.Close();
                    return;
                }
                // Only GET requests match. Group 1 is the request target, such as "/index.html"
                // from "GET /index.html HTTP/1.1"; for other methods it is an empty string.
                Match request = Regex.Match(header, @"^GET\s+(\S+)\s+HTTP/", RegexOptions.IgnoreCase);
                ConnectionType connectionType = !request.Success ? ConnectionType.Unknown
                    : "websocket".Equals(header.GetHeaderValue("Upgrade"), StringComparison.OrdinalIgnoreCase) ? ConnectionType.WebSocket
                    : ConnectionType.Http;
                IService service = _serviceFactory.CreateInstance(new ConnectionDetails(stream, tcpClient, request.Groups[1].Value, connectionType, header));
                if (service is WebSocketBase webSocket) { webSocket.Crypt = Crypt; }
                service.Respond();
            }
            catch (Exception ex)
            {
                // Any error from reading, from the factory or from the service is logged and the
                // client is closed, and then the thread ends.
                _logger.Error(ex);
                tcpClient.Close();
            }
        }

        public void Dispose()
        {
            _listener?.Stop();
        }
    }
}
