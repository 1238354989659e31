/*
 * Outcome of one connection attempt; ResultArgs may be null on failure.
 */
using Simon_MobileAppWebsocketVBHandler;
using SiMon_Classes;

namespace PelroVan.WPF.Login.Models
{
    internal record LoginResult(
        bool Success,
        clsUserProfile Profile,
        clsHostLoginResultArgs ResultArgs);
}
