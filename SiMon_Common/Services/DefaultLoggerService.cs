/*
 * Adapts a clsMainLogger to the ILogger interface, passing errors and info messages straight
 * through while accepting and dropping debug messages.
 */
using SiMon_Classes;
using SiMon_Logging;

namespace SiMon_Common.Services;

public class DefaultLoggerService : ILogger
{
    private readonly clsMainLogger _Logger;

    public DefaultLoggerService(clsMainLogger logger)
    {
        _Logger = logger;
    }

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
