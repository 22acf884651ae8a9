namespace Albezo.BusinessServices.ConfigurableFields.DataController
{
    using System;
    using System.Globalization;
    using System.Linq;
    using System.Xml.Linq;
    using Albezo.CommonServices;

    /// <summary>
    /// Runs one configurable fields request that arrives as a single XML document:
    /// &lt;udf&gt;&lt;additional&gt;&lt;param id="action" value="save"/&gt;...&lt;/additional&gt;
    /// &lt;property id="EntityId" value="..."/&gt;...&lt;delta&gt;...&lt;/delta&gt;&lt;/udf&gt;.
    /// The properties set up a UDFDataAccess (rid is the resource, sno the session, ui the user
    /// interface, LCID or LocaleName the client culture), the additional params choose the action
    /// (get, validate, save or search with triggerId, isTarget and search), and the delta carries
    /// the field values.
    /// </summary>
    public class UDFDataTransport
    {
        private readonly XElement _xml;

        public UDFDataTransport(XElement xml)
        {
            _xml = xml ?? throw new ArgumentNullException(nameof(xml));
        }

        /// <summary>
        /// Validate and save return the violations XML, empty when there are none (for save: the
        /// values were saved); get returns the fields XML, search the options XML.
        /// </summary>
        public string ProcessXml()
        {
            using (var access = new UDFDataAccess())
            {
                Configure(access);
                var delta = _xml.ToString(SaveOptions.DisableFormatting);
                var action = (Param("action") ?? string.Empty).Trim();
                switch (action.ToLowerInvariant())
                {
                    case "":
                    case "get":
                        return access.Get(delta);
                    case "validate":
                        return access.Validate(delta);
                    case "save":
                    case "set":
                        return access.Set(delta);
                    case "search":
                        return access.Search(Param("triggerId"), Param("isTarget"), Param("search"), delta);
                    default:
                        throw new ArgumentException($"Unknown configurable fields action '{action}'.");
                }
            }
        }

        private static bool Flag(string value) =>
            value == "1" || string.Equals(value, bool.TrueString, StringComparison.OrdinalIgnoreCase);

        private static Guid ToGuid(string value) => Guid.TryParse(value, out var id) ? id : Guid.Empty;

        /// <summary>
        /// The entity is named by EntityName, else by Entity (a UDFEntity name or number).
        /// </summary>
        private static UDFEntity ToEntity(string name, string entity)
        {
            foreach (var candidate in new[] { name, entity }.Where(x => !string.IsNullOrWhiteSpace(x)))
            {
                if (Enum.TryParse(candidate.Trim(), true, out UDFEntity value) && Enum.IsDefined(typeof(UDFEntity), value))
                {
                    return value;
                }
            }

            throw new ArgumentException($"'{name ?? entity}' is not a configurable fields entity.");
        }

        private void Configure(UDFDataAccess access)
        {
            var properties = _xml.Elements("property")
                .Where(x => x.Attribute("id") != null)
                .GroupBy(x => (string)x.Attribute("id"), StringComparer.OrdinalIgnoreCase)
                .ToDictionary(x => x.Key, x => (string)x.Last().Attribute("value") ?? string.Empty, StringComparer.OrdinalIgnoreCase);
            string Property(string id) => properties.TryGetValue(id, out var value) ? value : null;

            access.Entity = ToEntity(Property("EntityName"), Property("Entity"));
            access.EntityId = ToGuid(Property("EntityId"));
            access.ResourceId = ToGuid(Property("rid"));
            access.SessionNo = ToGuid(Property("sno"));
            access.AdditionalId = Property("AdditionalId") ?? string.Empty;
            access.Language = string.IsNullOrEmpty(Property("Language")) ? "E" : Property("Language");
            access.ITD = Flag(Property("ITD"));
            access.WorkflowEnabled = Flag(Property("WorkflowEnabled"));
            access.IsNew = Flag(Property("isNew"));
            access.IgnoreMetadataWarnings = Flag(Property("ignoreWarnings"));
            access.IgnoreMetadataErrors = Flag(Property("ignoreErrors"));
            access.OnlyMetadataMandatory = Flag(Property("OnlyMandatory"));
            access.TemplateId = ToGuid(Property("TemplateId"));
            access.IsTemplate = Flag(Property("isTemplate"));
            access.CopyFromEntityId = ToGuid(Property("CopyFromEntityId"));
            if (int.TryParse(Property("ui"), out var ui) && Enum.IsDefined(typeof(UserInterface), ui))
            {
                access.UserInterface = (UserInterface)ui;
                access.ExternalClient = access.UserInterface == UserInterface.ExternalClient;
                access.ClientPortal = access.UserInterface == UserInterface.ClientPortal;
            }

            if (!string.IsNullOrEmpty(Property("LocaleName")))
            {
                access.CultureClient = new CultureInfo(Property("LocaleName"));
            }
            else if (int.TryParse(Property("LCID"), out var lcid) && lcid > 0)
            {
                access.CultureClient = new CultureInfo(lcid);
            }
        }

        private string Param(string id)
        {
            return (string)_xml.Element("additional")?.Elements("param")
                .LastOrDefault(x => string.Equals((string)x.Attribute("id"), id, StringComparison.OrdinalIgnoreCase))
                ?.Attribute("value");
        }
    }
}
