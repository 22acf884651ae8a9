// Stand-in for Enterprise Library's FormattedEventLogTraceListener (Logging assembly): writes each
// entry to the event log under the configured source, with the entry's severity and event id.
using System;
using System.Diagnostics;
using Microsoft.Practices.EnterpriseLibrary.Logging.Formatters;

namespace Microsoft.Practices.EnterpriseLibrary.Logging.TraceListeners
{
    public class FormattedEventLogTraceListener : FormattedTraceListenerBase
    {
        readonly EventLog eventLog;

        public FormattedEventLogTraceListener(string source, string log, string machineName, TextFormatter formatter)
            : base(formatter)
        {
            if (string.IsNullOrEmpty(source)) throw new ArgumentException("The listener has no source.", nameof(source));
            eventLog = new EventLog(string.IsNullOrEmpty(log) ? "Application" : log,
                string.IsNullOrEmpty(machineName) ? "." : machineName, source);
        }

        protected override void WriteEntry(string text, LogEntry entry)
        {
            eventLog.WriteEntry(text, EntryType(entry.Severity), entry.EventId);
        }

        public override void Write(string message)
        {
            eventLog.WriteEntry(message);
        }

        public override void WriteLine(string message)
        {
            Write(message);
        }

        static EventLogEntryType EntryType(TraceEventType severity)
        {
            switch (severity)
            {
                case TraceEventType.Critical:
                case TraceEventType.Error:
                    return EventLogEntryType.Error;
                case TraceEventType.Warning:
                    return EventLogEntryType.Warning;
                default:
                    return EventLogEntryType.Information;
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) eventLog.Dispose();
            base.Dispose(disposing);
        }
    }
}
