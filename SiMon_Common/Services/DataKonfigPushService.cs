/*
 * Sends a data configuration's value through the websocket sender, taking the configuration either
 * directly or by name from the cache. Both overloads log and swallow any exception, so callers
 * never see a failure.
 */
using Simon_MobileAppWebsocketVBHandler;
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using System.Diagnostics;

namespace SiMon_Common.Services
{
    public class DataKonfigPushService : IDataKonfigPushService
    {
        private readonly IWebsocketSender _WebsocketSender;
        private readonly clsCacheBase _Cache;
        private readonly ILogger _Logger;
        public DataKonfigPushService(clsCacheBase cache, IWebsocketSender websocketSender, ILogger logger)
        {
            _WebsocketSender = websocketSender;
            _Cache = cache;
            _Logger = logger;
        }

        public void PushDataKonfigValue(clsDataKonfig dataKonfig, object value)
        {
            try
            {
                string strValue = value.ToString();

                // A numeric configuration whose value text parses as a double is sent as a double,
                // such as 3.5. Anything else, including a numeric configuration with text like
                // abc, is sent as a string.
                if (dataKonfig.valuetyp == clsDataKonfig.DataKonfigTyp._Numeric
                    && double.TryParse(strValue, out double value_double))
                {
                    _WebsocketSender.PostDKToWebsocket(dataKonfig, value_double);
                }
                else
                {
                    _WebsocketSender.PostDKToWebsocket(dataKonfig, value.ToString());
                }

                Trace.TraceInformation("Pushed value '" + value.ToString().Truncate(50) + "' for datakonfig " + dataKonfig.sName);
            }
            catch (Exception exe)
            {
                _Logger.LogError(exe);
            }

        }

        public void PushDataKonfigValue(string dkSName, object value)
        {
            try
            {

                // An unknown name only produces a trace warning, and nothing is pushed.
                if (!_Cache.NewDKCacheDictionary.TryGetValue(dkSName, out var dataKonfig))
                {
                    Trace.TraceWarning("Dk " + dkSName + " not found");
                    return;
                }

                PushDataKonfigValue(dataKonfig, value);

            }
            catch (Exception exe)
            {
                _Logger.LogError(exe);
            }
        }
    }
}
