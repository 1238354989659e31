/*
 * Holds what a login attempt needs. LoginService either fills it from a stored profile or takes it
 * as entered, then reads every field when it connects.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CryptoLib;
using Simon_MobileAppWebsocketVBHandler;
using SiMon_Classes;

namespace PelroVan.WPF.Login.Models
{
    public class LoginData
    {
        public string HostIdentifier { get; set; } = string.Empty;
        public string Username { get; set; } = string.Empty;
        public string Password { get; set; } = string.Empty;
        public int Port { get; set; }
        public bool IsRemoteConnection { get; set; }
        public bool IsSecureConnection { get; set; }
        public bool ForceRouterConnection { get; set; }
        /// <summary>
        /// Only TryLoginNewProfile reads this, to decide whether the password is written to the
        /// credential store.
        /// </summary>
        public bool RememberPassword { get; set; }
    }
}
