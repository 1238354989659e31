/*
 * Creates clsHostLogin instances from stored router URL, router port, host port and optional admin
 * credentials. The overloads that change one setting build a temporary service carrying the other
 * stored values and delegate to the base GetLogin, so every login is made in a single place.
 */
using Simon_MobileAppWebsocketVBHandler;
using PelroVan.WPF.Interfaces.Services;
using System.Security;

namespace PelroVan.WPF.Services
{
    public class DefaultHostLoginService : IHostLoginService
    {
        #region Fields

        private string _RouterURL;

        private int _RouterPort;

        private int _HostPort;

        private SecureString? _AdminUser;

        private SecureString? _AdminPassword;

        #endregion

        #region CTOR

        public DefaultHostLoginService(string routerURL, int routerPort, int hostPort,
            SecureString? adminuser = null,SecureString? adminpass = null)
        {
            _RouterURL = routerURL;
            _RouterPort = routerPort;
            _HostPort = hostPort;
            _AdminUser = adminuser;
            _AdminPassword = adminpass;
        }
        #endregion

        public IHostLogin GetLogin(bool sendNotifications = true, int waitingTimeInSeconds = 10)
        {
            // clsHostLogin takes milliseconds; the default 10 seconds becomes 10000.
            int waitingTimeInMilliseconds = waitingTimeInSeconds * 1000;
            return new clsHostLogin(_RouterURL, _RouterPort, _HostPort, _AdminUser,
                _AdminPassword, sendNotifications, waitingTimeInMilliseconds, "SiMonHostLogin");
        }

        /// <summary>
        /// Replaces the router URL and port for this one call; the stored host port and admin
        /// credentials are kept.
        /// </summary>
        public IHostLogin GetLogin(int routerPort, string routerUrl = "router.vendor.example", bool sendNotifications = true, int waitingTimeInSeconds = 10)
        {
            var service = new DefaultHostLoginService(routerUrl, routerPort, _HostPort, _AdminUser, _AdminPassword);
            return service.GetLogin(sendNotifications, waitingTimeInSeconds);
        }

        /// <summary>
        /// Replaces only the host port; the router settings and credentials come from this
        /// instance.
        /// </summary>
        public IHostLogin GetLogin(int hostport, bool sendNotifications = true, int waitingTimeInSeconds = 10)
        {
            var service = new DefaultHostLoginService(_RouterURL, _RouterPort, hostport, _AdminUser, _AdminPassword);
            return service.GetLogin(sendNotifications, waitingTimeInSeconds);
        }
    }
}
