using System;
using System.Collections.Generic;

namespace WebSockets.Common.Events
{
    /// <summary>
    /// A received message handed on to the program: the connection's id, the parsed message and the connection.
    /// </summary>
    public class TextEventArgs : EventArgs
    {
        public List<dynamic> Data { get; }

        public TextEventArgs(List<dynamic> data)
        {
            Data = data;
        }
    }
}
