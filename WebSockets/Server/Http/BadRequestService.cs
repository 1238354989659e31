/*
 * Answers a connection with a fixed 400 page, logs the request line and then closes the stream.
 */
using System.IO;
using System.Text;
using WebSockets.Common;

namespace WebSockets.Server.Http
{
    /// <summary>
    /// Answers a request that no other service takes with 400 Bad Request.
    /// </summary>
    public class BadRequestService : IService
    {
        private readonly Stream _stream;
        private readonly string _header;
        private readonly IWebSocketLogger _logger;

        public BadRequestService(Stream stream, string header, IWebSocketLogger logger)
        {
            _stream = stream;
            _header = header;
            _logger = logger;
        }

        public void Respond()
        {
            // Only the request line, such as "POST /x HTTP/1.1", is logged; Split still gives one
            // element when the header has no line break.
            _logger.Warning("Bad request: {0}", _header.Split("\r\n")[0]);
            HttpService.WriteResponse(_stream, "400 Bad Request", "text/html", Encoding.UTF8.GetBytes("<html><body><h1>400 Bad Request</h1></body></html>"));
            // Respond disposes the stream, so an instance answers only once.
            Dispose();
        }

        public void Dispose()
        {
            _stream.Dispose();
        }
    }
}
