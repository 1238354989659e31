/*
 * Builds Serilog loggers for one named subsystem: an info logger and an error logger that write to
 * the console and/or size- and day-rolling files in a per-system folder, plus an optional Windows
 * Event Log logger. The constructor picks the folder, then configures sinks only for the desktop
 * platform; on other platforms the loggers stay null, so the null-conditional writes do nothing.
 * Before writing, LogInfo and LogError run a self-replacing delegate that handles one-time setup
 * and then swaps itself for a no-op. ThreadIdEnricher supplies the ThreadId used in the file
 * templates, and SiMonEventIdProvider gives each event-log entry the same id.
 */
using System;
using System.IO;
using Serilog;
using System.Threading;
using System.Text;
using SiMon_Logging;
using System.Diagnostics;
using Serilog.Core;
using Serilog.Events;

namespace SiMon_Logging
{
    public class clsMainLogger
    {
        /// <summary>
        /// Describes what platform the logger is executing on so that the correct platform specific calls can be made
        /// </summary>
        public enum LoggerPlatform
        {
            unknown = -1,
            desktop = 0,
            /// <summary>
            /// Alias with the same value 0, so passing Windows takes the desktop path everywhere,
            /// including the switch in the constructor.
            /// </summary>
            Windows = desktop,
            ios = 1,
            android = 2
        }

        public string LoggingLocation { get; }
        public string SystemName { get; }
        public bool LogToFile { get; }
        /// <summary>
        /// Static and shared by all instances; a constructor call for any non-desktop platform
        /// overwrites it, so a desktop logger created afterwards without its own loggingLocation
        /// also uses the temp-folder location.
        /// </summary>
        public static string DefaultLoggingLocation { get; set; } = GetDefaultLoggingLocation();
        /// <summary>
        /// If true SiMon will also write to Windows Event Logs. 
        /// </summary>
        public static bool RegisterWindowsEventLogs { get; set; } = true;
        public Logger MyInfoLogger { get; set; }
        public Logger MyErrorLogger { get; set; }
        public Logger MyEventLogLogger { get; set; }
        
        /// <summary>
        /// Admits one thread at a time to the first-message setup, so two threads logging at once
        /// cannot both create the directory or write the start message.
        /// </summary>
        private SemaphoreSlim MySemaphore = new SemaphoreSlim(1, 1);
        private bool IsFirstMessage = true;
        private readonly bool WriteStartMessage;

        /// <summary>
        /// Action run before each message is written; replaces itself after the first message
        /// </summary>
        private delegate void MyMessageAction(ref MyMessageAction MySelf);

        /// <summary>
        /// Starts as FirstMessageActions and is passed by ref to itself, letting that method
        /// overwrite this field with EmptyMessageActions.
        /// </summary>
        private MyMessageAction MessageActionObj;

        private clsMainLogger()
        {

        }

