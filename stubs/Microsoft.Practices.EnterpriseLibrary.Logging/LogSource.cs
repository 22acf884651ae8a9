// Stand-in for Enterprise Library's LogSource (Logging assembly): a category (or special source) with
// its level and listeners.
using System.Collections.Generic;
using System.Diagnostics;

namespace Microsoft.Practices.EnterpriseLibrary.Logging
{
    public class LogSource
    {
        public LogSource(string name, IEnumerable<TraceListener> listeners, SourceLevels level, bool autoFlush)
        {
            Name = name;
            Listeners = new List<TraceListener>(listeners);
            Level = level;
            AutoFlush = autoFlush;
        }

        public string Name { get; }

        public IList<TraceListener> Listeners { get; }

        public SourceLevels Level { get; }

        public bool AutoFlush { get; }

        /// <summary>Whether an entry of this severity passes the source's level (switchValue).</summary>
        public bool ShouldTrace(TraceEventType severity)
        {
            return ((int)Level & (int)severity) != 0;
        }
    }
}
