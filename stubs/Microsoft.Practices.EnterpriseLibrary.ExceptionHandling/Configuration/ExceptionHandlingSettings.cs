// Stand-in for Enterprise Library's exception handling configuration section (ExceptionHandling
// assembly). Declare it in app.config / web.config with the short assembly name (the stand-in is not
// strong-named):
//   <section name="exceptionHandling"
//            type="Microsoft.Practices.EnterpriseLibrary.ExceptionHandling.Configuration.ExceptionHandlingSettings, Microsoft.Practices.EnterpriseLibrary.ExceptionHandling" />
// What it reads:
//   <exceptionHandling><exceptionPolicies>
//     <add name="Business Object Policy"><exceptionTypes>
//       <add name="All Exceptions" type="System.Exception, mscorlib" postHandlingAction="NotifyRethrow|None|ThrowNewException">
//         <exceptionHandlers>
//           <add name="Log" type="...Logging.LoggingExceptionHandler, ..." logCategory="General" eventId="100" severity="Error" title="..." priority="0" />
//           <add name="Wrap" type="...WrapHandler, ..." exceptionMessage="..." wrapExceptionType="System.ApplicationException, mscorlib" />
//           <add name="Replace" type="...ReplaceHandler, ..." exceptionMessage="..." replaceExceptionType="System.ApplicationException, mscorlib" />
//         </exceptionHandlers>
//       </add>
//     </exceptionTypes></add>
//   </exceptionPolicies></exceptionHandling>
// Handler types are known by their class name (the namespace and assembly parts of "type" are not
// checked); other attributes (formatterType, ...) are ignored: the logging handler writes text.
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Xml;

namespace Microsoft.Practices.EnterpriseLibrary.ExceptionHandling.Configuration
{
    /// <summary>The exceptionHandling section, read from its XML.</summary>
    public class ExceptionHandlingSettings : IConfigurationSectionHandler
    {
        public const string SectionName = "exceptionHandling";

        public IList<PolicyElement> Policies { get; } = new List<PolicyElement>();

        object IConfigurationSectionHandler.Create(object parent, object configContext, XmlNode section)
        {
            var settings = new ExceptionHandlingSettings();
            foreach (XmlElement policy in Adds(section, "exceptionPolicies"))
            {
                var policyElement = new PolicyElement(Attribute(policy, "name"));
                foreach (XmlElement exceptionType in Adds(policy, "exceptionTypes"))
                {
                    var typeElement = new ExceptionTypeElement(Attribute(exceptionType, "name"), Attribute(exceptionType, "type"),
                        Attribute(exceptionType, "postHandlingAction"));
                    foreach (XmlElement handler in Adds(exceptionType, "exceptionHandlers"))
                    {
                        var handlerElement = new Dictionary<string, string>(StringComparer.Ordinal);
                        foreach (XmlAttribute attribute in handler.Attributes) handlerElement[attribute.Name] = attribute.Value;
                        typeElement.Handlers.Add(handlerElement);
                    }
                    policyElement.ExceptionTypes.Add(typeElement);
                }
                settings.Policies.Add(policyElement);
            }
            return settings;
        }

        static IEnumerable<XmlElement> Adds(XmlNode parent, string collection)
        {
            if (parent[collection] is XmlElement element)
            {
                foreach (XmlNode child in element.ChildNodes)
                {
                    if (child is XmlElement add && add.Name == "add") yield return add;
                }
            }
        }

        static string Attribute(XmlNode node, string name)
        {
            return node.Attributes?[name]?.Value;
        }
    }

    public class PolicyElement
    {
        internal PolicyElement(string name)
        {
            Name = name ?? throw new ConfigurationErrorsException("An exception policy has no name.");
        }

        public string Name { get; }

        public IList<ExceptionTypeElement> ExceptionTypes { get; } = new List<ExceptionTypeElement>();
    }

    public class ExceptionTypeElement
    {
        internal ExceptionTypeElement(string name, string typeName, string postHandlingAction)
        {
            Name = name;
            TypeName = typeName ?? throw new ConfigurationErrorsException($"The exception type \"{name}\" has no type.");
            PostHandlingAction = string.IsNullOrEmpty(postHandlingAction)
                ? PostHandlingAction.NotifyRethrow
                : (PostHandlingAction)Enum.Parse(typeof(PostHandlingAction), postHandlingAction, true);
        }

        public string Name { get; }

        public string TypeName { get; }

        public PostHandlingAction PostHandlingAction { get; }

        /// <summary>Each handler's attributes (name, type and its own settings).</summary>
        public IList<IDictionary<string, string>> Handlers { get; } = new List<IDictionary<string, string>>();
    }
}
