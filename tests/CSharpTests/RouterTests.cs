/*
 * Runs the router WebServer on a free loopback port for each test and connects Peer clients that
 * register with netAuth. The tests then check how the router handles traffic: forwarding inside a
 * network and addressing by clientID, refusal of a second host, network information, removal of
 * closed or dropped connections, ping replies reported to xNet, encryption kept or removed per
 * receiver, punch-through steps and idle timeouts. Each Peer queues every received text frame, so
 * a test reads replies in arrival order and fails after five seconds without one. The last test
 * starts the router through SiMonRouter.Program with a temporary web root and checks its plain
 * HTTP answers.
 */
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using CryptoLib;
using Newtonsoft.Json.Linq;
using WebSockets.Client;
using WebSockets.Common;
using WebSockets.Common.Punchthrough;
using WebSockets.Server;
using Xunit;

// Router and login timeouts are short; tests running side by side would starve the socket threads.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace CSharpTests
{
    /// <summary>
    /// The router (WebSockets and its start, SiMonRouter) on 127.0.0.1, driven through the websocket client. Every test uses networks
    /// of its own, as the router keeps its connections in one list per process.
    /// </summary>
    public class RouterTests
    {
        /// <summary>
        /// One logger instance, shared by every server, factory and client that this class creates.
        /// </summary>
        private static readonly WebSocketLogger Logger = new WebSocketLogger();

        /// <summary>
        /// Binding to port 0 makes the OS pick an unused port, which is read back and released so
        /// the caller can bind it itself.
        /// </summary>
        internal static int FreePort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        /// <summary>
        /// Uses the given factory, or else a ServiceFactory rooted at the temp folder, and sets
        /// Crypt to whatever was passed (null when none). The port comes back through out so peers
        /// can connect, and each test disposes the server with using.
        /// </summary>
        private static WebServer StartRouter(out int port, ICrypt crypt = null, IServiceFactory factory = null)
        {
            port = FreePort();
            var server = new WebServer(factory ?? new ServiceFactory(Path.GetTempPath(), Logger), Logger) { Crypt = crypt };
            server.Listen(IPAddress.Loopback, port);
            return server;
        }

        /// <summary>
        /// A host or viewer at the router, with the messages it received in order.
        /// </summary>
        private sealed class Peer : IDisposable
        {
            /// <summary>
            /// Public so tests can hook ConnectionClose, read IsOpen or dispose the socket directly
            /// instead of closing it.
            /// </summary>
            public readonly WebSocketClient Client;
            /// <summary>
            /// Each entry pairs the parsed JSON with whether the frame arrived encrypted; the
            /// TextFrame handler adds entries and Next takes them in the same order.
            /// </summary>
            private readonly BlockingCollection<(JObject, bool)> _received = new BlockingCollection<(JObject, bool)>();

            /// <summary>
            /// The TextFrame handler is attached before Open so no early frame is lost. A
            /// connection the router refuses surfaces from this constructor as an IOException,
            /// which some tests expect.
            /// </summary>
            public Peer(int port, string network, bool isHost, ICrypt crypt = null, bool punchThrough = false)
            {
                Client = new WebSocketClient(Logger) { Network = network, IsHost = isHost, Crypt = crypt, PunchThroughEnabled = punchThrough };
                Client.TextFrame += (sender, e) => _received.Add((JObject.Parse(e.Text), e.WasEncrypted));
                Client.Open("ws://127.0.0.1:" + port + "/router");
            }

            /// <summary>
            /// Turns the anonymous object into JSON text; with plain false the encryption test sees
            /// the receiver get the frame flagged as encrypted.
            /// </summary>
            public void Send(object message, bool plain = true) => Client.Send(JObject.FromObject(message).ToString(), plain);

            public JObject Next() => NextWithEncryption().Message;

            public (JObject Message, bool WasEncrypted) NextWithEncryption()
            {
                // Waits at most 5000 ms, so a missing reply fails the test instead of blocking it.
                Assert.True(_received.TryTake(out (JObject, bool) item, 5000), "no message received");
                return item;
            }

            /// <summary>
            /// Registers at the router and returns the client id it gave.
            /// </summary>
            public string Auth()
            {
                // The router answers with its own netAuth message, and the id is read from the
                // client only after that answer has been taken.
                Send(new { m = "netAuth" });
                Assert.Equal("netAuth", (string)Next()["m"]);
                return Client.WebSocketServiceID;
            }

            /// <summary>
            /// Closes the connection normally; a test that needs the socket to drop without a close
            /// frame calls Client.Dispose instead.
            /// </summary>
            public void Dispose() => Client.Close();
        }

        [Fact]
        public void MessagesAreForwardedByNetworkAndClientId()
        {
            using WebServer server = StartRouter(out int port);
            using var host = new Peer(port, "fwdA", true);
            host.Auth();
            using var viewer1 = new Peer(port, "fwdA", false);
            string id1 = viewer1.Auth();
            using var viewer2 = new Peer(port, "fwdA", false);
            string id2 = viewer2.Auth();
            using var otherNetwork = new Peer(port, "fwdB", false);
            otherNetwork.Auth();
            Assert.NotEqual(id1, id2);

            // A viewer's message goes to the host, which receives it along with the sender's
            // clientID.
            viewer1.Send(new { m = "userlogin", clientID = id1 });
            JObject atHost = host.Next();
            Assert.Equal("userlogin", (string)atHost["m"]);
            Assert.Equal(id1, (string)atHost["clientID"]);

            // Host messages without clientID go to every viewer of fwdA, while one with clientID
            // goes only to that viewer, and order is kept. Viewer1 should therefore get all1 then
            // all2, and viewer2 should get all1, only2 and all2.
            host.Send(new { m = "all1" });
            host.Send(new { m = "only2", clientID = id2 });
            host.Send(new { m = "all2" });
            Assert.Equal("all1", (string)viewer1.Next()["m"]);
            Assert.Equal("all2", (string)viewer1.Next()["m"]);
            Assert.Equal("all1", (string)viewer2.Next()["m"]);
            Assert.Equal("only2", (string)viewer2.Next()["m"]);
            Assert.Equal("all2", (string)viewer2.Next()["m"]);
            // Next returns the first queued message, so if any fwdA traffic had reached fwdB, the
            // first message would not be the ping answer.
            otherNetwork.Send(new { m = "hostrouterpingreq" });
            Assert.Equal("routerhostpingansw", (string)otherNetwork.Next()["m"]);
        }

        [Fact]
        public void SecondHostIsRefusedAndNetworkInformationListsTheConnections()
        {
            using WebServer server = StartRouter(out int port);
            using var host = new Peer(port, "infoA", true);
            host.Auth();
            using var viewer = new Peer(port, "infoA", false);
            viewer.Auth();

            // A second host for infoA is refused while the connection is being opened.
            Assert.Throws<IOException>(() => new Peer(port, "infoA", true));

            // The answer has m RealTimeDK and d holding one line per connection. Splitting on
            // NewLine without empty entries gives two lines here, the host first and the viewer
            // second.
            viewer.Send(new { m = "getnetworkinformation", d = "infoA" });
            JObject answer = viewer.Next();
            Assert.Equal("RealTimeDK", (string)answer["m"]);
            string[] entries = ((string)answer["d"]).Split(Environment.NewLine, StringSplitOptions.RemoveEmptyEntries);
            Assert.Equal(2, entries.Length);
            Assert.StartsWith("RouterInformation||Netzwerk: infoA", entries[0]);
            Assert.EndsWith("Typ: Host", entries[0]);
            Assert.EndsWith("Typ: Viewer", entries[1]);
        }

        [Fact]
        public void EndedConnectionsLeaveTheNetworkAtOnce()
        {
            using WebServer server = StartRouter(out int port);
            var host = new Peer(port, "endA", true);
            host.Auth();
            using var viewer = new Peer(port, "endA", false);
            viewer.Auth();
            // This viewer leaves with a normal close. Waiting for ConnectionClose before querying
            // means the count is taken after its removal: three connections minus one gives two.
            var leaving = new Peer(port, "endA", false);
            leaving.Auth();
            var closed = new ManualResetEventSlim();
            leaving.Client.ConnectionClose += (sender, e) => closed.Set();
            leaving.Dispose();
            Assert.True(closed.Wait(5000));

            viewer.Send(new { m = "getnetworkinformation", d = "endA" });
            Assert.Equal(2, ((string)viewer.Next()["d"]).Split(Environment.NewLine, StringSplitOptions.RemoveEmptyEntries).Length);

            // The host's socket drops without a close frame; the router sees that a moment later.
            host.Client.Dispose();
            // Retries the new host up to 20 times, 100 ms apart. On the last attempt the catch
            // filter no longer matches, so the IOException ends the test instead of looping
            // forever.
            Peer nextHost = null;
            for (int attempt = 0; nextHost == null; attempt++)
            {
                try { nextHost = new Peer(port, "endA", true); }
                catch (IOException) when (attempt < 20) { Thread.Sleep(100); }
            }
            // A successful Auth shows that the dropped host's place in endA is free again.
            using (nextHost) { nextHost.Auth(); }
        }

        [Fact]
        public void HostPingIsAnsweredAndReportedEncryptedToXNet()
        {
            // Server and clients share the same pass and salt, so each side can read what the
            // other encrypts.
            var crypt = new CryptWithSalt("router test pass", "router test salt");
            using WebServer server = StartRouter(out int port, crypt);
            // xNet joins as host of the network named xNet. A ping from pingA is answered to the
            // sender in plain text and reported to xNet encrypted as "pingA.Alive|1".
            using var xNet = new Peer(port, "xNet", true, crypt);
            xNet.Auth();
            using var host = new Peer(port, "pingA", true, crypt);
            host.Auth();

            host.Send(new { m = "hostrouterpingreq" });
            (JObject answer, bool answerEncrypted) = host.NextWithEncryption();
            Assert.Equal("routerhostpingansw", (string)answer["m"]);
            Assert.False(answerEncrypted);
            (JObject alive, bool aliveEncrypted) = xNet.NextWithEncryption();
            Assert.Equal("pingA.Alive|1", (string)alive["d"]);
            Assert.True(aliveEncrypted);
        }

        [Fact]
        public void EncryptedMessagesStayEncryptedUnlessTheReceiverSetDecrypted()
        {
            var crypt = new CryptWithSalt("router test pass", "router test salt");
            using WebServer server = StartRouter(out int port, crypt);
            using var host = new Peer(port, "cryptA", true, crypt);
            host.Auth();
            using var viewer = new Peer(port, "cryptA", false, crypt);
            viewer.Auth();
            using var decryptedViewer = new Peer(port, "cryptA", false, crypt);
            decryptedViewer.Auth();
            // The ping reply is awaited so that setdecrypted has been sent and handled in turn
            // before the encrypted traffic that depends on it.
            decryptedViewer.Send(new { m = "setdecrypted" });
            decryptedViewer.Send(new { m = "hostrouterpingreq" });
            Assert.Equal("routerhostpingansw", (string)decryptedViewer.Next()["m"]);

            viewer.Send(new { m = "PostDK" }, plain: false);
            (JObject atHost, bool atHostEncrypted) = host.NextWithEncryption();
            Assert.Equal("PostDK", (string)atHost["m"]);
            Assert.True(atHostEncrypted);

            // The same encrypted message reaches the ordinary viewer still encrypted and the
            // decryptedViewer in plain text, with the same d in both.
            host.Send(new { m = "RealTimeDK", d = "dk|1" }, plain: false);
            (JObject atViewer, bool atViewerEncrypted) = viewer.NextWithEncryption();
            (JObject atDecrypted, bool atDecryptedEncrypted) = decryptedViewer.NextWithEncryption();
            Assert.Equal("dk|1", (string)atViewer["d"]);
            Assert.True(atViewerEncrypted);
            Assert.Equal("dk|1", (string)atDecrypted["d"]);
            Assert.False(atDecryptedEncrypted);
        }

        [Fact]
        public void PunchThroughInformationAndSteps()
        {
            using WebServer server = StartRouter(out int port);
            // Only the host enables punch-through, and the viewer's query should report this as v
            // "True".
            using var host = new Peer(port, "punchA", true, punchThrough: true);
            host.Auth();
            using var viewer = new Peer(port, "punchA", false);
            string viewerId = viewer.Auth();

            viewer.Send(new { m = "hostpunchthroughinformation" });
            Assert.Equal("True", (string)viewer.Next()["v"]);

            viewer.Send(new { m = "tcppunch", v = clsPunchThroughHelper.Serialize(new clsPunchThroughHelper { CurrentStep = 1 }) });
            var step2 = clsPunchThroughHelper.Deserialize<clsPunchThroughHelper>((string)host.Next()["v"]);
            Assert.Equal(2, step2.CurrentStep);
            Assert.Equal(viewerId, step2.ClientID);
            Assert.Equal("127.0.0.1", step2.ClientExternalIP);
            Assert.NotEqual(0, step2.ClientExternalPort);

            // The host returns step 3, and both peers should get step 4 with both endpoints. The
            // ports differ because host and viewer connect through separate sockets.
            step2.CurrentStep = 3;
            host.Send(new { m = "tcppunch", v = clsPunchThroughHelper.Serialize(step2) });
            foreach (Peer peer in new[] { host, viewer })
            {
                var step4 = clsPunchThroughHelper.Deserialize<clsPunchThroughHelper>((string)peer.Next()["v"]);
                Assert.Equal(4, step4.CurrentStep);
                Assert.Equal(step2.ClientExternalPort, step4.ClientExternalPort);
                Assert.Equal("127.0.0.1", step4.HostExternalIP);
                Assert.NotEqual(step2.ClientExternalPort, step4.HostExternalPort);
            }
        }

        /// <summary>
        /// The router's own factory, with a short idle timeout for its connections.
        /// </summary>
        private sealed class ShortIdleFactory : IServiceFactory
        {
            /// <summary>
            /// Wraps the default factory and adjusts what it creates.
            /// </summary>
            private readonly ServiceFactory _factory = new ServiceFactory(Path.GetTempPath(), Logger);

            public IService CreateInstance(ConnectionDetails connectionDetails)
            {
                IService service = _factory.CreateInstance(connectionDetails);
                // Only router services get IdleTimerTimeout 1000; any other service is returned
                // unchanged.
                if (service is SiMonRouterWebSocketService router) { router.IdleTimerTimeout = 1000; }
                return service;
            }
        }

        [Fact]
        public void IdleConnectionIsClosedAndItsNetworkFreed()
        {
            using WebServer server = StartRouter(out int port, factory: new ShortIdleFactory());
            using var host = new Peer(port, "idleA", true);
            // The handler is attached before Auth so a close that comes early is not missed. The
            // host sends nothing after Auth, so the router must close it within the five-second
            // wait.
            var closed = new ManualResetEventSlim();
            host.Client.ConnectionClose += (sender, e) => closed.Set();
            host.Auth();

            Assert.True(closed.Wait(5000));
            Assert.False(host.Client.IsOpen);
            using var nextHost = new Peer(port, "idleA", true);
            nextHost.Auth();
        }

        [Fact]
        public async System.Threading.Tasks.Task ProgramServesWebRootFilesAndAnswersBadRequests()
        {
            // A fresh temp folder with an index.html serves as the web root, passed to
            // Program.Start after the port string.
            string webRoot = Directory.CreateTempSubdirectory("RouterTests").FullName;
            File.WriteAllText(Path.Combine(webRoot, "index.html"), "<p>router</p>");
            int port = FreePort();
            using WebServer server = SiMonRouter.Program.Start(new[] { port.ToString(), webRoot });
            using var http = new HttpClient { BaseAddress = new Uri("http://127.0.0.1:" + port) };

            // "/" returns index.html, and a file that does not exist returns 404.
            Assert.Equal("<p>router</p>", await http.GetStringAsync("/"));
            Assert.Equal(HttpStatusCode.NotFound, (await http.GetAsync("/missing.txt")).StatusCode);

            using var tcp = new TcpClient("127.0.0.1", port);
            // A raw websocket upgrade to a path other than /router is answered with 400; only the
            // status line is read.
            byte[] request = Encoding.ASCII.GetBytes("GET /other HTTP/1.1\r\nUpgrade: websocket\r\nConnection: Upgrade\r\n\r\n");
            tcp.GetStream().Write(request, 0, request.Length);
            Assert.StartsWith("HTTP/1.1 400", new StreamReader(tcp.GetStream()).ReadLine());
            // Removes the temp web root with its file.
            Directory.Delete(webRoot, true);
        }
    }
}
