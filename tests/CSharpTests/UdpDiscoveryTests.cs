/*
 * Checks LAN discovery on loopback. modNetwork.SendUDP sends an encrypted hello to a UdpListener,
 * whose callback decrypts it with DefaultCryptoService and completes a TaskCompletionSource that
 * the test awaits for up to ten seconds. The expected text has four |-separated fields: name,
 * type, command and SiMon, and the "8080" list item is not among them. Other tests check that
 * HostStandIn answers an encrypted @requesthello and that blank datagrams never reach the ICrypt.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using CryptoLib;
using SiMon_Classes;
using SiMon_Common.Services;
using SiMon_Common.Web;
using SiMonHost;
using Xunit;

namespace CSharpTests
{
    /// <summary>
    /// LAN discovery on loopback only: SiMon_Classes' modNetwork sends a host hello to 127.0.0.1, SiMon_Common's UdpListener takes
    /// it and DefaultCryptoService decrypts it, as the find-connections screen does; the host stand-in answers a request.
    /// </summary>
    public class UdpDiscoveryTests
    {
        private static int FreeUdpPort()
        {
            // Binding to port 0 yields a free port, which is released when the probe is disposed
            // so the listener can bind it.
            using var probe = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0));
            return ((IPEndPoint)probe.Client.LocalEndPoint).Port;
        }

        [Fact]
        public async Task HostHelloSentToLoopbackIsReceivedAndDecrypted()
        {
            var crypt = new CryptWithSalt("discovery test pass", "discovery test salt");
            var cryptoService = new DefaultCryptoService(crypt);
            int port = FreeUdpPort();
            var listener = new UdpListener(IPAddress.Loopback, port);
            // RunContinuationsAsynchronously keeps the awaiting test from running on the
            // listener's receive callback, and TrySetResult ignores any later datagrams.
            var received = new TaskCompletionSource<string>(TaskCreationOptions.RunContinuationsAsynchronously);
            using var cancel = new CancellationTokenSource();

            // The task returned here ends with cancellation once cancel fires, which is checked
            // further down.
            var listening = listener.StartListening((_, datagram) => received.TrySetResult(cryptoService.Decrypt(datagram.Buffer)), cancel.Token);
            // A second start on the same listener returns at once while the first one listens.
            Assert.True(listener.StartListening((_, _) => { }, cancel.Token).IsCompletedSuccessfully);

            modNetwork.SendUDP("HOST-A", clsSiMonInstanz.InstanzTyp._Host, IPAddress.Loopback, port, new List<string> { "@hello", "8080" }, crypt);

            Assert.Equal("HOST-A|_Host|@hello|SiMon", await received.Task.WaitAsync(TimeSpan.FromSeconds(10)));
            cancel.Cancel();
            await Assert.ThrowsAnyAsync<OperationCanceledException>(() => listening);

            // A cancelled listener listens again when started anew.
            var again = new TaskCompletionSource<string>(TaskCreationOptions.RunContinuationsAsynchronously);
            using var cancelAgain = new CancellationTokenSource();
            _ = listener.StartListening((_, datagram) => again.TrySetResult(cryptoService.Decrypt(datagram.Buffer)), cancelAgain.Token);
            modNetwork.SendUDP("HOST-B", clsSiMonInstanz.InstanzTyp._Host, IPAddress.Loopback, port, new List<string> { "@hello", "8080" }, crypt);
            Assert.Equal("HOST-B|_Host|@hello|SiMon", await again.Task.WaitAsync(TimeSpan.FromSeconds(10)));
            cancelAgain.Cancel();
        }

        [Fact]
        public async Task HostStandInAnswersHelloRequestOnLoopback()
        {
            // The pass and salt are set on clsCacheBase before HostStandIn is built, and the
            // test's own crypt uses the same values.
            clsCacheBase.AES_Pass = "discovery test pass";
            clsCacheBase.AES_Salt = "discovery test salt";
            var crypt = new CryptWithSalt(clsCacheBase.AES_Pass, clsCacheBase.AES_Salt);
            var cryptoService = new DefaultCryptoService(crypt);
            using var host = new HostStandIn(new HostSettings());
            Assert.True(host.AnswerHelloRequests());
            var received = new TaskCompletionSource<string>(TaskCreationOptions.RunContinuationsAsynchronously);
            using var cancel = new CancellationTokenSource();
            // A listener built without a port waits on its default port, where the host's answer
            // is expected.
            _ = new UdpListener(IPAddress.Loopback).StartListening((_, datagram) => received.TrySetResult(cryptoService.Decrypt(datagram.Buffer)), cancel.Token);

            using var viewer = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0));
            byte[] request = Encoding.ASCII.GetBytes(crypt.Encrypt("viewer-1|_Viewer|@requesthello|SiMon"));
            // The request is sent to fixed port 18977, so AnswerHelloRequests must be listening
            // there for any reply to arrive.
            await viewer.SendAsync(request, request.Length, new IPEndPoint(IPAddress.Loopback, 18977));

            // The reply names the host by this machine's name.
            Assert.Equal(Environment.MachineName + "|_Host|@hello|SiMon", await received.Task.WaitAsync(TimeSpan.FromSeconds(10)));
            cancel.Cancel();
        }

        [Fact]
        public void BlankDatagramIsNotHandedToTheDecryptor()
        {
            // Fake.Of returns the fake ICrypt together with a record of its calls. A blank
            // datagram yields null and leaves that record empty.
            var (crypt, calls) = Fake.Of<ICrypt>();
            Assert.Null(new DefaultCryptoService(crypt).Decrypt(Encoding.ASCII.GetBytes("  ")));
            Assert.Empty(calls.Calls);
        }
    }
}
