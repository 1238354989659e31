/*
 * Records one host announcement, capturing the hostname, sender endpoint, announced port and two
 * text forms of the sender address at construction, with local time as LastPing. The four settable
 * properties raise change notifications through SetProperty, so bound views refresh on update,
 * while SenderEndPoint and Port stay fixed.
 */
using System;
using System.Net;
using CommunityToolkit.Mvvm.ComponentModel;

namespace PelroVan.WPF.Login.Models
{
    public class HostHelloSignal : ObservableObject
    {
        private string _Hostname;
        private DateTime _LastPing;
        private string _ReadableSenderIP;
        private string _ReadableSenderIPOnly;

        /// <summary>
        /// Port defaults to 80 and is stored apart from the endpoint's own port, so the two values
        /// can differ.
        /// </summary>
        public HostHelloSignal(string hostname, IPEndPoint senderEndPoint, int port = 80)
        {
            _Hostname = hostname;

            SenderEndPoint = senderEndPoint;
            Port = port;

            // The endpoint text includes the port, while the field below keeps the address alone;
            // a null endpoint throws here.
            _ReadableSenderIP = senderEndPoint.ToString();

            _ReadableSenderIPOnly = senderEndPoint.Address.ToString();

            _LastPing = DateTime.Now;
        }

        public IPEndPoint SenderEndPoint { get; }

        /// <summary>
        /// The port the host announced for logins.
        /// </summary>
        public int Port { get; }

        public string Hostname
        {
            get => _Hostname;
            set => SetProperty(ref _Hostname, value);
        }

        public DateTime LastPing
        {
            get => _LastPing;
            set => SetProperty(ref _LastPing, value);
        }

        public string ReadableSenderIP
        {
            get => _ReadableSenderIP;
            set => SetProperty(ref _ReadableSenderIP, value);
        }

        public string ReadableSenderIPOnly
        {
            get => _ReadableSenderIPOnly;
            set => SetProperty(ref _ReadableSenderIPOnly, value);
        }
    }
}
