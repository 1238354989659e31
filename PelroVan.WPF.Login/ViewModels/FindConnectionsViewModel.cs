using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Diagnostics;
using System.Net.Sockets;
using System.Text;
using System.Windows.Data;
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;
using CryptoLib;
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Models;
using SiMon_Common.Web;
using PelroVan.WPF.Login.Interfaces;
using PelroVan.WPF.Login.Messages;
using PelroVan.WPF.Login.Models;
using SiMon_Languages;

namespace PelroVan.WPF.Login.ViewModels;

public partial class FindConnectionsViewModel : ObservableObject, ILoginViewModel {
    private static readonly string _UDPListenerStartedOnIP = SiMon_Languages.Resources.findconnections_startedudplistener;
    private static readonly string _CurrentData            = SiMon_Languages.Resources.findconnections_currentdata;
    private static readonly string _NoData                 = SiMon_Languages.Resources.findconnections_nodata;
    private static readonly string _WantsToLogin           = SiMon_Languages.Resources.findconnections_wantstologin;

    private readonly object                            _UdpDataLock = new();
    private readonly ICryptoService                    _CryptoService;
    private readonly Dictionary<string, HostHelloSignal> _ReceivedSignals;
    private readonly object                            _PingLock = new();
    private readonly TimeSpan                          _PingTimeout = TimeSpan.FromSeconds(10);
    private readonly ObservableCollection<HostHelloSignal> _ResultingSignals;
    private readonly string                            _SenderID;
    private readonly List<UdpListenerData> _UdpListenerData;


    private readonly List<UdpListener>   _UdpListener;
    private readonly List<Task>          _UdpListenerTasks;
    private readonly IMessenger          _InternalMessenger;
    private bool _PingAllowed = true;
    private CancellationTokenSource? _CancellationTokenSource;
    private Task?                    _UdpDataCollectionTask;
    [ObservableProperty]
    private ICollectionView?                        _UDPSignalView;
    [ObservableProperty]
    private ObservableCollection<HostHelloSignal>?  _UDPSignals;
    [ObservableProperty]
    private bool                                    _HasReceivedAnyPings;


    public FindConnectionsViewModel(ICryptoService cryptoService, IMessenger internalMessenger) {
        _CryptoService       = cryptoService;
        _InternalMessenger   = internalMessenger;
        _UdpListener         = new List<UdpListener>();
        _UdpListenerTasks    = new List<Task>();
        _UdpListenerData     = new List<UdpListenerData>();
        _ReceivedSignals     = new Dictionary<string, HostHelloSignal>();
        _ResultingSignals    = new ObservableCollection<HostHelloSignal>();
        _SenderID            = Guid.NewGuid().ToString();

        _UDPSignalView = System.Windows.Data.CollectionViewSource.GetDefaultView(_ResultingSignals);
        _UDPSignals = [];
    }
    
    public   IAsyncRelayCommand                TryLoginCommand     => new AsyncRelayCommand<HostHelloSignal>(TryLogin, _ => true);
    public   System.Windows.Input.ICommand     StartUDPListenerCommand     => new RelayCommand(StartUDPListener, () => true);
    public   IAsyncRelayCommand                StopUDPListenerCommand      => new AsyncRelayCommand(StopUDPListener, () => true);
    public   IAsyncRelayCommand                SendPingCommand             => new AsyncRelayCommand(SendPing, CanSendPingExecute);


    private void StartUDPListener() {
        try {
            _CancellationTokenSource = new CancellationTokenSource();
            var token = _CancellationTokenSource.Token;
            var localIps = modNetwork.GetLocalIPv4Addresses();
            foreach (var ipAddress in localIps) {
                var listener = new UdpListener(ipAddress, 18978);
                _UdpListener.Add(listener);
                var readTask = listener.StartListening(OnUdpReceiveResult, token);
                _UdpListenerTasks.Add(readTask);
                var OutputString = string.Format(_UDPListenerStartedOnIP, ipAddress);
#if DEBUG
                System.Diagnostics.Debug.WriteLine(OutputString);
#endif
            }

            _UdpDataCollectionTask = Task.Run(() => DataCollectionTask(token), token);
        } catch (Exception ex) when (ex is TaskCanceledException or AggregateException) {
            System.Diagnostics.Trace.WriteLine(@"UDP Listener have been cancelled");
        }
    }

    private void OnUdpReceiveResult(UdpListener listener, UdpReceiveResult result) {
        if (_CancellationTokenSource?.IsCancellationRequested == true) return;
        var sender = result.RemoteEndPoint;
        var data = result.Buffer;
        var message = _CryptoService.Decrypt(data);
        if (string.IsNullOrEmpty(message)) return;
        var udpData = new UdpListenerData(listener, sender, message);
        AddUdpData(udpData);
        HasReceivedAnyPings = true;
    }
    private async Task DataCollectionTask(CancellationToken token) {
        try {
            while (!token.IsCancellationRequested) {
                var currentData = new List<UdpListenerData>();
                lock (_UdpDataLock) {
                    if (_UdpListenerData.Count > 0) {
                        currentData.AddRange(_UdpListenerData);
                        _UdpListenerData.Clear();
                    }
                }
                PrintCurrentUdpData(currentData);
                ParseCurrentUdpData(currentData);
                await Task.Delay(1000, token);
            }
        } catch (TaskCanceledException tcex) {
            Trace.WriteLine(tcex);
        }
    }
    private void AddUdpData(UdpListenerData dataItem) {
        lock (_UdpDataLock) {
            _UdpListenerData.Add(dataItem);
        }
    }

