/*
 * Routes JSON text messages between websocket connections that are grouped by a network name, with
 * at most one host per network and any number of viewers. Every accepted router connection is
 * added to a shared static registry and is removed again when its idle timer fires. Each text
 * frame is parsed, and its "m", "clientID" and "tn" fields are packed into a data object for the
 * static message handler. The handler first runs the special handler that matches "m", if there is
 * one. The original text is then forwarded to peers unless that handler returned false. Special
 * handlers reply to the sender, change per-connection state (network, subscriptions, decrypted
 * flag) or relay TCP punch-through steps between a viewer and its host.
 */
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Timers;
using WebSockets.Common;
using WebSockets.Common.Extensions;
using WebSockets.Common.Punchthrough;
using WebSockets.Events;

namespace WebSockets.Server
{
    /// <summary>
    /// Process-wide registry shared by every router connection; forwarding, info queries and
    /// punch-through lookups all scan it to find peers by network, host role and UID.
    /// </summary>
    internal static class SimonRouterOpenConnections
    {
        /// <summary>
        /// Entries are added in CanConnect and removed by the idle-timer handler, both of which
        /// lock the list itself while changing it.
        /// </summary>
        internal static readonly List<SiMonRouterWebSocketService> OpenConnections = new List<SiMonRouterWebSocketService>();

        internal static Dictionary<string, int> MessageCounter = new Dictionary<string, int>();
    }

    /// <summary>
    /// One router peer; its Network, IsHost, _UID and Subscriptions from the base class decide
    /// which forwarded messages reach it.
    /// </summary>
    public class SiMonRouterWebSocketService : WebSocketService
    {
        /// <summary>
        /// Set by a "setdecrypted" message and never cleared here; while true, every send to this
        /// connection passes true as Send's second argument, however the original message arrived.
        /// </summary>
        public bool WantsDecryptedMessages;

        public SiMonRouterWebSocketService(ConnectionDetails connectionDetails, IWebSocketLogger logger)
            : base(connectionDetails, logger)
        {
            try
            {
                // Attaching both handlers here routes every text frame and every idle timeout of
                // this connection through this class; a failure is only logged, leaving the
                // instance partly wired.
                base.TextFrame += SimonRouterWebSocketServiceOnTextFrame;
                base.OnIdleTimer += OnSimonRouterIdleTimer;
                // Overrides the base idle timeout for router connections; when it elapses,
                // OnSimonRouterIdleTimer removes and disposes the connection.
                IdleTimerTimeout = 300000;
            }
            catch (Exception e)
            {
                _logger.Error(e);
            }
        }



        /// <summary>
        /// Builds one pipe-delimited status line for getnetworkinformation, for example "|Netzwerk:
        /// A|Startzeit: &lt;time&gt;|IdleTime: &lt;elapsed&gt;|IP: &lt;endpoint&gt;|Typ: Host"; the
        /// null-conditional leaves IdleTime empty when there is no stopwatch.
        /// </summary>
        public string GetInformationString()
        {
            string sRet = "";

            sRet += "";
            sRet += "|Netzwerk: " + Network;
            sRet += "|Startzeit: " + ConnectTimeStamp.ToString();
            sRet += "|IdleTime: " + IdleStopWatch?.Elapsed.ToString();
            sRet += "|IP: " + this._tcpClient.Client.RemoteEndPoint.ToString();
            sRet += "|Typ: " + (IsHost ? "Host" : "Viewer");
            return sRet;
        }


        private void OnSimonRouterIdleTimer(object sender, ElapsedEventArgs e)
        {
            lock (SimonRouterOpenConnections.OpenConnections)
            {
                // Removing the entry under the same lock CanConnect uses stops this connection
                // from being found as a forward target before it is disposed.
                SimonRouterOpenConnections.OpenConnections.Remove(this);
            }

            // Unsubscribing before Dispose keeps this handler from running again for the same
            // instance.
            base.OnIdleTimer -= OnSimonRouterIdleTimer;
            Dispose();
        }

