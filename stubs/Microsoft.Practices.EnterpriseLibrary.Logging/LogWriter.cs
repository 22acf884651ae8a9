// Stand-in for Enterprise Library's LogWriter (Logging assembly). An entry goes to the listeners of
// each of its categories (the default category when it has none) whose level lets it pass, and to
// those of the "all events" source; an entry whose categories have no source goes to "not processed"
// (and a warning to "errors" when so configured). A listener that fails is reported to "errors";
// the entry still reaches the other listeners. Each listener gets an entry once.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;

namespace Microsoft.Practices.EnterpriseLibrary.Logging
{
    public class LogWriter : IDisposable
    {
        readonly IDictionary<string, LogSource> categorySources;
        readonly LogSource allEvents;
        readonly LogSource notProcessed;
        readonly LogSource errors;
        readonly string defaultCategory;
        readonly bool logWarningsWhenNoCategoriesMatch;
        readonly IList<TraceListener> listeners;

        public LogWriter(IEnumerable<LogSource> categorySources, LogSource allEvents, LogSource notProcessed, LogSource errors,
            string defaultCategory, bool logWarningsWhenNoCategoriesMatch)
        {
            this.categorySources = categorySources.ToDictionary(s => s.Name, StringComparer.OrdinalIgnoreCase);
            this.allEvents = allEvents;
            this.notProcessed = notProcessed;
            this.errors = errors;
            this.defaultCategory = defaultCategory;
            this.logWarningsWhenNoCategoriesMatch = logWarningsWhenNoCategoriesMatch;
            listeners = this.categorySources.Values.Concat(new[] { allEvents, notProcessed, errors })
                .Where(s => s != null).SelectMany(s => s.Listeners).Distinct().ToList();
        }

        public void Write(LogEntry log)
        {
            if (log == null) throw new ArgumentNullException(nameof(log));

            if (log.Categories == null || log.Categories.Count == 0)
            {
                log.Categories = new List<string> { defaultCategory };
            }

            var sources = new List<LogSource>();
            var missing = new List<string>();
            foreach (string category in log.Categories)
            {
                if (categorySources.TryGetValue(category ?? string.Empty, out LogSource source)) sources.Add(source);
                else missing.Add(category);
            }

            if (sources.Count == 0 && notProcessed != null) sources.Add(notProcessed);
            if (allEvents != null) sources.Add(allEvents);

            var reached = new HashSet<TraceListener>();
            foreach (LogSource source in sources.Where(s => s.ShouldTrace(log.Severity)))
            {
                foreach (TraceListener listener in source.Listeners.Where(reached.Add))
                {
                    try
                    {
                        listener.TraceData(new TraceEventCache(), source.Name, log.Severity, log.EventId, log);
                        if (source.AutoFlush) listener.Flush();
                    }
                    catch (Exception ex)
                    {
                        ReportError($"The listener \"{listener.Name}\" failed to write an entry: {ex}", log);
                    }
                }
            }

            if (missing.Count > 0 && logWarningsWhenNoCategoriesMatch)
            {
                ReportError($"No category source for the categories \"{string.Join(", ", missing)}\" of an entry.", log);
            }
        }

        // Errors of the logging itself go to the "errors" special source; a failure there is dropped.
        void ReportError(string message, LogEntry entry)
        {
            if (errors == null) return;

            var report = new LogEntry
            {
                Message = message + Environment.NewLine + "Entry: " + entry,
                Title = "Logging error",
                Severity = TraceEventType.Error,
                Categories = new List<string> { errors.Name },
            };
            foreach (TraceListener listener in errors.Listeners)
            {
                try
                {
                    listener.TraceData(new TraceEventCache(), errors.Name, report.Severity, report.EventId, report);
                    listener.Flush();
                }
                catch (Exception)
                {
                }
            }
        }

        public void Dispose()
        {
            foreach (TraceListener listener in listeners)
            {
                listener.Dispose();
            }
        }
    }
}
