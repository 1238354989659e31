// Stand-in for the Serilog.Sinks.EventLog package, which no registry here serves. It holds only
// what SiMon_Logging calls: WriteTo.EventLog(...) and IEventIdProvider. Entries are written through
// System.Diagnostics.EventLog on Windows; on other platforms, which have no event log, the sink
// drops every event.
using System;
using System.Diagnostics;
using System.IO;
using Serilog.Configuration;
using Serilog.Core;
using Serilog.Events;
using Serilog.Formatting.Display;
using Serilog.Sinks.EventLog;

namespace Serilog.Sinks.EventLog
{
    /// <summary>
    /// Gives the event id that an event log entry is written with.
    /// </summary>
    public interface IEventIdProvider
    {
        ushort ComputeEventId(LogEvent logEvent);
    }

    sealed class EventLogSink : ILogEventSink
    {
        private readonly string _Source;
        private readonly MessageTemplateTextFormatter _Formatter;
        private readonly IEventIdProvider _EventIdProvider;

        public EventLogSink(string source, string outputTemplate, IEventIdProvider eventIdProvider)
        {
            _Source = source;
            _Formatter = new MessageTemplateTextFormatter(outputTemplate);
            _EventIdProvider = eventIdProvider;
        }

        public void Emit(LogEvent logEvent)
        {
            if (!OperatingSystem.IsWindows())
            {
                return;
            }

            var text = new StringWriter();
            _Formatter.Format(logEvent, text);
            EventLogEntryType type = logEvent.Level >= LogEventLevel.Error ? EventLogEntryType.Error
                : logEvent.Level == LogEventLevel.Warning ? EventLogEntryType.Warning : EventLogEntryType.Information;
            System.Diagnostics.EventLog.WriteEntry(_Source, text.ToString(), type, _EventIdProvider?.ComputeEventId(logEvent) ?? 0);
        }
    }
}

namespace Serilog
{
    public static class LoggerConfigurationEventLogExtensions
    {
        /// <summary>
        /// Writes events to the Windows event log under the given source; with manageEventSource
        /// the source is created in the Application log when it is missing.
        /// </summary>
        public static LoggerConfiguration EventLog(this LoggerSinkConfiguration sinkConfiguration, string source,
            bool manageEventSource = false, string outputTemplate = "{Message}{NewLine}{Exception}", IEventIdProvider eventIdProvider = null)
        {
            if (manageEventSource && OperatingSystem.IsWindows() && !System.Diagnostics.EventLog.SourceExists(source))
            {
                System.Diagnostics.EventLog.CreateEventSource(source, "Application");
            }

            return sinkConfiguration.Sink(new EventLogSink(source, outputTemplate, eventIdProvider));
        }
    }
}