        /// <summary>
        /// When strings are sent to the websocket server this method is called.  The server
        /// will respond to the server if the message ends in a carriage return '\r'.
        /// </summary>
        public override void Respond()
        {
            // Runs the base frame loop in server mode on this connection's own stream and socket.
            OpenBlocking(_stream, _tcpClient.Client, false);
        }

        protected override void OpenBlocking(Stream stream, Socket socket, bool isClient)
        {
            base.OpenBlocking(stream, socket, isClient);
        }

        public override bool CanConnect()
        {
            lock (SimonRouterOpenConnections.OpenConnections)
            {
                // Allows one host per network: a host is refused when the registry already holds a
                // host with the same Network, while viewers always pass. For example, with a host
                // for "A" registered, a second host for "A" gets false and a warning, and a viewer
                // for "A" is added.
                if ((IsHost)
                    && (SimonRouterOpenConnections.OpenConnections.Where(item => item.Network == Network && item.IsHost).Count() != 0))
                {
                    _logger.Warning("Connection refused for network {0}", Network);
                    return false;
                }
            }
            lock (SimonRouterOpenConnections.OpenConnections)
            {
                // Only accepted connections join the registry, so they become visible to
                // forwarding and info queries only after this point.
                SimonRouterOpenConnections.OpenConnections.Add(this);
            }

            return true;
        }

        public override void Refuse()
        {
            try
            {
                // Still runs the base handshake, with its flag set to true, for a refused
                // connection; any exception is logged rather than thrown.
                PerformHandshake(_stream, true);
            }
            catch (Exception c)
            {
                _logger.Error(c);
            }
        }

        protected void SimonRouterWebSocketServiceOnTextFrame(object sender, TextFrameEventArgs args)
        {
            string OrgMsg = args.Text;

            // Parsing comes before the try block, so only the field extraction below is guarded.
            // The handler call after it runs even when extraction throws, using whatever values
            // were set before the failure.
            JObject OrgObj = JObject.Parse(OrgMsg);
            // The target defaults to the sender's own network; "tn" can point to another one,
            // which the default forwarding then checks against the target host's allowlist.
            string TargetNetwork = Network;
            string ClientId = "";
            string MsgType = "";

            try
            {
                // Device ID of Client
                if (OrgObj.Property("clientID") != null)
                {
                    ClientId = OrgObj.GetValue("clientID").ToString();
                }
                // Message type
                if (OrgObj.Property("m") != null)
                {
                    MsgType = OrgObj.GetValue("m").ToString();
                }

                // Network of target
                if (OrgObj.Property("tn") != null)
                {
                    TargetNetwork = OrgObj.GetValue("tn").ToString();
                }

                // Stamps the sender's network as "sn" on the parsed object only when the message
                // doesn't already carry one.
                if (OrgObj.Property("sn") == null)
                { OrgObj.Add(new JProperty("sn", Network)); }
            }
            catch (Exception exception)
            {
                _logger.Error("Exception occured: {0}. Message is {1}", exception.Message, OrgMsg);

            }


            SiMonRouterWebsocketServiceMessageHandler.HandleMessage(new SiMonRouterWebsocketServiceMessageHandlerData(
                this,
                args,
                OrgMsg,
                OrgObj,
                TargetNetwork,
                ClientId,
                MsgType
                ));

        }

        /// <summary>
        /// True when the target's allowed-source list holds InputNetwork or "*", skipping empty
        /// entries. For example, the list ["A","*"] with input "B" fails on "A" and matches on "*";
        /// an empty input, a null target or an empty list gives false.
        /// </summary>
        public Boolean SiMonAllowsNetwork(string InputNetwork, WebSocketService TargetService)
        {
            if (string.IsNullOrEmpty(InputNetwork)) { return false; }
            if (TargetService == null) { return false; }
            if (TargetService._partnerallowedsourcenetworks.Count <= 0) { return false; }
            foreach (string tmpNetwork in TargetService._partnerallowedsourcenetworks)
            {
                if (!string.IsNullOrEmpty(tmpNetwork))
                {
                    if (tmpNetwork == InputNetwork) { return true; }
                    else if (tmpNetwork == "*") { return true; }
                }
            }
            return false;
        }

    }

