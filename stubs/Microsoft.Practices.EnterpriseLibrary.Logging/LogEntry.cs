// Stand-in for Enterprise Library's LogEntry (Logging assembly): one message with its categories,
// severity and the context of the process that wrote it.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Threading;

namespace Microsoft.Practices.EnterpriseLibrary.Logging
{
    public class LogEntry
    {
        public LogEntry()
        {
            TimeStamp = DateTime.UtcNow;
            MachineName = Environment.MachineName;
            AppDomainName = AppDomain.CurrentDomain.FriendlyName;
            using (Process process = Process.GetCurrentProcess())
            {
                ProcessId = process.Id.ToString();
                ProcessName = process.ProcessName;
            }
            ManagedThreadName = Thread.CurrentThread.Name;
            // Holds the managed thread id, whereas Enterprise Library's entry records the native
            // Win32 id of the writing thread.
            Win32ThreadId = Thread.CurrentThread.ManagedThreadId.ToString();
        }

        public string Message { get; set; } = string.Empty;

        public string Title { get; set; } = string.Empty;

        public ICollection<string> Categories { get; set; } = new List<string>();

        public int Priority { get; set; } = -1;

        public int EventId { get; set; }

        public TraceEventType Severity { get; set; } = TraceEventType.Information;

        public DateTime TimeStamp { get; set; }

        public string MachineName { get; set; }

        public string AppDomainName { get; set; }

        public string ProcessId { get; set; }

        public string ProcessName { get; set; }

        public string ManagedThreadName { get; set; }

        public string Win32ThreadId { get; set; }

        public IDictionary<string, object> ExtendedProperties { get; set; } = new Dictionary<string, object>();

        public override string ToString()
        {
            return $"{TimeStamp:u} {Severity} [{string.Join(", ", Categories)}] {Title}: {Message}";
        }
    }
}
