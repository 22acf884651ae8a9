// Stand-in for Enterprise Library's LoggingExceptionHandler (in the library, the assembly
// ExceptionHandling.Logging; only configuration names it, so it is compiled into this stand-in).
// Writes the exception's text (TextExceptionFormatter) as one entry through the process's log
// writer (Logger, set by 004's EnterpriseLibrary.Initialize), under the configured category,
// event id, severity, title and priority, and hands the exception on unchanged.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using Microsoft.Practices.EnterpriseLibrary.Logging;

namespace Microsoft.Practices.EnterpriseLibrary.ExceptionHandling.Logging
{
    public class LoggingExceptionHandler : IExceptionHandler
    {
        readonly string logCategory;
        readonly int eventId;
        readonly TraceEventType severity;
        readonly string title;
        readonly int priority;

        public LoggingExceptionHandler(string logCategory, int eventId, TraceEventType severity, string title, int priority)
        {
            this.logCategory = logCategory;
            this.eventId = eventId;
            this.severity = severity;
            this.title = title;
            this.priority = priority;
        }

        public Exception HandleException(Exception exception, Guid handlingInstanceId)
        {
            var entry = new LogEntry
            {
                Message = new TextExceptionFormatter(exception, handlingInstanceId).Format(),
                Categories = string.IsNullOrEmpty(logCategory) ? new List<string>() : new List<string> { logCategory },
                EventId = eventId,
                Severity = severity,
                Title = title ?? string.Empty,
                Priority = priority,
            };
            Logger.Write(entry);
            return exception;
        }
    }
}
