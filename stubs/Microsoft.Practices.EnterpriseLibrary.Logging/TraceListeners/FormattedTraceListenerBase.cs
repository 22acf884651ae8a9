// Stand-in for Enterprise Library's formatted trace listeners (Logging assembly): a TraceListener
// that writes each LogEntry through its formatter (TraceData with a LogEntry as data).
using System.Diagnostics;
using Microsoft.Practices.EnterpriseLibrary.Logging.Formatters;

namespace Microsoft.Practices.EnterpriseLibrary.Logging.TraceListeners
{
    public abstract class FormattedTraceListenerBase : TraceListener
    {
        protected FormattedTraceListenerBase(TextFormatter formatter)
        {
            Formatter = formatter;
        }

        public TextFormatter Formatter { get; }

        public override void TraceData(TraceEventCache eventCache, string source, TraceEventType eventType, int id, object data)
        {
            if (data is LogEntry entry)
            {
                WriteEntry(Formatter != null ? Formatter.Format(entry) : entry.ToString(), entry);
            }
            else
            {
                base.TraceData(eventCache, source, eventType, id, data);
            }
        }

        /// <summary>Writes one formatted entry.</summary>
        protected virtual void WriteEntry(string text, LogEntry entry)
        {
            WriteLine(text);
        }
    }
}
