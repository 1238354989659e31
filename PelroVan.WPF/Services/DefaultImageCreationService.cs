/*
 * Placeholder implementation of IImageCreationService: the constructor accepts a cache and a
 * websocket, and GetMissingImageIDs returns null.
 */
using Simon_MobileAppWebsocketVBHandler;
using SiMon_Classes;
using PelroVan.WPF.Interfaces.Services;
using System.Collections.Generic;

namespace PelroVan.WPF.Services
{
    #region Implementation
    public class DefaultImageCreationService : IImageCreationService
    {
        #region Fields

        private readonly clsCacheBase _Cache;

        private readonly IWebsocket _Websocket;
        #endregion

        #region CTOR

        public DefaultImageCreationService(clsCacheBase cache, IWebsocket websocket)
        {
        }

        #endregion

        #region Public Functions

        public List<string> GetMissingImageIDs()
        {
            return null;
        }

        #endregion
    }

    #endregion
}
