/*
 * Serves static files from a web root to plain HTTP GETs. Respond maps the request path onto a
 * file below the root, writes either a 200 with a content type chosen by extension or a 404, and
 * then closes the stream. WriteResponse builds a minimal header with Content-Length and
 * Connection: close, and BadRequestService uses it too.
 */
using System.Collections.Generic;
using System.IO;
using System.Text;
using WebSockets.Common;

namespace WebSockets.Server.Http
{
    /// <summary>
    /// Answers an HTTP GET with the file at that path below the web root ("/" gives index.html), or 404.
    /// </summary>
    public class HttpService : IService
    {
        private static readonly Dictionary<string, string> ContentTypes = new Dictionary<string, string>
        {
            { ".html", "text/html" }, { ".htm", "text/html" }, { ".css", "text/css" }, { ".js", "application/javascript" },
            { ".json", "application/json" }, { ".txt", "text/plain" }, { ".png", "image/png" }, { ".jpg", "image/jpeg" },
            { ".gif", "image/gif" }, { ".svg", "image/svg+xml" }, { ".ico", "image/x-icon" }
        };

        private readonly Stream _stream;
        private readonly string _path;
        private readonly string _webRoot;
        private readonly IWebSocketLogger _logger;

        public HttpService(Stream stream, string path, string webRoot, IWebSocketLogger logger)
        {
            _stream = stream;
            _path = path;
            _webRoot = webRoot;
            _logger = logger;
        }

        public void Respond()
        {
            // The query is cut off and percent escapes are decoded, so "/a%20b.html?x=1" becomes
            // "a b.html".
            string relativePath = System.Uri.UnescapeDataString(_path.Split('?')[0]).TrimStart('/');
            if (relativePath.Length == 0) { relativePath = "index.html"; }
            // The root ends in exactly one separator, so for root "wwwroot" the StartsWith check
            // below cannot match a sibling folder such as "wwwroot2".
            string root = Path.GetFullPath(_webRoot).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
            string file = Path.GetFullPath(Path.Combine(root, relativePath));
            // GetFullPath resolves ".." segments, so a path like "../secret.txt" ends outside the
            // root, fails StartsWith and gets a 404 like a missing file.
            if (file.StartsWith(root) && File.Exists(file))
            {
                // TryGetValue leaves contentType null for an unlisted extension such as ".zip",
                // which then falls back to application/octet-stream.
                ContentTypes.TryGetValue(Path.GetExtension(file).ToLowerInvariant(), out string contentType);
                WriteResponse(_stream, "200 OK", contentType ?? "application/octet-stream", File.ReadAllBytes(file));
            }
            else
            {
                _logger.Warning("File not found: {0}", file);
                WriteResponse(_stream, "404 Not Found", "text/html", Encoding.UTF8.GetBytes("<html><body><h1>404 Not Found</h1></body></html>"));
            }
            Dispose();
        }

        internal static void WriteResponse(Stream stream, string status, string contentType, byte[] body)
        {
            byte[] header = Encoding.ASCII.GetBytes("HTTP/1.1 " + status + "\r\nContent-Type: " + contentType
                + "\r\nContent-Length: " + body.Length + "\r\nConnection: close\r\n\r\n");
            stream.Write(header, 0, header.Length);
            stream.Write(body, 0, body.Length);
            stream.Flush();
        }

        public void Dispose()
        {
            _stream.Dispose();
        }
    }
}