        public clsMainLogger(bool console, bool file, string systemname, LoggerPlatform myPlatform = LoggerPlatform.desktop, bool writeStartMessage = true, string loggingLocation = null)
        {
            try
            {
                // decide what directory to write the files to for this platform.
                if (myPlatform != LoggerPlatform.desktop)
                {
                    DefaultLoggingLocation = GetMobileLoggingLocation();
                }

                MessageActionObj = FirstMessageActions;
                WriteStartMessage = writeStartMessage;

                LoggingLocation = DefaultLoggingLocation;
                this.SystemName = systemname;
                this.LogToFile = file;

                // A null, empty or whitespace-only loggingLocation keeps the default location.
                if (loggingLocation != null)
                {
                    string directory = loggingLocation;
                    if (!string.IsNullOrWhiteSpace(directory))
                    {
                        LoggingLocation = directory;
                    }
                }

                if (string.IsNullOrWhiteSpace(LoggingLocation))
                {
                    // Returning here leaves all three loggers null, so every later write is
                    // silently skipped.
                    return;
                }

                Trace.WriteLine("Logging location for logging system " + systemname + " is: " + LoggingLocation);
                Trace.WriteLine("Properties:");
                Trace.WriteLine(string.Format("Log to console: {0}", console));
                Trace.WriteLine(string.Format("Log to file: {0}", file));

                try
                {
                    // For example, LoggingLocation "L" and systemname "Db" give the folder "L/Db"
                    // with files "DbInfo.txt" and "DbError.txt" inside it.
                    string systemLoggingLocation = Path.Combine(LoggingLocation, systemname);
                    string infoLogLocation = Path.Combine(systemLoggingLocation, systemname + "Info.txt");
                    string errorLogLocation = Path.Combine(systemLoggingLocation, systemname + "Error.txt");

                    LoggerConfiguration infoLoggerConfig = new LoggerConfiguration();
                    infoLoggerConfig.Enrich.With(new ThreadIdEnricher());

                    LoggerConfiguration errorLoggerConfig = new LoggerConfiguration();
                    errorLoggerConfig.Enrich.With(new ThreadIdEnricher());

                    switch (myPlatform)
                    {
                        case LoggerPlatform.desktop:
                            

                            if (console)
                            {
                                infoLoggerConfig.WriteTo.Console(LogEventLevel.Verbose, "[{Timestamp:HH:mm:ss} {Level:u3}] {Message:lj}{NewLine}{Exception}");
                            }

                            if (file)
                            {
                                // The limit is 1073741824 bytes (1 GiB); the file rolls daily or
                                // when that size is reached, keeps 10 files, and is written as
                                // ASCII. This info template leaves out {Exception}, unlike the
                                // error one.
                                infoLoggerConfig.WriteTo.File(infoLogLocation, LogEventLevel.Verbose, 
                                    outputTemplate: "{Timestamp:HH:mm:ss.fff zzz} [{Level:u3}] ({ThreadId}) {Message:lj}{NewLine}", 
                                    fileSizeLimitBytes: 1073741824, rollingInterval: RollingInterval.Day, rollOnFileSizeLimit: true, retainedFileCountLimit: 10, 
                                    encoding: System.Text.Encoding.ASCII);
                            }

                            // A logger is created even when neither console nor file is enabled;
                            // it then has no sinks and discards messages.
                            MyInfoLogger = infoLoggerConfig.CreateLogger();

                            if (console)
                            {
                                errorLoggerConfig.WriteTo.Console(LogEventLevel.Verbose, "[{Timestamp:HH:mm:ss} {Level:u3}] {Message:lj}{NewLine}{Exception}");
                            }

                            if (file)
                            {
                                errorLoggerConfig.WriteTo.File(errorLogLocation, LogEventLevel.Verbose, 
                                    outputTemplate: "{Timestamp:HH:mm:ss.fff zzz} [{Level:u3}] ({ThreadId}) {Message:lj}{NewLine}{Exception}", 
                                    fileSizeLimitBytes: 1073741824, rollingInterval: RollingInterval.Day, rollOnFileSizeLimit: true, retainedFileCountLimit: 10, 
                                    encoding: System.Text.Encoding.ASCII);
                            }

                            MyErrorLogger = errorLoggerConfig.CreateLogger();

                            // The event-log logger is only ever set up on the desktop path.
                            RegisterWindowsEventLogSink();

                            break;

                        // Mobile platforms get no loggers here, so LogInfo and LogError only run
                        // the first-message action.
                        case LoggerPlatform.ios:
                            break;

                        case LoggerPlatform.android:
                            break;

                        default:
                            break;
                    }
                }
                catch (Exception)
                {

                }
            }
            catch (Exception)
            {

            }
        }

        private void RegisterWindowsEventLogSink()
        {
            if (!RegisterWindowsEventLogs)
            {
                return;
            }

            try
            {
                var eventLoggerConfig = new LoggerConfiguration();

                // Every entry goes to the "SiMon Host" source with only the message and the
                // exception; if setup throws, MyEventLogLogger stays null and the error is traced.
                eventLoggerConfig.WriteTo.EventLog("SiMon Host", manageEventSource: true, outputTemplate: "{Message}{NewLine}{Exception}", eventIdProvider: new SiMonEventIdProvider());

                MyEventLogLogger = eventLoggerConfig.CreateLogger();
            }
            catch (Exception e2)
            {
                Trace.TraceError(e2.ToString());
            }
        }

