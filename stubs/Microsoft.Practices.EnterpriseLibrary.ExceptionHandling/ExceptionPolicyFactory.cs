// Stand-in for Enterprise Library's ExceptionPolicyFactory (ExceptionHandling assembly): builds the
// ExceptionManager from the exceptionHandling section of a configuration source (see
// Configuration/ExceptionHandlingSettings.cs for what the section holds).
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Diagnostics;
using System.Globalization;
using System.Linq;
using Microsoft.Practices.EnterpriseLibrary.Common.Configuration;
using Microsoft.Practices.EnterpriseLibrary.ExceptionHandling.Configuration;
using Microsoft.Practices.EnterpriseLibrary.ExceptionHandling.Logging;

namespace Microsoft.Practices.EnterpriseLibrary.ExceptionHandling
{
    public class ExceptionPolicyFactory
    {
        readonly IConfigurationSource configurationSource;

        public ExceptionPolicyFactory(IConfigurationSource configurationSource)
        {
            this.configurationSource = configurationSource ?? throw new ArgumentNullException(nameof(configurationSource));
        }

        public ExceptionManager CreateManager()
        {
            if (!(configurationSource.GetSection(ExceptionHandlingSettings.SectionName) is ExceptionHandlingSettings settings))
            {
                throw new ConfigurationErrorsException($"The configuration has no {ExceptionHandlingSettings.SectionName} section.");
            }

            return new ExceptionManager(settings.Policies.Select(policy => new ExceptionPolicyDefinition(policy.Name,
                policy.ExceptionTypes.Select(entry => new ExceptionPolicyEntry(ResolveType(entry.TypeName), entry.PostHandlingAction,
                    entry.Handlers.Select(CreateHandler))))));
        }

        static IExceptionHandler CreateHandler(IDictionary<string, string> handler)
        {
            string Value(string attribute) => handler.TryGetValue(attribute, out string value) ? value : null;

            string typeName = Value("type") ?? throw new ConfigurationErrorsException($"The exception handler \"{Value("name")}\" has no type.");
            string fullName = typeName.Split(',')[0].Trim();
            // Handlers are matched by class name alone, and only these three are built, while
            // Enterprise Library creates whatever handler type the configuration names, custom
            // handlers included.
            switch (fullName.Substring(fullName.LastIndexOf('.') + 1))
            {
                case nameof(LoggingExceptionHandler):
                    // The formatterType attribute is never read, so this handler always writes
                    // with TextExceptionFormatter, whereas Enterprise Library's logging handler
                    // uses the formatter type the configuration gives.
                    return new LoggingExceptionHandler(Value("logCategory"),
                        int.Parse(Value("eventId") ?? "0", CultureInfo.InvariantCulture),
                        string.IsNullOrEmpty(Value("severity")) ? TraceEventType.Error : (TraceEventType)Enum.Parse(typeof(TraceEventType), Value("severity"), true),
                        Value("title"),
                        int.Parse(Value("priority") ?? "0", CultureInfo.InvariantCulture));
                case nameof(WrapHandler):
                    return new WrapHandler(Value("exceptionMessage"), ResolveType(Value("wrapExceptionType")));
                case nameof(ReplaceHandler):
                    return new ReplaceHandler(Value("exceptionMessage"), ResolveType(Value("replaceExceptionType")));
                default:
                    throw new ConfigurationErrorsException($"The exception handler \"{Value("name")}\" has the type \"{typeName}\"; only LoggingExceptionHandler, WrapHandler and ReplaceHandler are supported.");
            }
        }

        // An exception type named in the section: by its assembly-qualified name, else by its full
        // name among the loaded assemblies (the version or key token of the name may not match).
        static Type ResolveType(string typeName)
        {
            if (string.IsNullOrEmpty(typeName)) throw new ConfigurationErrorsException("An exception type of the exceptionHandling section is empty.");

            Type type = Type.GetType(typeName, false);
            if (type == null)
            {
                string fullName = typeName.Split(',')[0].Trim();
                type = AppDomain.CurrentDomain.GetAssemblies().Select(a => a.GetType(fullName, false)).FirstOrDefault(t => t != null);
            }

            if (type == null || !typeof(Exception).IsAssignableFrom(type))
            {
                throw new ConfigurationErrorsException($"The type \"{typeName}\" of the exceptionHandling section is not an exception type that can be loaded.");
            }
            return type;
        }
    }
}
