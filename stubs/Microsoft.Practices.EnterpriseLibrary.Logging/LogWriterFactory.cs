// Stand-in for Enterprise Library's LogWriterFactory (Logging assembly): builds the LogWriter from
// the loggingConfiguration section of a configuration source (see Configuration/LoggingSettings.cs
// for what the section holds).
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Diagnostics;
using System.Linq;
using Microsoft.Practices.EnterpriseLibrary.Common.Configuration;
using Microsoft.Practices.EnterpriseLibrary.Logging.Configuration;
using Microsoft.Practices.EnterpriseLibrary.Logging.Formatters;
using Microsoft.Practices.EnterpriseLibrary.Logging.TraceListeners;

namespace Microsoft.Practices.EnterpriseLibrary.Logging
{
    public class LogWriterFactory
    {
        readonly IConfigurationSource configurationSource;

        public LogWriterFactory(IConfigurationSource configurationSource)
        {
            this.configurationSource = configurationSource ?? throw new ArgumentNullException(nameof(configurationSource));
        }

        public LogWriter Create()
        {
            if (!(configurationSource.GetSection(LoggingSettings.SectionName) is LoggingSettings settings))
            {
                throw new ConfigurationErrorsException($"The configuration has no {LoggingSettings.SectionName} section.");
            }

            var formatters = settings.Formatters.ToDictionary(f => f.Name, CreateFormatter);
            var listeners = settings.Listeners.ToDictionary(l => l.Name, l => CreateListener(l, formatters));

            LogSource Source(SourceElement source)
            {
                if (source == null) return null;
                var sourceListeners = source.ListenerNames.Select(name => listeners.TryGetValue(name, out TraceListener listener)
                    ? listener
                    : throw new ConfigurationErrorsException($"The source \"{source.Name}\" names the listener \"{name}\", which is not configured."));
                return new LogSource(source.Name, sourceListeners, source.Level, source.AutoFlush);
            }

            return new LogWriter(settings.CategorySources.Select(Source), Source(settings.AllEvents), Source(settings.NotProcessed),
                Source(settings.Errors), settings.DefaultCategory, settings.LogWarningsWhenNoCategoriesMatch);
        }

        static TextFormatter CreateFormatter(NamedElement formatter)
        {
            // This stub builds a formatter only when its class is TextFormatter and throws for any
            // other type, whereas Enterprise Library also builds its other formatter types, such
            // as BinaryLogFormatter, and custom formatters.
            if (formatter.ClassName != nameof(TextFormatter))
            {
                throw new ConfigurationErrorsException($"The formatter \"{formatter.Name}\" has the type \"{formatter.TypeName}\"; only TextFormatter is supported.");
            }
            return new TextFormatter(formatter["template"]);
        }

        static TraceListener CreateListener(NamedElement listener, IDictionary<string, TextFormatter> formatters)
        {
            TextFormatter formatter = null;
            string formatterName = listener["formatter"];
            if (!string.IsNullOrEmpty(formatterName) && !formatters.TryGetValue(formatterName, out formatter))
            {
                throw new ConfigurationErrorsException($"The listener \"{listener.Name}\" names the formatter \"{formatterName}\", which is not configured.");
            }

            TraceListener traceListener;
            switch (listener.ClassName)
            {
                case nameof(FlatFileTraceListener):
                    traceListener = new FlatFileTraceListener(listener["fileName"], listener["header"], listener["footer"], formatter);
                    break;
                case nameof(FormattedEventLogTraceListener):
                    traceListener = new FormattedEventLogTraceListener(listener["source"], listener["log"], listener["machineName"], formatter);
                    break;
                // Any listener class other than these two throws here, whereas Enterprise Library
                // also builds its other listener types, such as the rolling flat file and email
                // listeners, and custom listeners.
                default:
                    throw new ConfigurationErrorsException($"The listener \"{listener.Name}\" has the type \"{listener.TypeName}\"; only FlatFileTraceListener and FormattedEventLogTraceListener are supported.");
            }
            traceListener.Name = listener.Name;
            return traceListener;
        }
    }
}