    public static class SiMonRouterWebsocketServiceMessageHandler
    {
        /// <summary>
        /// Dispatch table from the "m" value to a handler, matched exactly and case-sensitively.
        /// Each handler's result says whether default forwarding still runs afterwards; only
        /// Handle_GetNetworkInformation returns true.
        /// </summary>
        private static List<(string, Func<SiMonRouterWebsocketServiceMessageHandlerData, Boolean>)?> ListOfActions = new List<(string, Func<SiMonRouterWebsocketServiceMessageHandlerData, Boolean> F)?>()
        {
            ("getnetworkinformation", Handle_GetNetworkInformation),
            ("netAuth", Handle_NetAuth),
            ("hostrouterpingreq", Handle_HostRouterPingReq),
            ("setdecrypted", Handle_SetDecrypted),
            ("hostpunchthroughinformation", Handle_HostPunchThroughInformation),

            ("tcppunch", Handle_TCPPunch)
        };

        public static void HandleMessage(SiMonRouterWebsocketServiceMessageHandlerData input)
        {
            (string, Func<SiMonRouterWebsocketServiceMessageHandlerData, Boolean>)? TmpAction = ListOfActions.Find(x => (x.HasValue ? x.GetValueOrDefault().Item1 : null) == input.MsgType);
            Boolean DefaultEvent = true;
            if (TmpAction != null)
            {
                DefaultEvent = TmpAction.Value.Item2(input);
            }
            if (DefaultEvent)
            {
                DefaultHandlerFunction(input);
            }
        }


        /// <summary>
        /// Weiterleiten von allem möglichen an enspr. Geräte...
        /// </summary>
        /// <param name="input"></param>
        static void DefaultHandlerFunction(SiMonRouterWebsocketServiceMessageHandlerData input)
        {
            try
            {
                // Candidates are peers in the target network, other than the sender, with at least
                // one subscription. netAuth supplies one by adding "*", so connections that
                // skipped netAuth receive no forwarded text.
                List<SiMonRouterWebSocketService> tmpList = SimonRouterOpenConnections.OpenConnections
                    .Where(item => item.Network == input.TargetNetwork && item != input.MyWebSocketService && item.Subscriptions.Count > 0)
                    .ToList();

                // A host sender can address one client by clientID or broadcast to all candidates;
                // a viewer sender only reaches the first host among the candidates.
                if (input.MyWebSocketService.IsHost)
                {
                    // Gerät am Client suchen
                    if (!string.IsNullOrEmpty(input.ClientId))
                    {
                        SiMonRouterWebSocketService tmpWService = tmpList.FirstOrDefault(item => item._UID == input.ClientId);
                        if (tmpWService == null) { return; } // keine Default-Aktion, die das Weiterleiten am Host sperren würde

                        // A host target must allow the sender's network. For example, a host in
                        // "A" sends tn "B" with the clientID of B's host: an allowlist of ["A"]
                        // delivers the message, while ["C"] drops it silently.
                        if ((tmpWService.IsHost) && (!input.MyWebSocketService.SiMonAllowsNetwork(input.MyWebSocketService.Network, tmpWService)))
                        { return; }

                        // Recipients that asked for decrypted messages always get true as Send's
                        // flag; others get the inverse of the sender's WasEncrypted, so the flag
                        // follows how the message arrived.
                        if (tmpWService.WantsDecryptedMessages)
                        {
                            tmpWService.Send(input.MyTextEventArgs.Text, true);
                        }
                        else
                        {
                            tmpWService.Send(input.MyTextEventArgs.Text, !input.MyTextEventArgs.WasEncrypted);
                        }
                    }
                    // an alle gehen
                    else
                    {
                        foreach (SiMonRouterWebSocketService item in tmpList)
                        {
                            if (item != null)
                            {
                                // When broadcasting, viewers always receive the message; other
                                // hosts receive it only when their allowlist permits the sender's
                                // network.
                                if ((!item.IsHost) || (input.MyWebSocketService.SiMonAllowsNetwork(input.MyWebSocketService.Network, item)))
                                {
                                    if (item.WantsDecryptedMessages)
                                    {
                                        item.Send(input.MyTextEventArgs.Text, true);
                                    }
                                    else
                                    {
                                        item.Send(input.MyTextEventArgs.Text, !input.MyTextEventArgs.WasEncrypted);
                                    }
                                }
                            }
                        }
                    }

                }
                else
                {
                    // A viewer's message goes to the target network's host without any allowlist
                    // check.
                    SiMonRouterWebSocketService tmpHost = tmpList.FirstOrDefault(item => item.IsHost);
                    if (tmpHost != null)
                    {
                        if (tmpHost.WantsDecryptedMessages)
                        {
                            tmpHost.Send(input.MyTextEventArgs.Text, true);
                        }
                        else
                        {
                            tmpHost.Send(input.MyTextEventArgs.Text, !input.MyTextEventArgs.WasEncrypted);
                        }
                    }
                }
            }
            catch (Exception exc)
            {
                // Forwarding errors are logged through the sender's logger and not rethrown.
                input.MyWebSocketService._logger.Error(exc);
            }
        }

