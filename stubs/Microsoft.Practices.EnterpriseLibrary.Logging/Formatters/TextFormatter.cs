// Stand-in for Enterprise Library's TextFormatter (Logging assembly): a LogEntry written through a
// template. Tokens: {message} {title} {category} {priority} {eventid} {severity} {machine}
// {appDomain} {processId} {processName} {threadName} {win32ThreadId} {newline} {tab}
// {timestamp} / {timestamp(format)} / {timestamp(local)} / {timestamp(local:format)},
// {dictionary(... {key} ... {value} ...)} for the extended properties.
using System;
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;

namespace Microsoft.Practices.EnterpriseLibrary.Logging.Formatters
{
    public class TextFormatter
    {
        const string DefaultTemplate = "Timestamp: {timestamp}{newline}Message: {message}{newline}Category: {category}{newline}"
            + "Priority: {priority}{newline}EventId: {eventid}{newline}Severity: {severity}{newline}Title: {title}{newline}"
            + "Machine: {machine}{newline}App Domain: {appDomain}{newline}ProcessId: {processId}{newline}"
            + "Process Name: {processName}{newline}Thread Name: {threadName}{newline}Win32 ThreadId: {win32ThreadId}{newline}"
            + "Extended Properties: {dictionary({key} - {value}{newline})}";

        static readonly Regex Dictionary = new Regex(@"\{dictionary\((?<item>.*?)\)\}", RegexOptions.Singleline);
        static readonly Regex Timestamp = new Regex(@"\{timestamp(\((?<format>[^)]*)\))?\}");

        public TextFormatter()
            : this(null)
        {
        }

        public TextFormatter(string template)
        {
            Template = string.IsNullOrEmpty(template) ? DefaultTemplate : template;
        }

        public string Template { get; }

        public string Format(LogEntry log)
        {
            string text = Dictionary.Replace(Template, match =>
            {
                var items = new StringBuilder();
                foreach (var pair in log.ExtendedProperties)
                {
                    items.Append(match.Groups["item"].Value.Replace("{key}", pair.Key).Replace("{value}", Convert.ToString(pair.Value, CultureInfo.CurrentCulture)));
                }
                return items.ToString();
            });

            text = Timestamp.Replace(text, match => FormatTimestamp(log.TimeStamp, match.Groups["format"].Value));

            // Tokens not listed here, such as {activity}, {keyvalue(...)} and {property(...)}, are
            // left in the text as written, whereas Enterprise Library's formatter fills them in.
            return new StringBuilder(text)
                .Replace("{message}", log.Message)
                .Replace("{title}", log.Title)
                .Replace("{category}", string.Join(", ", log.Categories))
                .Replace("{priority}", log.Priority.ToString(CultureInfo.CurrentCulture))
                .Replace("{eventid}", log.EventId.ToString(CultureInfo.CurrentCulture))
                .Replace("{severity}", log.Severity.ToString())
                .Replace("{machine}", log.MachineName)
                .Replace("{appDomain}", log.AppDomainName)
                .Replace("{processId}", log.ProcessId)
                .Replace("{processName}", log.ProcessName)
                .Replace("{threadName}", log.ManagedThreadName)
                .Replace("{win32ThreadId}", log.Win32ThreadId)
                .Replace("{newline}", Environment.NewLine)
                .Replace("{tab}", "\t")
                .ToString();
        }

        // "local", "local:format" or "format"; without "local" the time is UTC.
        static string FormatTimestamp(DateTime utc, string format)
        {
            DateTime time = utc;
            if (format == "local" || format.StartsWith("local:", StringComparison.Ordinal))
            {
                time = utc.ToLocalTime();
                format = format.Length > 6 ? format.Substring(6) : string.Empty;
            }
            return string.IsNullOrEmpty(format) ? time.ToString(CultureInfo.CurrentCulture) : time.ToString(format, CultureInfo.CurrentCulture);
        }
    }
}
