// Stand-in for Enterprise Library's static Logger facade (Logging assembly): holds the process's
// LogWriter, set once by 004's EnterpriseLibrary.Initialize.
using System;

namespace Microsoft.Practices.EnterpriseLibrary.Logging
{
    public static class Logger
    {
        static readonly object sync = new object();
        static LogWriter writer;

        /// <summary>Sets the writer; with throwIfSet, a second writer is refused.</summary>
        public static void SetLogWriter(LogWriter logWriter, bool throwIfSet = true)
        {
            if (logWriter == null) throw new ArgumentNullException(nameof(logWriter));
            lock (sync)
            {
                if (writer != null && throwIfSet)
                {
                    throw new InvalidOperationException("The log writer is already set.");
                }
                writer = logWriter;
            }
        }

        /// <summary>The writer set by SetLogWriter.</summary>
        public static LogWriter Writer
        {
            get
            {
                lock (sync)
                {
                    return writer ?? throw new InvalidOperationException("The log writer is not set: call Logger.SetLogWriter first.");
                }
            }
        }

        public static void Write(LogEntry log)
        {
            Writer.Write(log);
        }
    }
}