        /// <summary>
        /// Get the connections information
        /// </summary>
        /// <param name="input"></param>
        static Boolean Handle_GetNetworkInformation(SiMonRouterWebsocketServiceMessageHandlerData input)
        {
            string SingleNetwork = "";
            JObject OrgObj = JObject.Parse(input.OrgMsg);
            // An optional "d" limits the report to a single network; without it every registered
            // connection is listed.
            if (OrgObj.Property("d") != null)
            {
                SingleNetwork = OrgObj.GetValue("d").ToString();
            }

            JObject tmpRealTimeDK = new JObject();
            tmpRealTimeDK.Add("m", "RealTimeDK");

            IOrderedEnumerable<SiMonRouterWebSocketService> orderedEnum = null;

            if (String.IsNullOrEmpty(SingleNetwork))
            {
                // Sorted by network, then ThenByDescending(IsHost) puts each network's host (true)
                // before its viewers.
                orderedEnum = SimonRouterOpenConnections.OpenConnections
                    .OrderBy(x => x.Network)
                    .ThenByDescending(y => y.IsHost);
            }
            else
            {
                orderedEnum = SimonRouterOpenConnections.OpenConnections
                    .Where(x => x.Network == SingleNetwork)
                    .OrderBy(x => x.Network)
                    .ThenByDescending(y => y.IsHost);
            }

            String RetVal = "";
            foreach (SiMonRouterWebSocketService item in orderedEnum)
            {
                RetVal += item.GetInformationString() + Environment.NewLine;
            }
            // The reply body is "RouterInformation|" followed by one newline-terminated line per
            // connection; an empty result gives just "RouterInformation|".
            tmpRealTimeDK.Add("d", "RouterInformation|" + RetVal);

            input.MyWebSocketService.Send(tmpRealTimeDK.ToString(), !input.MyTextEventArgs.WasEncrypted);
            // Returning true also lets the default handler forward the original request to the
            // target network's peers.
            return true;
        }

        static Boolean Handle_NetAuth(SiMonRouterWebsocketServiceMessageHandlerData input)
        {
            // Joins or moves the sender to the network from "tn", or keeps its current one. The
            // "*" subscription makes it eligible as a forwarding candidate.
            input.MyWebSocketService.Network = input.TargetNetwork;
            input.MyWebSocketService.Subscriptions.Add("*");
            JObject tmpAnswer = new JObject();
            tmpAnswer.Add("m", "netAuth");
            // Echoes the connection's _UID, which hosts then use as "clientID" to address this
            // client.
            tmpAnswer.Add("clientID", input.MyWebSocketService._UID);
            input.MyWebSocketService.Send(tmpAnswer.ToString(), !input.MyTextEventArgs.WasEncrypted);
            return false;
        }

