// Stand-in for System.IdentityModel.Tokens.ValidatingIssuerNameRegistry (package
// System.IdentityModel.Tokens.ValidatingIssuerNameRegistry, not served here): the member the suite
// calls, WriteToConfig. It reads a WS-Federation metadata document (file path or URL), takes its
// entityID and the thumbprints of its signing certificates, and writes them as the single
// authority of <system.identityModel>/<identityConfiguration>/<issuerNameRegistry> in the config
// file, saving the file only when that authority changed.
using System;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using System.Xml.Linq;

namespace System.IdentityModel.Tokens
{
    public class ValidatingIssuerNameRegistry
    {
        private const string RegistryType = "System.IdentityModel.Tokens.ValidatingIssuerNameRegistry, System.IdentityModel.Tokens.ValidatingIssuerNameRegistry";
        private static readonly XNamespace XmlDsig = "http://www.w3.org/2000/09/xmldsig#";
        private static readonly XNamespace Metadata = "urn:oasis:names:tc:SAML:2.0:metadata";

        /// <summary>
        /// Writes the issuer of the metadata at metadataAddress into configFilePath. Returns true
        /// when the config file was changed.
        /// </summary>
        public static bool WriteToConfig(string metadataAddress, string configFilePath)
        {
            var metadata = XDocument.Load(metadataAddress);
            var issuer = (string)metadata.Root.Attribute("entityID");
            if (string.IsNullOrEmpty(issuer))
            {
                throw new InvalidOperationException("The federation metadata at " + metadataAddress + " names no entityID.");
            }

            var thumbprints = metadata.Root
                .Descendants(Metadata + "KeyDescriptor")
                .Where(k => (string)k.Attribute("use") == null || (string)k.Attribute("use") == "signing")
                .Descendants(XmlDsig + "X509Certificate")
                .Select(c => new X509Certificate2(Convert.FromBase64String(c.Value.Trim())).Thumbprint)
                .Distinct(StringComparer.OrdinalIgnoreCase)
                .ToList();

            var authority = new XElement("authority", new XAttribute("name", issuer),
                new XElement("keys", thumbprints.Select(t => new XElement("add", new XAttribute("thumbprint", t)))),
                new XElement("validIssuers", new XElement("add", new XAttribute("name", issuer))));

            var config = XDocument.Load(configFilePath, LoadOptions.PreserveWhitespace);
            var registry = Child(Child(Child(config.Root, "system.identityModel"), "identityConfiguration"), "issuerNameRegistry");
            var current = registry.Elements("authority").ToList();
            if ((string)registry.Attribute("type") == RegistryType && current.Count == 1 && XNode.DeepEquals(current[0], authority))
            {
                return false;
            }

            registry.SetAttributeValue("type", RegistryType);
            current.Remove();
            registry.Add(authority);
            config.Save(configFilePath);
            return true;
        }

        private static XElement Child(XElement parent, string name)
        {
            var child = parent.Element(name);
            if (child == null)
            {
                child = new XElement(name);
                parent.Add(child);
            }

            return child;
        }
    }
}
