// Stand-in for Enterprise Library's FlatFileTraceListener (Logging assembly): appends each entry,
// between the configured header and footer lines, to a text file. A relative fileName is taken from
// the application's base directory; its folder is created when missing.
using System;
using System.IO;
using System.Text;
using Microsoft.Practices.EnterpriseLibrary.Logging.Formatters;

namespace Microsoft.Practices.EnterpriseLibrary.Logging.TraceListeners
{
    public class FlatFileTraceListener : FormattedTraceListenerBase
    {
        readonly string header;
        readonly string footer;

        public FlatFileTraceListener(string fileName, string header, string footer, TextFormatter formatter)
            : base(formatter)
        {
            if (string.IsNullOrEmpty(fileName)) throw new ArgumentException("The listener has no fileName.", nameof(fileName));
            FileName = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, fileName);
            this.header = header;
            this.footer = footer;
        }

        public string FileName { get; }

        protected override void WriteEntry(string text, LogEntry entry)
        {
            var block = new StringBuilder();
            if (!string.IsNullOrEmpty(header)) block.AppendLine(header);
            block.AppendLine(text);
            if (!string.IsNullOrEmpty(footer)) block.AppendLine(footer);
            Write(block.ToString());
        }

        public override void Write(string message)
        {
            lock (this)
            {
                string folder = Path.GetDirectoryName(FileName);
                if (!string.IsNullOrEmpty(folder)) Directory.CreateDirectory(folder);
                File.AppendAllText(FileName, message);
            }
        }

        public override void WriteLine(string message)
        {
            Write(message + Environment.NewLine);
        }
    }
}