        static Boolean Handle_HostRouterPingReq(SiMonRouterWebsocketServiceMessageHandlerData input)
        {
            JObject tmpAnswer = new JObject();
            tmpAnswer.Add("m", "routerhostpingansw");
            input.MyWebSocketService.Send(tmpAnswer.ToString(), !input.MyTextEventArgs.WasEncrypted);

            // Pings from networks other than "xNet" also notify the xNet host, if one is
            // connected. For example, network "A" sends d "A.Alive|1" with flag false; pings from
            // xNet itself get only the direct answer.
            if (input.MyWebSocketService.Network != "xNet")
            {
                SiMonRouterWebSocketService tmpXNet = SimonRouterOpenConnections.OpenConnections
                    .FirstOrDefault(x => x.Network == "xNet" && x.IsHost);
                if (tmpXNet != null)
                {
                    JObject tmpRealTime = new JObject();
                    tmpRealTime.Add("m", "RealTimeDK");
                    tmpRealTime.Add("d", input.MyWebSocketService.Network + ".Alive|1");
                    tmpXNet.Send(tmpRealTime.ToString(), false);
                }
            }

            return false;
        }

        static Boolean Handle_SetDecrypted(SiMonRouterWebsocketServiceMessageHandlerData input)
        {
            // No reply is sent, and returning false keeps the request from being forwarded.
            input.MyWebSocketService.WantsDecryptedMessages = true;
            return false;
        }

        static Boolean Handle_HostPunchThroughInformation(SiMonRouterWebsocketServiceMessageHandlerData input)
        {
            // The lookup doesn't exclude the sender, so a host asking receives its own
            // punch-through setting.
            SiMonRouterWebSocketService tmpHost = SimonRouterOpenConnections.OpenConnections
                .FirstOrDefault(x => x.Network == input.MyWebSocketService.Network && x.IsHost);

            JObject tmpRealTimeObject = new JObject();
            tmpRealTimeObject.Add("m", "hostpunchthroughinformation");
            // "v" is the string "True" or "False", not a JSON boolean; it stays "False" when the
            // network has no host.
            tmpRealTimeObject.Add("v", "False");
            if (tmpHost != null)
            {
                if (tmpHost._partnerpunchthroughenabled)
                {
                    tmpRealTimeObject["v"] = "True";
                }
            }
            input.MyWebSocketService.Send(tmpRealTimeObject.ToString(), !input.MyTextEventArgs.WasEncrypted);
            return false;
        }

