/*
 * Sends a data-configuration value to the websocket sender, either from a clsDataKonfig already in
 * hand or by looking it up by name in the cache's NewDKCacheDictionary. The name overload resolves
 * the entry and then hands it to the object overload, so both paths send the same way. Both
 * overloads trace the outcome and pass any exception to the logger instead of throwing it.
 */
using Simon_MobileAppWebsocketVBHandler;
using SiMon_Classes;
using PelroVan.WPF.Interfaces.Services;
using System;
using System.Diagnostics;

namespace PelroVan.WPF.Services
{
    public class DataKonfigPushService : IDataKonfigPushService
    {
        #region Fields

        private readonly IWebsocketSender _WebsocketSender;
        private readonly clsCacheBase _Cache;
        private readonly ILogger _Logger;

        #endregion

        #region CTOR

        public DataKonfigPushService(clsCacheBase cache, IWebsocketSender websocketSender, ILogger logger)
        {
            _WebsocketSender = websocketSender;
            _Cache = cache;
            _Logger = logger;
        }

        #endregion

        #region Public Functions
        /// <summary>
        /// Converts the value to text first. That text decides whether a numeric or a string
        /// payload is sent, and it is also what gets traced.
        /// </summary>
        public void PushDataKonfigValue(clsDataKonfig dataKonfig, object value)
        {
            try
            {
                string valueString = value.ToString();
                // Only boolVal entries whose text parses as a double are sent as a number. For
                // example, value 1 gives "1", which is sent as 1.0, while value true gives "True",
                // which fails the parse and is sent as the string "True".
                if (dataKonfig.valuetyp == clsDataKonfig.DataKonfigTyp.boolVal && double.TryParse(valueString, out double doubleValue))
                {
                    _WebsocketSender.PostDKToWebsocket(dataKonfig, doubleValue, "");
                }
                else
                {
                    _WebsocketSender.PostDKToWebsocket(dataKonfig, value.ToString(), "");
                }
                // The traced value is cut to 50 characters, so large payloads don't flood the
                // trace output.
                Trace.WriteLine("Pushed value '" + value.ToString().Truncate(50, "") + "' for datakonfig " + dataKonfig.sName);
            }
            catch (Exception ex)
            {
                // Failures are logged and swallowed, so callers get no signal that the push did
                // not happen; a null value ends up here too, through ToString.
                _Logger.LogError(ex);
            }
        }

        public void PushDataKonfigValue(string dkSName, object value)
        {
            try
            {
                // An unknown name is only traced and then ignored, and nothing is sent.
                if (_Cache.NewDKCacheDictionary.TryGetValue(dkSName, out clsDataKonfig? dataKonfig) == false)
                {
                    Trace.WriteLine("Dk " + dkSName + " not found");
                    return;
                }
                PushDataKonfigValue(dataKonfig, value);
            }
            catch (Exception ex)
            {
                _Logger.LogError(ex);
            }
        }
        #endregion
    }
}