    private static void PrintCurrentUdpData(List<UdpListenerData> currentData)
    {
        if (currentData.Count == 0) return;

        var time = $"{DateTime.Now}";
        var builder = new StringBuilder();
        var max = currentData.Select(x => x.Data.Length).Max();
        var count = 22 + max + 1;
        builder.AppendLine($"###### NEW UDP-DATA ###### ({time})")
                .Append(new string('-', count))
                .AppendLine()
                .AppendFormat("{0, -21} | {1}", "Receiver IP+Port", "Message")
                .AppendLine()
                .Append(new string('-', count))
                .AppendLine();
        foreach (var item in currentData) {
            builder.AppendFormat("{0,-21}", item.Listener.ListenerInfo)
                    .Append(" | ")
                    .Append(item.Data)
                    .AppendLine();
        }

        System.Diagnostics.Debug.WriteLine(builder.ToString());
    }
    private void ParseCurrentUdpData(List<UdpListenerData> currentData) {
        if (currentData == null || currentData.Count == 0) return;
        foreach (var item in currentData) {
            ParseCurrentUdpData(item);
        }

        RunWithDispatcher(() => UDPSignalView.Refresh());
    }
    private void ParseCurrentUdpData(UdpListenerData dataItem) {
        if (dataItem == null) return;
        var data = dataItem.Data;
        if (string.IsNullOrWhiteSpace(data)) return;
        var splitted = data.Split('|', StringSplitOptions.RemoveEmptyEntries);
        if (splitted.Length < 3) return;
        var command = splitted[2];
        if (!string.Equals("@hello", command)) return;
        var hostname = splitted[0];
        var sender = dataItem.Sender;
        if (string.Equals(_SenderID, hostname)) return;
        var connectionPort = 80;
        if (splitted.Length > 4 && int.TryParse(splitted[4], out var result))
            connectionPort = result;
        var uniqueKey = $"{hostname}:{connectionPort}";
        if (_ReceivedSignals.TryGetValue(uniqueKey, out var baseSignal)) {
            baseSignal.LastPing = DateTime.Now;

        } else {
            var helloSignal = new HostHelloSignal(hostname, sender, connectionPort);
            _ReceivedSignals.Add(uniqueKey, helloSignal);
            RunWithDispatcher(() => _ResultingSignals.Add(helloSignal));
        }
    }

    private async Task StopUDPListener() {
        var watch = new Stopwatch();
        watch.Start();
        if (_CancellationTokenSource != null)
            _CancellationTokenSource.Cancel();
        if (_UdpDataCollectionTask != null)
            await _UdpDataCollectionTask;

        try {
            Task.WaitAll(_UdpListenerTasks.ToArray(), TimeSpan.FromSeconds(3));
        } catch (Exception ex) when (ex is TaskCanceledException or AggregateException) {
            System.Diagnostics.Trace.WriteLine(@"UDP Listener have been cancelled");
        }
        _UdpListenerTasks.Clear();
        _UdpListener.Clear();
        watch.Stop();
        Trace.WriteLine($"Stopping all listeners took {watch.ElapsedMilliseconds} ms");
    }
    private async Task SendPing() {
        var sender = _SenderID;
        var crypt = _CryptoService.GetImplementation();
        lock (_PingLock) {
            if (!_PingAllowed) return;
        }
        modNetwork.BroadcastHelloRequest(sender, crypt, 18977);
        await DisablePingCommandAfterBroadcast();
    }

    private async Task DisablePingCommandAfterBroadcast() {
        if (SendPingCommand is not AsyncRelayCommand relayCommand) return;
        _PingAllowed = false;
        RunWithDispatcher(() => relayCommand.NotifyCanExecuteChanged());
        await Task.Delay(_PingTimeout);
        _PingAllowed = true;
        RunWithDispatcher(() => relayCommand.NotifyCanExecuteChanged());
    }

    private bool CanSendPingExecute() {
        return _PingAllowed;
    }
 
    private async Task TryLogin(HostHelloSignal? item) {
        if (item == null) return;
        var hostname = item.Hostname;
        var hostIP = item.ReadableSenderIPOnly;
        var port = item.Port;
        var wantsToLogin = string.Format(_WantsToLogin, hostname, hostIP);
        Trace.WriteLine(wantsToLogin);
        var message = new ChangeToLoginMaskMessage(hostIP, port);
        _InternalMessenger.Send(message);
        await Task.CompletedTask;
    }

    private void RunWithDispatcher(System.Action action) {
        System.Windows.Application.Current.Dispatcher.InvokeAsync(action);
    }
}
