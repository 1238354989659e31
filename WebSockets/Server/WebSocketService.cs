using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Text;
using System.Timers;
using WebSockets.Common;
using WebSockets.Common.Events;
using WebSockets.Common.Extensions;

namespace WebSockets.Server
{
    /// <summary>
    /// The server end of one websocket connection. What the partner tells about itself in the handshake header
    /// (network, host or viewer, allowed networks, punch-through) is read when the service is made.
    /// </summary>
    public class WebSocketService : WebSocketBase, IService
    {
        public readonly string _UID = Guid.NewGuid().ToString();
        protected internal readonly TcpClient _tcpClient;
        private readonly string _header;
        private readonly bool _noDelay;
        private Timer _idleTimer;

        public string Network { get; set; }
        public bool IsHost { get; set; }
        public List<string> Subscriptions { get; } = new List<string>();
        public DateTime ConnectTimeStamp { get; } = DateTime.Now;
        public Stopwatch IdleStopWatch { get; } = Stopwatch.StartNew();

        /// <summary>
        /// Networks whose hosts may send to this one; "*" allows all.
        /// </summary>
        public List<string> _partnerallowedsourcenetworks;
        public bool _partnerpunchthroughenabled;

        /// <summary>
        /// Raised when nothing was received for <see cref="IdleTimerTimeout"/> ms, or when the connection ends.
        /// </summary>
        public event ElapsedEventHandler OnIdleTimer;

        /// <summary>
        /// Every message received by a <see cref="SimonWebSocketService"/>, for the program that answers them.
        /// </summary>
        public static event EventHandler<TextEventArgs> MyReceived;

        /// <summary>
        /// Idle time in ms after which <see cref="OnIdleTimer"/> is raised, set before Respond; 0 (the default) for none. With an
        /// idle timer, it is also raised at once when the connection ends.
        /// </summary>
        public int IdleTimerTimeout { get; set; }

        public WebSocketService(Stream stream, TcpClient tcpClient, string header, bool noDelay, IWebSocketLogger logger)
            : base(logger)
        {
            _stream = stream;
            _tcpClient = tcpClient;
            _header = header;
            _noDelay = noDelay;
            Network = header.GetHeaderValue(NetworkHeader) ?? "";
            IsHost = bool.TryParse(header.GetHeaderValue(IsHostHeader), out bool isHost) && isHost;
            _partnerallowedsourcenetworks = (header.GetHeaderValue(AllowedNetworksHeader) ?? "").Split('|', StringSplitOptions.RemoveEmptyEntries).ToList();
            _partnerpunchthroughenabled = bool.TryParse(header.GetHeaderValue(PunchThroughHeader), out bool punchThrough) && punchThrough;
        }

        public WebSocketService(ConnectionDetails connectionDetails, IWebSocketLogger logger)
            : this(connectionDetails.Stream, connectionDetails.TcpClient, connectionDetails.Header, connectionDetails.NoDelay, logger)
        {
        }

        public virtual bool CanConnect()
        {
            return true;
        }

        public virtual void Refuse()
        {
            PerformHandshake(_stream, true);
        }

        public virtual void Respond()
        {
            OpenBlocking(_stream, _tcpClient.Client, false);
        }

        protected override void OpenBlocking(Stream stream, Socket socket, bool isClient)
        {
            socket.NoDelay = _noDelay;
            if (!CanConnect())
            {
                Refuse();
                Dispose();
                return;
            }
            PerformHandshake(stream, false);
            if (IdleTimerTimeout > 0)
            {
                _idleTimer = new Timer(IdleTimerTimeout) { AutoReset = false };
                _idleTimer.Elapsed += (sender, e) => OnIdleTimer?.Invoke(this, e);
                _idleTimer.Start();
            }
            base.OpenBlocking(stream, socket, isClient);
            if (_idleTimer != null)
            {
                // The connection ended: it goes at once, the way an idle one goes.
                _idleTimer.Stop();
                OnIdleTimer?.Invoke(this, null);
            }
            Dispose();
        }

        protected override void OnFrameReceived()
        {
            IdleStopWatch.Restart();
            if (_idleTimer != null && _idleTimer.Enabled)
            {
                _idleTimer.Stop();
                _idleTimer.Start();
            }
        }

        /// <summary>
        /// Answers the websocket handshake, or refuses the connection.
        /// </summary>
        protected void PerformHandshake(Stream stream, bool refuse)
        {
            string response = refuse
                ? "HTTP/1.1 403 Forbidden\r\nConnection: close\r\nContent-Length: 0\r\n\r\n"
                : "HTTP/1.1 101 Switching Protocols\r\nConnection: Upgrade\r\nUpgrade: websocket\r\nSec-WebSocket-Accept: "
                  + ComputeAcceptKey(_header.GetHeaderValue("Sec-WebSocket-Key")) + "\r\n\r\n";
            byte[] bytes = Encoding.ASCII.GetBytes(response);
            stream.Write(bytes, 0, bytes.Length);
            stream.Flush();
        }

        protected void onMyReceived(TextEventArgs e)
        {
            MyReceived?.Invoke(this, e);
        }

        public override void Dispose()
        {
            _idleTimer?.Stop();
            base.Dispose();
            _tcpClient.Close();
        }
    }
}
