using System;
using System.IO;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using Newtonsoft.Json.Linq;
using WebSockets.Common;
using WebSockets.Common.Extensions;
using WebSockets.Events;

namespace WebSockets.Client
{
    /// <summary>
    /// The client end of a websocket connection: <see cref="Open"/> connects to a ws:// URL, sends the handshake
    /// with a Sec-WebSocket-Key and this side's network information, and then reads on a thread of its own;
    /// the frames it sends are masked. Received texts come as TextFrame, the end of the connection as
    /// <see cref="ConnectionClose"/>.
    /// </summary>
    public class WebSocketClient : WebSocketBase
    {
        private TcpClient _tcpClient;

        /// <summary>
        /// The network this side belongs to (a viewer: the network of the host it wants).
        /// </summary>
        public string Network { get; set; } = "";
        public bool IsHost { get; set; }

        /// <summary>
        /// Networks whose hosts may send to this host, separated by "|"; "*" allows all.
        /// </summary>
        public string AllowedNetworks { get; set; } = "";
        public bool PunchThroughEnabled { get; set; }

        /// <summary>
        /// The id the router gave this connection, taken from its answer to "netAuth"; messages carry it as clientID.
        /// </summary>
        public string WebSocketServiceID { get; set; } = "";

        public bool IsOpen { get; private set; }

        public event EventHandler ConnectionClose;

        public WebSocketClient(IWebSocketLogger logger)
            : base(logger)
        {
            TextFrame += ReadServiceID;
        }

        /// <summary>
        /// Connects and performs the handshake; throws when the connection or the handshake fails.
        /// </summary>
        public void Open(string url)
        {
            var uri = new Uri(url);
            _tcpClient = new TcpClient { NoDelay = true };
            try
            {
                _tcpClient.Connect(uri.Host, uri.Port);
                Stream stream = _tcpClient.GetStream();
                string key = Convert.ToBase64String(RandomNumberGenerator.GetBytes(16));
                byte[] request = Encoding.UTF8.GetBytes("GET " + uri.PathAndQuery + " HTTP/1.1\r\nHost: " + uri.Authority
                    + "\r\nUpgrade: websocket\r\nConnection: Upgrade\r\nSec-WebSocket-Key: " + key + "\r\nSec-WebSocket-Version: 13"
                    + "\r\n" + NetworkHeader + ": " + Network + "\r\n" + IsHostHeader + ": " + IsHost
                    + "\r\n" + AllowedNetworksHeader + ": " + AllowedNetworks + "\r\n" + PunchThroughHeader + ": " + PunchThroughEnabled + "\r\n\r\n");
                stream.Write(request, 0, request.Length);
                string response = stream.ReadHttpHeader();
                if (response == null || !response.StartsWith("HTTP/1.1 101") || response.GetHeaderValue("Sec-WebSocket-Accept") != ComputeAcceptKey(key))
                {
                    throw new IOException("Websocket handshake refused: " + response?.Split("\r\n")[0]);
                }
                UseStream(stream, true);
            }
            catch
            {
                _tcpClient.Close();
                throw;
            }
            IsOpen = true;
            new Thread(() => OpenBlocking(_stream, _tcpClient.Client, true)) { IsBackground = true }.Start();
        }

        protected override void OpenBlocking(Stream stream, Socket socket, bool isClient)
        {
            base.OpenBlocking(stream, socket, isClient);
            IsOpen = false;
            Dispose();
            ConnectionClose?.Invoke(this, EventArgs.Empty);
        }

        private void ReadServiceID(object sender, TextFrameEventArgs e)
        {
            if (!e.Text.Contains("netAuth")) { return; }
            JObject message = JObject.Parse(e.Text);
            if ((string)message["m"] == "netAuth" && message["clientID"] != null)
            {
                WebSocketServiceID = message["clientID"].ToString();
            }
        }

        public override void Dispose()
        {
            base.Dispose();
            _tcpClient?.Close();
        }
    }
}