        /// <summary>
        /// Relays the punch-through exchange through the router, with "v" holding a serialized
        /// clsPunchThroughHelper that is rewritten at each step. Only steps 1 and 3 are acted on;
        /// other values, or an empty "v", produce no message.
        /// </summary>
        static Boolean Handle_TCPPunch(SiMonRouterWebsocketServiceMessageHandlerData input)
        {
            JObject OrgObj = JObject.Parse(input.OrgMsg);
            string TmpMsg = "";
            if (OrgObj.Property("v") != null)
            {
                TmpMsg = OrgObj.GetValue("v").ToString();
            }
            if (!string.IsNullOrWhiteSpace(TmpMsg))
            {
                clsPunchThroughHelper tmpStep = clsPunchThroughHelper.Deserialize<clsPunchThroughHelper>(TmpMsg);
                input.MyWebSocketService._logger.Information(tmpStep.GetFormatedInfo());
                input.MyWebSocketService._logger.Information("Additional client info rmt:" + input.MyWebSocketService._tcpClient.Client.RemoteEndPoint.ToString() + " lcl:" + input.MyWebSocketService._tcpClient.Client.LocalEndPoint.ToString());
                if (tmpStep != null)
                {
                    switch (tmpStep.CurrentStep)
                    {
                        // Step 1 comes from a viewer. The router records the viewer's remote
                        // endpoint as seen on its own TCP connection, advances to step 2 with the
                        // viewer's UID and forwards the message to the subscribed host of the same
                        // network.
                        case 1:
                            // Client sends Step 1, send to host.
                            // External Port of vies/client is unknown.
                            tmpStep.SetStep2(input.MyWebSocketService._UID);
                            tmpStep.ClientExternalIP = (input.MyWebSocketService._tcpClient.Client.RemoteEndPoint as System.Net.IPEndPoint).Address.ToString();
                            tmpStep.ClientExternalPort = (input.MyWebSocketService._tcpClient.Client.RemoteEndPoint as System.Net.IPEndPoint).Port;
                            OrgObj["v"] = clsPunchThroughHelper.Serialize(tmpStep);

                            SiMonRouterWebSocketService tmpHost = SimonRouterOpenConnections.OpenConnections
                                .Where(item => item.Network == input.MyWebSocketService.Network && item != input.MyWebSocketService && item.Subscriptions.Count > 0)
                                .ToList()
                                .FirstOrDefault(item => item.IsHost);


                            if (tmpHost != null)
                            {
                                if (tmpHost.WantsDecryptedMessages)
                                {
                                    tmpHost.Send(OrgObj.ToString(), true);
                                }
                                else
                                {
                                    tmpHost.Send(OrgObj.ToString(), !input.MyTextEventArgs.WasEncrypted);
                                }
                            }
                            break;
                        // Step 3 comes from the host. The viewer is found by the ClientID stored
                        // in step 2, the step is set to 4 with the host's endpoint, and the same
                        // message goes to both host and viewer; nothing is sent when the viewer is
                        // gone.
                        case 3:
                            SiMonRouterWebSocketService tmpViewer = SimonRouterOpenConnections.OpenConnections
                                .Where(item => item.Network == input.MyWebSocketService.Network && item != input.MyWebSocketService && item.Subscriptions.Count > 0)
                                .ToList()
                            .FirstOrDefault(x => x._UID == tmpStep.ClientID);

                            if (tmpViewer != null)
                            {
                                tmpStep.SetStep4();
                                tmpStep.HostExternalIP = (input.MyWebSocketService._tcpClient.Client.RemoteEndPoint as System.Net.IPEndPoint).Address.ToString();
                                tmpStep.HostExternalPort = (input.MyWebSocketService._tcpClient.Client.RemoteEndPoint as System.Net.IPEndPoint).Port;
                                OrgObj["v"] = clsPunchThroughHelper.Serialize(tmpStep);

                                if (input.MyWebSocketService.WantsDecryptedMessages)
                                {
                                    input.MyWebSocketService.Send(OrgObj.ToString(), true);
                                }
                                else
                                {
                                    input.MyWebSocketService.Send(OrgObj.ToString(), !input.MyTextEventArgs.WasEncrypted);
                                }

                                if (tmpViewer.WantsDecryptedMessages)
                                {
                                    tmpViewer.Send(OrgObj.ToString(), true);
                                }
                                else
                                {
                                    tmpViewer.Send(OrgObj.ToString(), !input.MyTextEventArgs.WasEncrypted);
                                }
                            }


                            break;

                    }
                }
            }


            // Always false, so punch messages never pass through default forwarding.
            return false;
        }

    }
    /// <summary>
    /// Carries the values extracted once in the text-frame handler to dispatch and handlers. OrgMsg
    /// keeps the original text, which default forwarding sends unchanged.
    /// </summary>
    public class SiMonRouterWebsocketServiceMessageHandlerData
    {
        public SiMonRouterWebSocketService MyWebSocketService { get; set; }
        public TextFrameEventArgs MyTextEventArgs { get; set; }
        public string OrgMsg { get; set; }
        public JObject OrgObj { get; set; }
        public string TargetNetwork { get; set; }
        public string ClientId { get; set; }
        public string MsgType { get; set; }



        public SiMonRouterWebsocketServiceMessageHandlerData(SiMonRouterWebSocketService myWebSocketService, TextFrameEventArgs myTextEventArgs, string orgMsg, JObject orgObj, string targetNetwork, string clientId, string msgType)
        {
            MyWebSocketService = myWebSocketService;
            MyTextEventArgs = myTextEventArgs;
            OrgMsg = orgMsg;
            OrgObj = orgObj;
            TargetNetwork = targetNetwork;
            ClientId = clientId;
            MsgType = msgType;
        }
    }
}
