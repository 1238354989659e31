using System;
using System.IO;
using System.Text;

namespace WebSockets.Common.Extensions
{
    public static class HttpHeaderExtensions
    {
        /// <summary>
        /// Reads an HTTP header up to and including the empty line, byte by byte so that nothing after it is taken
        /// from the stream. Returns null when the stream ends first.
        /// </summary>
        public static string ReadHttpHeader(this Stream stream)
        {
            var header = new StringBuilder();
            while (header.Length < 4 || header[^4] != '\r' || header[^3] != '\n' || header[^2] != '\r' || header[^1] != '\n')
            {
                int b = stream.ReadByte();
                if (b < 0) { return null; }
                header.Append((char)b);
            }
            return header.ToString();
        }

        /// <summary>
        /// Returns the value of the header field with the given name (case-insensitive), or null.
        /// </summary>
        public static string GetHeaderValue(this string header, string name)
        {
            foreach (string line in header.Split("\r\n"))
            {
                int colon = line.IndexOf(':');
                if (colon > 0 && string.Equals(line.Substring(0, colon).Trim(), name, StringComparison.OrdinalIgnoreCase))
                {
                    return line.Substring(colon + 1).Trim();
                }
            }
            return null;
        }
    }
}
