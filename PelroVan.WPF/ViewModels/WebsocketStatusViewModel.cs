/*
 * Mirrors a websocket's connection state as bindable flags and text for a status view. The
 * constructor requires a socket and copies its current enum value into ConnectionEnumStatus, its
 * description into ReadableConnectionStatus, and the boolean flags. It then subscribes so that
 * each later ConnectionInformationAsEnumChanged repeats those three steps. SetConnectionStateValue
 * turns one enum value into IsConnected, IsTryingToConnect and the three route flags. CleanUp
 * detaches both handlers, after which socket events no longer update this instance.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using SiMon_Classes;
using System;
using Simon_MobileAppWebsocketVBHandler;

namespace PelroVan.WPF.ViewModels {

    public partial class WebsocketStatusViewModel : ObservableObject, ICleanUp {
        private readonly IWebsocket _Socket;

        #region "Constructor"
        /// <summary>
        /// A null socket throws ArgumentNullException, so _Socket is never null afterwards. The
        /// initial values are read before subscribing, so the view shows the current state even if
        /// no change event ever fires.
        /// </summary>
        public WebsocketStatusViewModel(IWebsocket socket) {
            _Socket = socket ?? throw new ArgumentNullException(nameof(socket));
            ConnectionEnumStatus = _Socket.ConnectionInformationEnumValue;
            ReadableConnectionStatus = ConnectionEnumStatus.GetEnumDescription();
            SetConnectionStateValue(_Socket.ConnectionInformationEnumValue);
            _Socket.ConnectionInformationAsEnumChanged += Socket_ConnectionInformationAsEnumChanged;
            _Socket.ConnectionStateChanged += Socket_ConnectionStateChanged;
        }

        private void Socket_ConnectionStateChanged(object sender, bool isConnected) {
        }

        /// <summary>
        /// Updates in the same order as the constructor, so the enum, its readable text and the
        /// flags stay consistent with each other.
        /// </summary>
        private void Socket_ConnectionInformationAsEnumChanged(object sender, enumConnectionInformation e) {
            ConnectionEnumStatus = e;
            ReadableConnectionStatus = e.GetEnumDescription();
            SetConnectionStateValue(e);
        }

        /// <summary>
        /// An enum value that matches no case below leaves every flag as it was.
        /// </summary>
        private void SetConnectionStateValue(enumConnectionInformation e) {
            switch (e) {
                case (enumConnectionInformation.NotSet):
                case (enumConnectionInformation.IsNotConnected):
                     {
                        IsConnected = false;
                        IsTryingToConnect = false;
                        IsLocallyConnected = false;
                        IsPunchThroughConnected = false;
                        IsRouterConnected = false;
                        break;
                    }

                // This case sets only the two general flags and leaves the route flags untouched.
                // For example, going from RouterConnected to IsConnected keeps IsRouterConnected
                // true.
                case (enumConnectionInformation.IsConnected):
                 {
                        IsConnected = true;
                        IsTryingToConnect = false;
                        break;
                    }

                // Each route-specific case sets its own flag and clears the other two, so at most
                // one route flag is true afterwards.
                case (enumConnectionInformation.RouterConnected):
                 {
                        IsConnected = true;
                        IsTryingToConnect = false;
                        IsRouterConnected = true;
                        IsLocallyConnected = false;
                        IsPunchThroughConnected = false;
                        break;
                    }

                case (enumConnectionInformation.LocallyConnected):
                 {
                        IsConnected = true;
                        IsTryingToConnect = false;
                        IsLocallyConnected = true;
                        IsRouterConnected = false;
                        IsPunchThroughConnected = false;
                        break;
                    }

                case (enumConnectionInformation.PunchThroughConnected):
                 {
                        IsConnected = true;
                        IsTryingToConnect = false;
                        IsPunchThroughConnected = true;
                        IsLocallyConnected = false;
                        IsRouterConnected = false;
                        break;
                    }

                // All attempt states show as not connected and trying, with every route flag cleared;
                // for example TryingRouterConnection gives IsConnected false, IsTryingToConnect
                // true, IsRouterConnected false.
                case (enumConnectionInformation.TryingToConnect):
                case (enumConnectionInformation.TryingPunchThroughConnection):
                case (enumConnectionInformation.TryingLocallyConnect):
                case (enumConnectionInformation.TryingRouterConnection):
                     {
                        IsConnected = false;
                        IsTryingToConnect = true;
                        IsPunchThroughConnected = false;
                        IsLocallyConnected = false;
                        IsRouterConnected = false;
                        break;
                    }
            }
        }

        /// <summary>
        /// Unsubscribing from both events removes the socket's references to this instance's
        /// handlers.
        /// </summary>
        public void CleanUp() {
            if (_Socket != null) {
                _Socket.ConnectionInformationAsEnumChanged -= Socket_ConnectionInformationAsEnumChanged;
                _Socket.ConnectionStateChanged -= Socket_ConnectionStateChanged;
            }
        }
        #endregion

        #region "Properties"
        [ObservableProperty]
        private bool _IsConnected;

        [ObservableProperty]
        private bool _IsTryingToConnect;

        [ObservableProperty]
        private bool _IsLocallyConnected;

        [ObservableProperty]
        private bool _IsPunchThroughConnected;

        [ObservableProperty]
        private bool _IsRouterConnected;

        [ObservableProperty]
        private enumConnectionInformation _ConnectionEnumStatus;

        /// <summary>
        /// Always set together with ConnectionEnumStatus from GetEnumDescription of the same value.
        /// </summary>
        [ObservableProperty]
        private string _ReadableConnectionStatus;
        #endregion
    }
}
