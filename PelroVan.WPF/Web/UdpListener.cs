using System;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;

namespace PelroVan.WPF.Web {

	/// <summary>
	/// Binds one UDP socket to the given address and port and hands each received datagram to a
	/// callback until the token is cancelled.
	/// </summary>
	public class UdpListener
	{
		private IPAddress _ListenerIP;
		private Int32 _ListenPort;

		/// <summary>
		/// Set under _Lock so only one receive loop runs per instance at a time.
		/// </summary>
		private bool _CurrentlyActive;
		private readonly object _Lock = new();

		public UdpListener(IPAddress ip, Int32 port = 18978)
		{
			_ListenerIP = ip;
			_ListenPort = port;
		}

		public string ListenerInfo => $"{_ListenerIP}:{_ListenPort}";

		public Task StartListening(Action<UdpListener, UdpReceiveResult> callback, CancellationToken token)
			=> StartListening((listener, result) => { callback?.Invoke(listener, result); return Task.CompletedTask; }, token);

		public async Task StartListening(Func<UdpListener, UdpReceiveResult, Task> asyncCallback, CancellationToken token)
		{
			lock (_Lock)
			{
				// A second call while a loop is running returns at once; it does not wait for the
				// first loop.
				if (_CurrentlyActive == true) return;
				_CurrentlyActive = true;
			}

			try
			{
				using UdpClient client = GetClient();

				while (!token.IsCancellationRequested)
				{
					// Cancellation also ends a pending receive, so the loop stops without traffic.
					UdpReceiveResult recResult;
					try
					{
						recResult = await client.ReceiveAsync(token);
					}
					catch (OperationCanceledException) when (token.IsCancellationRequested)
					{
						break;
					}
					// The callback is awaited before the next receive, so datagrams are handled
					// one at a time while later ones queue in the socket buffer.
					if (asyncCallback is not null)
						await asyncCallback(this, recResult);
				}
			}
			finally
			{
				// Reset on every exit, including when the bind, ReceiveAsync or the callback throws.
				_CurrentlyActive = false;
			}
		}

		private UdpClient GetClient()
		{
			UdpClient c = new();

			c.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.IpTimeToLive, true);

			// 500,000 bytes of buffer for datagrams that arrive while a callback runs.
			c.Client.ReceiveBufferSize = 500_000;

			c.Client.Bind(new IPEndPoint(_ListenerIP, _ListenPort));
			c.EnableBroadcast = true;
			return c;
		}

	}

	/// <summary>
	/// Immutable record of a datagram's text, its sender and the listener that received it.
	/// </summary>
	public class UdpListenerData
	{
		public UdpListenerData(UdpListener listener, IPEndPoint sender, string data)
		{
			Listener = listener;
			Sender = sender;
			Data = data;
		}

		public UdpListener Listener { get; }

		public IPEndPoint Sender { get; }

		public string Data { get; }
	}
}
