/*
 * Writes the log lines of the websocket classes. The interface lets a caller hand in its own
 * logger, and the console class stamps each line with the local time and a three-letter level.
 */
using System;

namespace WebSockets.Common
{
    public interface IWebSocketLogger
    {
        void Information(string format, params object[] args);
        void Warning(string format, params object[] args);
        void Error(string format, params object[] args);
        void Error(Exception exception);
    }

    /// <summary>
    /// Writes the websocket log lines to the console.
    /// </summary>
    public class WebSocketLogger : IWebSocketLogger
    {
        public void Information(string format, params object[] args) => Write("INF", format, args);

        public void Warning(string format, params object[] args) => Write("WRN", format, args);

        public void Error(string format, params object[] args) => Write("ERR", format, args);

        public void Error(Exception exception) => Write("ERR", exception.ToString());

        private static void Write(string level, string format, params object[] args)
        {
            // Without arguments the format is written as given, so braces in a message, such as
            // the exception text from Error(Exception), cannot make string.Format throw.
            string text = args == null || args.Length == 0 ? format : string.Format(format, args);
            Console.WriteLine("{0:yyyy-MM-dd HH:mm:ss.fff} [{1}] {2}", DateTime.Now, level, text);
        }
    }
}
