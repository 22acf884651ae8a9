/*
 * Declares the contract for reading, writing, validating and searching configurable field data for
 * an entity. Settable properties carry the context and options for a call, such as entity,
 * template, culture, session, user interface and validation switches. The methods exchange field
 * state as strings or DataTables, several taking a client-side delta string. CultureDb and the two
 * conditional-trigger flags only have getters, so each implementation supplies them.
 */
using System.Collections.Generic;
using System.Data;
using System.Xml.Linq;
using Albezo.CommonServices;

namespace Albezo.BusinessServices.ConfigurableFields.DataController
{
   public interface IUDFDataAccess
    {
        string AdditionalId { get; set; }
        bool ClearDynamicDependencies { get; set; }
        bool ClientPortal { get; set; }
        string ClientSideImpacts { get; set; }
        System.Guid CopyFromEntityId { get; set; }
        System.Guid CPTempDBEntityId { get; set; }
        System.Globalization.CultureInfo CultureClient { get; set; }
        /// <summary>
        /// Unlike CultureClient this has no setter, so the database culture comes from the
        /// implementation, not the caller.
        /// </summary>
        System.Globalization.CultureInfo CultureDb { get; }
        UDFEntity DefaultEntity { get; set; }
        System.Guid DefaultEntityId { get; set; }
        UDFEntity Entity { get; set; }
        System.Guid EntityId { get; set; }
        XElement EntityXml { get; set; }
        bool ExpireCache { get; set; }
        bool ExternalClient { get; set; }
        bool ForceFullSerialization { get; set; }
        UDFFormat Format { get; set; }
        bool IgnoreMetadataErrors { get; set; }
        bool IgnoreMetadataWarnings { get; set; }
        bool IncludeTargetStateWhenTriggerTripped { get; set; }
        bool IsNew { get; set; }
        bool IsTemplate { get; set; }
        bool ITD { get; set; }
        string Language { get; set; }
        bool OnlyMetadataMandatory { get; set; }
        System.Guid ResourceId { get; set; }
        System.Guid SessionNo { get; set; }
        /// <summary>
        /// Read-only flags through which an implementation reports its conditional-trigger support.
        /// </summary>
        bool SupportsDescendentConditionalTriggers { get; }
        bool SupportsParentConditionalTriggers { get; }
        System.Guid TemplateId { get; set; }
        bool UpdateCacheOnSave { get; set; }
        bool UpdateCalculatedUDFOnSave { get; set; }
        UserInterface UserInterface { get; set; }
        bool ValidateCalculatedFormulas { get; set; }
        bool WebApi { get; set; }
        bool WorkflowEnabled { get; set; }

        void DataTableRemoveReadOnlyFlag(DataTable dt);
        /// <summary>
        /// These defaults apply to calls made through the interface type, so Get() sends an empty
        /// delta and does not reinitialize.
        /// </summary>
        string Get(string clientSideDelta = "", bool reinitializeClientState = false);
        DataTable GetFilterField(UDFEntity entity, string fieldName, System.Guid? additionalId = default(System.Guid?));
        string Search(string fieldId, string isTarget, string searchFor, string clientSideDelta);
        /// <summary>
        /// This overload takes typed FieldChange items instead of a delta string and returns a
        /// DataTable.
        /// </summary>
        DataTable Search(string fieldId, string searchFor, IEnumerable<FieldChange> changes);
        DataTable SearchUDF(string fieldId, string isTarget, string searchFor, string clientSideDelta);
        string Set(string clientSideDelta = "", bool saveOnValidMetadataCheck = true);
        string Validate(string clientSideDelta = "");
        /// <summary>
        /// The overloads differ only in value type, text or decimal, and both report a byte result.
        /// </summary>
        byte ValidateMetadataDuplicateCheck(UDFDataAccess.UDFDuplicateCheck duplicateCheck, string field, string value);
        byte ValidateMetadataDuplicateCheck(UDFDataAccess.UDFDuplicateCheck duplicateCheck, string field, decimal value);
    }
}
