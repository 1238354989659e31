/*
 * Receives UDP datagrams on a bound address and port in a loop, handing each one to a synchronous
 * or an awaited callback until a cancellation token fires. A lock-guarded flag lets only one loop
 * per instance run at a time, and a finally block clears the flag when the loop ends. A separate
 * class bundles a listener, sender endpoint and text payload.
 */
using System.Net;
using System.Net.Sockets;


namespace SiMon_Common.Web;

/// <summary>
/// Port 18978 is used when none is given.
/// </summary>
public class UdpListener(IPAddress ip, int port = 18978)
{
	private readonly IPAddress _ListenerIP = ip;
	private readonly int _ListenPort = port;
	private bool _CurrentlyActive = false;
	private readonly object _Lock = new();

	public string ListenerInfo => $"{_ListenerIP}:{_ListenPort}";

	/// <summary>
	/// Starts listening and calls the callback for each received datagram until <paramref name="token"/> is canceled
	/// </summary>
	/// <param name="callback">called for each received datagram</param>
	/// <param name="token"><see cref="CancellationToken"/> can be used to stop listening and cancel the task</param>
	public async Task StartListening(Action<UdpListener, UdpReceiveResult> callback, CancellationToken token)
	{
		// A second call while a loop is active returns at once without listening.
		lock(_Lock)
			if(_CurrentlyActive)
				return;
			else
				_CurrentlyActive = true;

		try
		{
			using var client = GetClient();

			while(!token.IsCancellationRequested)
			{
				// Cancellation during the wait throws OperationCanceledException out to the
				// caller; the finally block still resets the flag.
				var data = await client.ReceiveAsync(token);
				callback?.Invoke(this, data);
			}
		}
		finally
		{
			_CurrentlyActive = false;
		}
	}

	public async Task StartListening(Func<UdpListener, UdpReceiveResult, Task> asyncCallback, CancellationToken token)
	{
		lock(_Lock)
			if(_CurrentlyActive)
				return;
			else
				_CurrentlyActive = true;

		try
		{
			using var client = GetClient();

			while(!token.IsCancellationRequested)
			{
				var data = await client.ReceiveAsync(token);
				// Awaiting each callback before the next receive processes datagrams strictly one
				// at a time.
				await asyncCallback(this, data);
			}
		}
		finally
		{
			_CurrentlyActive = false;
		}
	}

	private UdpClient GetClient()
	{
		UdpClient client = new();
		client.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.IpTimeToLive, true);
		// A 500,000-byte receive buffer lets bursts queue up while a callback is running.
		client.Client.ReceiveBufferSize = 500_000;
		// Binding here fails if the address and port are already in use; the exception reaches
		// StartListening before the loop starts.
		client.Client.Bind(new IPEndPoint(_ListenerIP, _ListenPort));
		client.EnableBroadcast = true;
		return client;
	}
}

public class UdpListenerData(UdpListener listener, IPEndPoint sender, string data)
{
	public UdpListener Listener { get; } = listener;
	public IPEndPoint Sender { get; } = sender;
	public string Data { get; } = data;
}