        public void LogError(Exception ex)
        {
            // Runs the one-time setup, or the no-op once it has been swapped in, before the
            // message is written.
            MessageActionObj(ref MessageActionObj);
            try
            {
                // The template is empty, so the entry's content comes from the exception, which
                // the error file template renders through {Exception}.
                MyErrorLogger?.Error(ex, "");
            }
            catch (Exception)
            {

            }
        }

        public void LogError(string info)
        {
            MessageActionObj(ref MessageActionObj);
            try
            {
                MyErrorLogger?.Error(info);
            }
            catch (Exception)
            {

            }
        }

        public void LogInfo(string info)
        {
            MessageActionObj(ref MessageActionObj);
            try
            {
                MyInfoLogger?.Information(info);
            }
            catch (Exception)
            {

            }
        }

        /// <summary>
        /// Skips the first-message action; a failure while writing is passed to LogError and so
        /// ends up in the error logger.
        /// </summary>
        public void LogEventLog(string info)
        {
            try
            {
                if (MyEventLogLogger != null)
                {
                    MyEventLogLogger.Information(info);
                }
            }
            catch (Exception ex)
            {
                LogError(ex);
            }
        }

        /// <summary>
        /// The shared application data folder followed by SiMon/LogFiles; used for every platform
        /// unless a mobile one or loggingLocation replaces it.
        /// </summary>
        private static string GetDefaultLoggingLocation()
        {
            return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), @"SiMon", @"LogFiles");
        }

        private static string GetMobileLoggingLocation()
        {
            return Path.Combine(Path.GetTempPath(), @"SiMon", @"LogFiles");

        }

        /// <summary>
        /// The IsFirstMessage check inside the semaphore matters because a thread that read the old
        /// delegate before the swap can still enter here; it then finds the flag false and does
        /// nothing.
        /// </summary>
        private void FirstMessageActions(ref MyMessageAction MySelf)
        {
            MySemaphore.Wait();
            try
            {
                if (IsFirstMessage)
                {
                    IsFirstMessage = false;

                    string systemLoggingLocation = Path.Combine(LoggingLocation, SystemName);
                    // The per-system folder is created only when file logging was requested.
                    if (LogToFile && !Directory.Exists(systemLoggingLocation))
                    {
                        Directory.CreateDirectory(systemLoggingLocation);
                    }

                    if (WriteStartMessage)
                    {
                        MyInfoLogger?.Information("SiMon says...");
                    }

                    // MySelf refers to the MessageActionObj field, so this assignment makes every
                    // later call run the empty action.
                    MySelf = EmptyMessageActions;
                }
            }
            finally
            {
                MySemaphore.Release();
            }
        }

        private void EmptyMessageActions(ref MyMessageAction MySelf)
        {
            // nothings
        }
    }

    /// <summary>
    /// The managed id of the thread that writes the event fills {ThreadId} in both file templates;
    /// AddPropertyIfAbsent keeps any ThreadId the event already has.
    /// </summary>
    class ThreadIdEnricher : ILogEventEnricher
    {
        public void Enrich(LogEvent logEvent, ILogEventPropertyFactory propertyFactory)
        {
            logEvent.AddPropertyIfAbsent(propertyFactory.CreateProperty("ThreadId", Thread.CurrentThread.ManagedThreadId));
        }
    }

    class SiMonEventIdProvider : Serilog.Sinks.EventLog.IEventIdProvider
    {
        /// <summary>
        /// Returned for every event, so all entries this provider writes share event id 65.
        /// </summary>
        public const ushort SiMonEventID = 65;
        public ushort ComputeEventId(LogEvent logEvent)
        {
            return SiMonEventID;
        }
    }
}
