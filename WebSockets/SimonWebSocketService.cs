/*
 * Handles a websocket connection whose text frames are parsed as JSON and passed on through
 * onMyReceived. Parse failures are only logged.
 */
using System.IO;
using Newtonsoft.Json.Linq;
using WebSockets.Common;
using WebSockets.Common.Events;
using WebSockets.Events;
using System;
using System.Collections.Generic;
using System.Net.Sockets;

namespace WebSockets.Server
{
    public class SimonWebSocketService : WebSocketService
    {
        public SimonWebSocketService(Stream stream, TcpClient tcpClient, string header, IWebSocketLogger logger)
        : base(stream, tcpClient, header,true, logger)
        {            
            // Every text frame of this connection is routed through ParseAndRaiseEvent.
            base.TextFrame += new EventHandler<TextFrameEventArgs>(ParseAndRaiseEvent);
        }

        private void ParseAndRaiseEvent(object sender, TextFrameEventArgs e)
        {
            try
            {
                JObject obj = JObject.Parse(e.Text);
                // Event payload is a list of this connection's UID, the parsed object and the
                // service itself, in that order, so receivers can reply.
                onMyReceived(new TextEventArgs(new List<dynamic>() { _UID, obj, this }));
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
        }

        

        private string ParseAndRespondMessage(string inMsg)
        {
            string sheme = System.IO.File.ReadAllText("Sheme.html");
            JToken dataToken = JObject.Parse(inMsg).GetValue("callback_id");
            sheme = new JObject
            {
                new JProperty("callback_id", dataToken),
                new JProperty("data", sheme)
            }.ToString();
			
            return sheme;
        }

    }
}
