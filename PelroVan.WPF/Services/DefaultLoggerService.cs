/*
 * Adapts clsMainLogger to the ILogger interface, forwarding errors and info messages to it.
 */
using SiMon_Classes;
using SiMon_Logging;
using System;

namespace PelroVan.WPF.Services
{
    public class DefaultLoggerService : ILogger
    {
        #region Fields

        private readonly clsMainLogger _Logger;

        #endregion

        #region CTOR

        public DefaultLoggerService(clsMainLogger logger)
        {
            _Logger = logger;
        }

        #endregion

        /// <summary>
        /// Debug messages are discarded and never reach clsMainLogger.
        /// </summary>
        public void LogDebug(string message)
        {
        }

        public void LogError(Exception ex)
        {
            _Logger.LogError(ex);
        }

        public void LogInfo(string msg)
        {
            _Logger.LogInfo(msg);
        }
    }
}
