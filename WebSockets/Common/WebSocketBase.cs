using System;
using System.IO;
using System.Net.Sockets;
using System.Net.WebSockets;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using CryptoLib;
using WebSockets.Events;

namespace WebSockets.Common
{
    /// <summary>
    /// One end of a websocket connection (RFC 6455) over a stream whose HTTP handshake is done: the framing,
    /// masking on the client side, ping/pong and close are those of System.Net.WebSockets.
    /// A text that is not a JSON object was encrypted by its sender with the shared <see cref="Crypt"/>; it is
    /// decrypted before <see cref="TextFrame"/> is raised, which tells so in WasEncrypted.
    /// </summary>
    public abstract class WebSocketBase : IDisposable
    {
        // Handshake header fields through which each side tells the other about itself.
        public const string NetworkHeader = "SiMon-Network";
        public const string IsHostHeader = "SiMon-IsHost";
        public const string AllowedNetworksHeader = "SiMon-AllowedNetworks";
        public const string PunchThroughHeader = "SiMon-PunchThrough";

        protected internal readonly IWebSocketLogger _logger;
        protected internal Stream _stream;
        private WebSocket _webSocket;
        private readonly object _sendLock = new object();

        /// <summary>
        /// Version of the websocket protocol that the partner announced.
        /// </summary>
        public double _partnerWebsocketVersion;

        /// <summary>
        /// Key for encrypted texts, from the caller's setting; without it texts are sent and passed on as they are.
        /// </summary>
        public ICrypt Crypt { get; set; }

        public event EventHandler<TextFrameEventArgs> TextFrame;

        protected WebSocketBase(IWebSocketLogger logger)
        {
            _logger = logger ?? new WebSocketLogger();
        }

        /// <summary>
        /// Starts the websocket framing on a stream whose handshake is done.
        /// </summary>
        protected void UseStream(Stream stream, bool isClient)
        {
            _stream = stream;
            _webSocket = WebSocket.CreateFromStream(stream, !isClient, null, TimeSpan.Zero);
        }

        /// <summary>
        /// Reads messages until the connection is closed.
        /// </summary>
        protected virtual void OpenBlocking(Stream stream, Socket socket, bool isClient)
        {
            if (_webSocket == null) { UseStream(stream, isClient); }
            var buffer = new byte[8192];
            var message = new MemoryStream();
            try
            {
                while (true)
                {
                    WebSocketReceiveResult result = _webSocket.ReceiveAsync(buffer, CancellationToken.None).GetAwaiter().GetResult();
                    OnFrameReceived();
                    if (result.MessageType == WebSocketMessageType.Close)
                    {
                        if (_webSocket.State == WebSocketState.CloseReceived)
                        {
                            lock (_sendLock)
                            {
                                _webSocket.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, "", CancellationToken.None).GetAwaiter().GetResult();
                            }
                        }
                        return;
                    }
                    message.Write(buffer, 0, result.Count);
                    if (!result.EndOfMessage) { continue; }
                    if (result.MessageType == WebSocketMessageType.Text)
                    {
                        RaiseTextFrame(Encoding.UTF8.GetString(message.ToArray()));
                    }
                    message.SetLength(0);
                }
            }
            catch (Exception ex) when (ex is WebSocketException || ex is IOException || ex is ObjectDisposedException || ex is OperationCanceledException)
            {
                _logger.Information("Websocket connection ended: {0}", ex.Message);
            }
        }

        /// <summary>
        /// Called for every frame received.
        /// </summary>
        protected virtual void OnFrameReceived()
        {
        }

        private void RaiseTextFrame(string text)
        {
            bool wasEncrypted = false;
            if (Crypt != null && !text.TrimStart().StartsWith("{"))
            {
                try
                {
                    text = Crypt.Decrypt(text);
                    wasEncrypted = true;
                }
                catch (Exception ex)
                {
                    _logger.Error(ex);
                }
            }
            try
            {
                TextFrame?.Invoke(this, new TextFrameEventArgs(text, wasEncrypted));
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
        }

        /// <summary>
        /// Sends a text message; unless plain, it is encrypted with <see cref="Crypt"/> when a key is set.
        /// </summary>
        public void Send(string text, bool plain)
        {
            if (!plain && Crypt != null) { text = Crypt.Encrypt(text); }
            try
            {
                lock (_sendLock)
                {
                    _webSocket.SendAsync(Encoding.UTF8.GetBytes(text), WebSocketMessageType.Text, true, CancellationToken.None).GetAwaiter().GetResult();
                }
            }
            catch (Exception ex) when (ex is WebSocketException || ex is IOException || ex is ObjectDisposedException || ex is InvalidOperationException)
            {
                _logger.Warning("Websocket send failed: {0}", ex.Message);
            }
        }

        /// <summary>
        /// Sends the close frame; the connection ends when the partner answers it.
        /// </summary>
        public void Close()
        {
            if (_webSocket == null) { Dispose(); return; }
            try
            {
                lock (_sendLock)
                {
                    _webSocket.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, "", CancellationToken.None).GetAwaiter().GetResult();
                }
            }
            catch (Exception ex) when (ex is WebSocketException || ex is IOException || ex is ObjectDisposedException || ex is InvalidOperationException)
            {
                Dispose();
            }
        }

        protected static string ComputeAcceptKey(string key)
        {
            return Convert.ToBase64String(SHA1.HashData(Encoding.ASCII.GetBytes(key + "258EAFA5-E914-47DA-95CA-C5AB0DC85B11")));
        }

        public virtual void Dispose()
        {
            _webSocket?.Dispose();
            _stream?.Dispose();
        }
    }
}
