// Stand-in for Enterprise Library's logging configuration section (Logging assembly). Declare it in
// app.config / web.config with the short assembly name (the stand-in is not strong-named):
//   <section name="loggingConfiguration"
//            type="Microsoft.Practices.EnterpriseLibrary.Logging.Configuration.LoggingSettings, Microsoft.Practices.EnterpriseLibrary.Logging" />
// What it reads:
//   <loggingConfiguration defaultCategory="General" logWarningsWhenNoCategoriesMatch="true">
//     <listeners>
//       <add name="Flat File" type="...TraceListeners.FlatFileTraceListener, ..." fileName="trace.log" header="" footer="" formatter="Text Formatter" />
//       <add name="Event Log" type="...TraceListeners.FormattedEventLogTraceListener, ..." source="Albezo" log="Application" machineName="." formatter="Text Formatter" />
//     </listeners>
//     <formatters><add name="Text Formatter" type="...Formatters.TextFormatter, ..." template="{timestamp}: {message}" /></formatters>
//     <categorySources><add name="General" switchValue="All" autoFlush="true"><listeners><add name="Flat File" /></listeners></add></categorySources>
//     <specialSources><allEvents .../><notProcessed .../><errors switchValue="All" name="..."><listeners>...</listeners></errors></specialSources>
//   </loggingConfiguration>
// Listener and formatter types are known by their class name (the namespace and assembly parts of
// "type" are not checked); other attributes (listenerDataType, traceOutputOptions, ...) are ignored.
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Diagnostics;
using System.Xml;

namespace Microsoft.Practices.EnterpriseLibrary.Logging.Configuration
{
    /// <summary>The loggingConfiguration section, read from its XML.</summary>
    public class LoggingSettings : IConfigurationSectionHandler
    {
        public const string SectionName = "loggingConfiguration";

        public string DefaultCategory { get; private set; } = string.Empty;

        public bool LogWarningsWhenNoCategoriesMatch { get; private set; } = true;

        public IList<NamedElement> Listeners { get; } = new List<NamedElement>();

        public IList<NamedElement> Formatters { get; } = new List<NamedElement>();

        public IList<SourceElement> CategorySources { get; } = new List<SourceElement>();

        public SourceElement AllEvents { get; private set; }

        public SourceElement NotProcessed { get; private set; }

        public SourceElement Errors { get; private set; }

        object IConfigurationSectionHandler.Create(object parent, object configContext, XmlNode section)
        {
            var settings = new LoggingSettings();
            settings.DefaultCategory = Attribute(section, "defaultCategory") ?? string.Empty;
            settings.LogWarningsWhenNoCategoriesMatch = !"false".Equals(Attribute(section, "logWarningsWhenNoCategoriesMatch"), StringComparison.OrdinalIgnoreCase);

            foreach (XmlElement add in Adds(section, "listeners")) settings.Listeners.Add(new NamedElement(add));
            foreach (XmlElement add in Adds(section, "formatters")) settings.Formatters.Add(new NamedElement(add));
            foreach (XmlElement add in Adds(section, "categorySources")) settings.CategorySources.Add(new SourceElement(add));

            if (section["specialSources"] is XmlElement special)
            {
                settings.AllEvents = SourceElement.From(special["allEvents"]);
                settings.NotProcessed = SourceElement.From(special["notProcessed"]);
                settings.Errors = SourceElement.From(special["errors"]);
            }
            return settings;
        }

        internal static IEnumerable<XmlElement> Adds(XmlNode parent, string collection)
        {
            if (parent[collection] is XmlElement element)
            {
                foreach (XmlNode child in element.ChildNodes)
                {
                    if (child is XmlElement add && add.Name == "add") yield return add;
                }
            }
        }

        internal static string Attribute(XmlNode node, string name)
        {
            return node.Attributes?[name]?.Value;
        }
    }

    /// <summary>A listener or formatter entry: its name, type and other attributes.</summary>
    public class NamedElement
    {
        internal NamedElement(XmlElement add)
        {
            foreach (XmlAttribute attribute in add.Attributes)
            {
                Attributes[attribute.Name] = attribute.Value;
            }
            Name = this["name"] ?? throw new ConfigurationErrorsException("An entry of loggingConfiguration has no name.", add);
            TypeName = this["type"] ?? throw new ConfigurationErrorsException($"The entry \"{Name}\" of loggingConfiguration has no type.", add);
        }

        public string Name { get; }

        public string TypeName { get; }

        /// <summary>The class name of the type (no namespace, no assembly).</summary>
        public string ClassName
        {
            get
            {
                string fullName = TypeName.Split(',')[0].Trim();
                return fullName.Substring(fullName.LastIndexOf('.') + 1);
            }
        }

        public IDictionary<string, string> Attributes { get; } = new Dictionary<string, string>(StringComparer.Ordinal);

        /// <summary>The attribute's value, or null.</summary>
        public string this[string attribute] => Attributes.TryGetValue(attribute, out string value) ? value : null;
    }

    /// <summary>A category source or special source: its level and listener names.</summary>
    public class SourceElement
    {
        internal SourceElement(XmlElement element)
        {
            Name = LoggingSettings.Attribute(element, "name") ?? element.Name;
            string switchValue = LoggingSettings.Attribute(element, "switchValue");
            Level = string.IsNullOrEmpty(switchValue) ? SourceLevels.All : (SourceLevels)Enum.Parse(typeof(SourceLevels), switchValue, true);
            AutoFlush = !"false".Equals(LoggingSettings.Attribute(element, "autoFlush"), StringComparison.OrdinalIgnoreCase);
            foreach (XmlElement add in LoggingSettings.Adds(element, "listeners"))
            {
                ListenerNames.Add(LoggingSettings.Attribute(add, "name"));
            }
        }

        internal static SourceElement From(XmlElement element) => element == null ? null : new SourceElement(element);

        public string Name { get; }

        public SourceLevels Level { get; }

        public bool AutoFlush { get; }

        public IList<string> ListenerNames { get; } = new List<string>();
    }
}
