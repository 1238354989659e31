using System;
using System.Net;
using System.Threading;
using CryptoLib;
using WebSockets.Common;
using WebSockets.Server;

namespace SiMonRouter
{
    /// <summary>
    /// Starts the router: SiMonRouter [port] [webroot]. Without arguments the settings (environment variables)
    /// SIMON_ROUTER_PORT (default 80) and SIMON_ROUTER_WEBROOT (default: the program's folder) are used;
    /// SIMON_ROUTER_IP sets the address to listen on (default 127.0.0.1), SIMON_AES_PASS and
    /// SIMON_AES_SALT the key for encrypted messages. It runs until stopped (Ctrl+C).
    /// </summary>
    public static class Program
    {
        public static void Main(string[] args)
        {
            using WebServer server = Start(args);
            var stopped = new ManualResetEventSlim();
            Console.CancelKeyPress += (sender, e) => { e.Cancel = true; stopped.Set(); };
            stopped.Wait();
        }

        public static WebServer Start(string[] args)
        {
            string port = args.Length > 0 ? args[0] : Environment.GetEnvironmentVariable("SIMON_ROUTER_PORT") ?? "80";
            string webRoot = args.Length > 1 ? args[1] : Environment.GetEnvironmentVariable("SIMON_ROUTER_WEBROOT");
            string address = Environment.GetEnvironmentVariable("SIMON_ROUTER_IP") ?? "127.0.0.1";
            string aesPass = Environment.GetEnvironmentVariable("SIMON_AES_PASS");
            var logger = new WebSocketLogger();
            var server = new WebServer(new ServiceFactory(webRoot, logger), logger);
            if (!string.IsNullOrEmpty(aesPass))
            {
                server.Crypt = new CryptWithSalt(aesPass, Environment.GetEnvironmentVariable("SIMON_AES_SALT"));
            }
            server.Listen(IPAddress.Parse(address), int.Parse(port));
            return server;
        }
    }
}
