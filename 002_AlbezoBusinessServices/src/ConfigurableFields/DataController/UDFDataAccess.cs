/*
 * Loads the configurable field definitions and stored values of one entity, applies a client's XML
 * delta to them, and turns the result into field XML, violation XML or a save through stored
 * procedures. Get, Set and Validate each start with LoadFields, which builds fresh FieldState
 * objects from either the preloaded structure table or the metadata and value repositories, so no
 * field state survives between calls. ApplyDelta then writes into those states, and ToXml,
 * Violations or SaveXml read them. The static members loop over initializers and give each one its
 * own instance, so the settings copied from an initializer are never shared between entities.
 */
namespace Albezo.BusinessServices.ConfigurableFields.DataController
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Globalization;
    using System.Linq;
    using System.Xml.Linq;
    using Albezo.CommonServices;
    using Albezo.CommonServices.BO;
    using Albezo.CommonServices.Extensions;
    using Albezo.CommonServices.Framework;
    using Albezo.CommonServices.Rules;
    using Albezo.CommonServices.Shared.CommandObjects;
    using Albezo.WebApi.Models.ConfigurableFields;
    using Dapper;

    /// <summary>
    /// Reads, validates and saves the configurable field (UDF) values of one entity.
    /// </summary>
    /// <remarks>
    /// The fields and their rules come from the metadata the resource may see (or from a structure
    /// table Fields preloaded), the values from the UDF value tables. A client-side delta is XML
    /// holding a &lt;delta&gt; element: &lt;data&gt;&lt;fields&gt;&lt;field id="Text1" key=""
    /// value="..."/&gt; lists the user's changes (one element per chosen code of a multi-select
    /// field), &lt;default&gt; the values a new entity starts from. Validation reports violations as
    /// &lt;violations&gt;&lt;violation id="Text1" type="Mandatory" severity="Error"
    /// fieldformat="2"/&gt;; the types are Mandatory, BoundsCheck, Duplicate, Noteditable and
    /// Invalidformat. Values are saved through UDF_SaveAll and the calculated fields refreshed
    /// through ValidateFormulas and UpdateUDFCalculationField.
    /// </remarks>
    public class UDFDataAccess : IUDFDataAccess, IDisposable
    {
        /// <summary>
        /// The duplicate check a field asks for; the byte ValidateMetadataDuplicateCheck returns is
        /// the check that found a duplicate, or 0.
        /// </summary>
        public enum UDFDuplicateCheck : byte
        {
            None = 0,
            /// <summary>
            /// Violations turns a field's stored DuplicateCheck byte into this enum: 1 becomes
            /// Warning and any other nonzero byte becomes Error, so a value of 3 is handled as
            /// Error.
            /// </summary>
            Warning = 1,
            Error = 2
        }

        /// <summary>
        /// Used both for the default client culture and for the shared fallback culture that values
        /// are parsed in.
        /// </summary>
        private const string EN_US = "en-US";
        private const string ViolationError = "Error";
        private const string ViolationWarning = "Warning";

        /// <summary>
        /// Shared by every instance; when a number or date does not parse in the client's culture,
        /// Assign tries this one, where "1,234.5" reads as 1234.5.
        /// </summary>
        private static readonly CultureInfo DbCulture = new CultureInfo(EN_US);

        /// <summary>
        /// Reads stored values in LoadFields; the constructor puts FieldsRepository here when null
        /// is passed.
        /// </summary>
        private readonly IFieldsRespository _fieldsRepository;
        private readonly IUDFMetadataRepository _metadataRepository;
        /// <summary>
        /// Used only by SearchUDF for resource searches, where Guid.Empty is sent as a database
        /// null; it has no public property and is set only from an initializer.
        /// </summary>
        private Guid _globalWorkgroupId;
        /// <summary>
        /// When not null, LoadFields builds fields from this table instead of the repositories, and
        /// no metadata or value query runs; Dispose drops it.
        /// </summary>
        private DataTable _preload;
        private Guid _workgroupId;

        /// <summary>
        /// Uses the default repositories, en-US culture and language "E"; every other setting keeps
        /// its default until a caller sets it.
        /// </summary>
        public UDFDataAccess()
            : this(null, null)
        {
        }

        /// <summary>
        /// Null repositories fall back to the SQL Server ones.
        /// </summary>
        public UDFDataAccess(IFieldsRespository fieldsRepository, IUDFMetadataRepository metadataRepository)
        {
            // A null argument falls back to the SQL Server implementation, so both repositories
            // are set once construction finishes.
            _fieldsRepository = fieldsRepository ?? new FieldsRepository();
            _metadataRepository = metadataRepository ?? new UDFMetadataRepository();
            // AdditionalId and ClientSideImpacts start as empty strings rather than null; culture
            // and language start as en-US and "E".
            AdditionalId = string.Empty;
            ClientSideImpacts = string.Empty;
            CultureClient = new CultureInfo(EN_US);
            Language = "E";
        }

        /// <summary>
        /// Takes the settings of an initializer, including the structure table Fields preloaded,
        /// which then stands in for the metadata and stored values.
        /// </summary>
        public UDFDataAccess(UDFDataAccessInitializer initializer, IFieldsRespository fieldsRepository = null, IUDFMetadataRepository metadataRepository = null)
            : this(fieldsRepository, metadataRepository)
        {
            // Throws before any setting is copied; the chained constructor has already created the
            // repositories by then.
            if (initializer == null)
            {
                throw new ArgumentNullException(nameof(initializer));
            }

            // Only AdditionalId is defaulted; CultureClient is copied as given, and a null there
            // is read as en-US through the Culture property.
            AdditionalId = initializer.AdditionalId ?? string.Empty;
            ClearDynamicDependencies = initializer.ClearDynamicDependencies;
            ClientPortal = initializer.ClientPortal;
            CopyFromEntityId = initializer.CopyFromEntityId;
            CPTempDBEntityId = initializer.CPTempDBEntityId;
            CultureClient = initializer.CultureClient;
            Entity = initializer.Entity;
            EntityId = initializer.EntityId;
            ExpireCache = initializer.ExpireCache;
            ExternalClient = initializer.ExternalClient;
            ForceFullSerialization = initializer.ForceFullSerialization;
            Format = initializer.Format;
            IgnoreMetadataErrors = initializer.IgnoreMetadataErrors;
            IgnoreMetadataWarnings = initializer.IgnoreMetadataWarnings;
            IsNew = initializer.IsNew;
            IsTemplate = initializer.IsTemplate;
            ITD = initializer.ITD;
            Language = initializer.Language;
            OnlyMetadataMandatory = initializer.OnlyMetadataMandatory;
            ResourceId = initializer.ResourceId;
            SessionNo = initializer.SessionNo;
            TemplateId = initializer.TemplateId;
            UpdateCacheOnSave = initializer.UpdateCacheOnSave;
            UpdateCalculatedUDFOnSave = initializer.UpdateCalculatedUDFOnSave;
            UserInterface = initializer.UserInterface;
            WorkflowEnabled = initializer.WorkflowEnabled;
            // The workgroup ids and the preload table have no public setter, so an initializer is
            // the only way to set them.
            _globalWorkgroupId = initializer.GlobalWorkgroupId;
            _workgroupId = initializer.WorkgroupId;
            // The table is held by reference, so rows a caller changes before Get or Set are what
            // LoadFields reads.
            _preload = initializer.Preload;
        }

        #region Properties

        public string AdditionalId { get; set; }

        public bool ClearDynamicDependencies { get; set; }

        public bool ClientPortal { get; set; }

        /// <summary>
        /// The ids of the fields the last delta changed, comma separated.
        /// </summary>
        public string ClientSideImpacts { get; set; }

        public Guid CopyFromEntityId { get; set; }

        public Guid CPTempDBEntityId { get; set; }

        /// <summary>
        /// The culture values are typed in and written out with; null reads as en-US.
        /// </summary>
        public CultureInfo CultureClient { get; set; }

        /// <summary>
        /// The culture values fall back to when they do not parse in the client's.
        /// </summary>
        public CultureInfo CultureDb => DbCulture;

        public UDFEntity DefaultEntity { get; set; }

        public Guid DefaultEntityId { get; set; }

        public UDFEntity Entity { get; set; }

        public Guid EntityId { get; set; }

        /// <summary>
        /// The XML the last Get produced.
        /// </summary>
        public XElement EntityXml { get; set; }

        /// <summary>
        /// Drops the cached metadata before it is read.
        /// </summary>
        public bool ExpireCache { get; set; }

        public bool ExternalClient { get; set; }

        /// <summary>
        /// Get writes hidden fields too.
        /// </summary>
        public bool ForceFullSerialization { get; set; }

        public UDFFormat Format { get; set; }

        public bool IgnoreMetadataErrors { get; set; }

        public bool IgnoreMetadataWarnings { get; set; }

        public bool IncludeTargetStateWhenTriggerTripped { get; set; }

        public bool IsNew { get; set; }

        /// <summary>
        /// Saves through UDF_SaveAllForTemplate.
        /// </summary>
        public bool IsTemplate { get; set; }

        public bool ITD { get; set; }

        public string Language { get; set; }

        /// <summary>
        /// Get writes the mandatory fields only.
        /// </summary>
        public bool OnlyMetadataMandatory { get; set; }

        public Guid ResourceId { get; set; }

        public Guid SessionNo { get; set; }

        /// <summary>
        /// This engine evaluates no condition triggers across parent and child entities.
        /// </summary>
        public bool SupportsDescendentConditionalTriggers => false;

        public bool SupportsParentConditionalTriggers => false;

        public Guid TemplateId { get; set; }

        public bool UpdateCacheOnSave { get; set; }

        public bool UpdateCalculatedUDFOnSave { get; set; }

        public UserInterface UserInterface { get; set; }

        public bool ValidateCalculatedFormulas { get; set; }

        public bool WebApi { get; set; }

        public bool WorkflowEnabled { get; set; }

        /// <summary>
        /// Everything that parses or formats a value uses this, so a null CultureClient behaves
        /// like en-US.
        /// </summary>
        private CultureInfo Culture => CultureClient ?? DbCulture;

        #endregion

        #region Static operations over many entities

        /// <summary>
        /// The delta XML of client field changes: one field element per change.
        /// </summary>
        public static XElement ConvertFieldChangesToXml(IEnumerable<IFieldChange> fieldChanges)
        {
            // A null list gives an empty fields element, and null entries are skipped. A null Key
            // leaves out the key attribute, since XElement ignores null content, so Assign takes
            // the value text as the code id: a change with FieldId "Code3", Key null and a GUID
            // string as Value becomes field id="Code3" value="(that GUID)".
            return new XElement(
                "delta",
                new XElement(
                    "data",
                    new XElement(
                        "fields",
                        (fieldChanges ?? Enumerable.Empty<IFieldChange>())
                            .Where(x => x != null)
                            .Select(x => new XElement(
                                "field",
                                new XAttribute("id", x.FieldId ?? string.Empty),
                                x.Key == null ? null : new XAttribute("key", x.Key),
                                new XAttribute("value", x.Value ?? string.Empty))))));
        }

        /// <summary>
        /// One broken rule per violation, with the field as property and the violation type as
        /// code; null or an empty list gives none.
        /// </summary>
        public static IEnumerable<BrokenRule> ConvertMetadataViolationsToBrokenRules(XElement violations)
        {
            // A null argument gives an empty list instead of an exception, so callers can pass a
            // missing violations element straight in.
            if (violations == null)
            {
                return new List<BrokenRule>();
            }

            // DescendantsAndSelf accepts a whole violations wrapper as well as a single violation
            // element.
            return violations.DescendantsAndSelf("violation")
                .Select(x =>
                {
                    var field = (string)x.Attribute("id") ?? string.Empty;
                    var type = (string)x.Attribute("type") ?? string.Empty;
                    var caption = (string)x.Attribute("caption");
                    // The message uses the caption when there is one and the field id otherwise:
                    // type "Mandatory" with caption "Region" gives "Region is mandatory.", with
                    // code "Mandatory" and the field id as property.
                    return new BrokenRule(ViolationMessage(type, string.IsNullOrEmpty(caption) ? field : caption), type, field)
                    {
                        RuleName = "metadatarule://" + type,
                        Severity = string.Equals((string)x.Attribute("severity"), ViolationWarning, StringComparison.OrdinalIgnoreCase)
                            ? RuleSeverity.Warning
                            : RuleSeverity.Error
                    };
                })
                .ToList();
        }

        /// <summary>
        /// Removes the stored values of each initializer's entity.
        /// </summary>
        public static void Delete(IEnumerable<UDFDataAccessInitializer> initializers)
        {
            // Null initializers and those with an empty entity id are dropped; if none are left,
            // no connection is opened.
            var items = (initializers ?? Enumerable.Empty<UDFDataAccessInitializer>()).Where(x => x != null && x.EntityId != Guid.Empty).ToList();
            if (!items.Any())
            {
                return;
            }

            // One connection serves every delete in the batch.
            using (var connection = ConnectionFactory.GetConnection())
            {
                // Grouping by entity looks up each entity's abbreviation once, and Distinct
                // deletes a repeated entity id only once.
                foreach (var entity in items.GroupBy(x => x.Entity))
                {
                    // Throws when the entity has no abbreviation, which stops the whole batch
                    // before that entity's deletes.
                    var abbreviation = EntityAbbreviation(connection, entity.Key);
                    foreach (var entityId in entity.Select(x => x.EntityId).Distinct())
                    {
                        connection.Execute("UDF_DeleteEntities", new { Entity = abbreviation, EntityId = entityId }, commandType: CommandType.StoredProcedure);
                    }
                }
            }
        }

        /// <summary>
        /// The values XML of each initializer's entity, by entity id.
        /// </summary>
        public static Dictionary<Guid, string> Get(IEnumerable<UDFDataAccessInitializer> initializers)
        {
            // Keyed by EntityId, so when two initializers share an entity id the later result
            // replaces the earlier one.
            var result = new Dictionary<Guid, string>();
            foreach (var initializer in (initializers ?? Enumerable.Empty<UDFDataAccessInitializer>()).Where(x => x != null))
            {
                // Each initializer gets its own instance, and the using block disposes it, which
                // drops its preload table.
                using (var access = new UDFDataAccess(initializer))
                {
                    result[initializer.EntityId] = access.Get(initializer.ClientSideDelta, initializer.ReinitializeClientState);
                }
            }

            return result;
        }

        public static Dictionary<Guid, XElement> GetRaw(IEnumerable<UDFDataAccessInitializer> initializers)
        {
            // Each value Get returns is a serialized udf element, so each one parses back into an
            // XElement.
            return Get(initializers).ToDictionary(x => x.Key, x => XElement.Parse(x.Value));
        }

        /// <summary>
        /// Validates (and, where an initializer asks for it, saves) each entity's values; the
        /// result holds each entity's violations XML, empty when there are none.
        /// </summary>
        public static Dictionary<Guid, string> Set(IEnumerable<UDFDataAccessInitializer> initializers)
        {
            // Holds one violations string per entity id; an entity with no violations maps to an
            // empty string.
            var result = new Dictionary<Guid, string>();
            foreach (var initializer in (initializers ?? Enumerable.Empty<UDFDataAccessInitializer>()).Where(x => x != null))
            {
                using (var access = new UDFDataAccess(initializer))
                {
                    // SaveOnValidMetadataCheck decides per entity whether valid values are also
                    // written.
                    result[initializer.EntityId] = access.Set(initializer.ClientSideDelta, initializer.SaveOnValidMetadataCheck);
                }
            }

            return result;
        }

        /// <summary>
        /// Checks the entity's formulas and recalculates its calculated fields. A failure comes
        /// back as UDFCalculationException.
        /// </summary>
        public static void UpdateCalculatedUDF(UDFEntity entity, Guid entityId, Guid? billingOfficeId = null)
        {
            // Both steps run inside one try block, so any failure, including opening the
            // connection, reaches the caller as UDFCalculationException wrapping the original
            // exception.
            try
            {
                using (var connection = ConnectionFactory.GetConnection())
                {
                    var parameters = new DynamicParameters();
                    // The entity is passed by its string form, and the billing office id is added
                    // only when it has a value.
                    parameters.Add("@sEntity", entity.ToString());
                    if (billingOfficeId.HasValue)
                    {
                        parameters.Add("@sBillingOfficeId", billingOfficeId.Value);
                    }

                    // ValidateFormulas runs for the entity type first. The parameters are then
                    // rebuilt because UpdateUDFCalculationField also takes @sEntityId for the one
                    // entity being recalculated.
                    connection.Execute("ValidateFormulas", parameters, commandType: CommandType.StoredProcedure);

                    parameters = new DynamicParameters();
                    parameters.Add("@sEntity", entity.ToString());
                    parameters.Add("@sEntityId", entityId);
                    if (billingOfficeId.HasValue)
                    {
                        parameters.Add("@sBillingOfficeId", billingOfficeId.Value);
                    }

                    connection.Execute("dbo.UpdateUDFCalculationField", parameters, commandType: CommandType.StoredProcedure);
                }
            }
            catch (Exception ex)
            {
                throw new UDFCalculationException(ex);
            }
        }

        #endregion

        #region IUDFDataAccess

        /// <summary>
        /// Clears ReadOnly on every column so the rows can be edited; a null table does nothing.
        /// </summary>
        public void DataTableRemoveReadOnlyFlag(DataTable dt)
        {
            if (dt == null)
            {
                return;
            }

            foreach (DataColumn column in dt.Columns)
            {
                column.ReadOnly = false;
            }
        }

        /// <summary>
        /// The entity's fields and values as XML; the delta's changes are applied unless
        /// reinitializeClientState asks for the stored state.
        /// </summary>
        public string Get(string clientSideDelta = "", bool reinitializeClientState = false)
        {
            // Fields are reloaded on every call, so nothing applied by an earlier Get or Set on
            // this instance is carried over.
            var fields = LoadFields();
            // When the delta is skipped, ApplyDelta does not run, so ClientSideImpacts keeps
            // whatever an earlier call on this instance left there.
            if (!reinitializeClientState)
            {
                ApplyDelta(fields, clientSideDelta);
            }

            // The XElement is kept in EntityXml for callers that need it, and the same content is
            // returned as unformatted text.
            EntityXml = ToXml(fields);
            return EntityXml.ToString(SaveOptions.DisableFormatting);
        }

        /// <summary>
        /// The fields a conditional field's options depend on (FT_UDF_getFilterFields).
        /// </summary>
        public DataTable GetFilterField(UDFEntity entity, string fieldName, Guid? additionalId = default(Guid?))
        {
            // Uses the entity passed in, not the Entity property; a null additionalId reaches the
            // function as a database null.
            var table = new DataTable();
            using (var connection = ConnectionFactory.GetConnection())
            using (var reader = connection.ExecuteReader(
                       "SELECT * FROM dbo.FT_UDF_getFilterFields(@Entity, @FieldName, @AdditionalId)",
                       new { Entity = entity.ToString(), FieldName = fieldName, AdditionalId = additionalId?.ToString() }))
            {
                table.Load(reader);
            }

            return table;
        }

        /// <summary>
        /// The code options matching searchFor, as &lt;options field=""&gt;&lt;option
        /// key="id"&gt;description&lt;/option&gt;&lt;/options&gt;.
        /// </summary>
        public string Search(string fieldId, string isTarget, string searchFor, string clientSideDelta)
        {
            // Each row becomes an option whose key is the CodeDetail column and whose text is the
            // Description column; SearchUDF checks fieldId before any query runs.
            var table = SearchUDF(fieldId, isTarget, searchFor, clientSideDelta);
            return new XElement(
                    "options",
                    new XAttribute("field", fieldId ?? string.Empty),
                    table.Rows.Cast<DataRow>().Select(x => new XElement(
                        "option",
                        new XAttribute("key", x["CodeDetail"].ToString()),
                        x["Description"].ToString())))
                .ToString(SaveOptions.DisableFormatting);
        }

        public DataTable Search(string fieldId, string searchFor, IEnumerable<FieldChange> changes)
        {
            // Always searches as a conditional target ("1"), so the changes, turned into delta
            // XML, act as the condition for the options.
            return SearchUDF(fieldId, "1", searchFor, ConvertFieldChangesToXml(changes).ToString(SaveOptions.DisableFormatting));
        }

        /// <summary>
        /// The codes of a field matching searchFor, through SearchUDFCodesForRes for resources
        /// (workgroup scoped) and SearchUDFCodes for every other entity (billing office scoped). A
        /// conditional target field hands the client's delta on as its UDF condition XML.
        /// </summary>
        public DataTable SearchUDF(string fieldId, string isTarget, string searchFor, string clientSideDelta)
        {
            fieldId.ArgumentIsNotNullOrEmpty(nameof(fieldId));
            // The delta is forwarded only when isTarget is "1" or "true" in any case, so "True"
            // passes it on and "0" or null sends an empty condition.
            var conditions = IsTrue(isTarget) ? clientSideDelta ?? string.Empty : string.Empty;
            var parameters = new DynamicParameters();
            parameters.Add("@ResourceId", ResourceId);
            // The code type is the string form of Entity followed by fieldId, which is how the
            // procedures name a field with its entity prefix.
            parameters.Add("@CodeTypes", Entity + fieldId);
            parameters.Add("@Entity", Entity.ToString());
            // A new entity without an id is searched with a database null.
            parameters.Add("@EntityId", EntityId == Guid.Empty ? (Guid?)null : EntityId);
            parameters.Add("@SearchStr", searchFor ?? string.Empty);
            string procedure;
            if (Entity == UDFEntity.Resource)
            {
                procedure = "SearchUDFCodesForRes";
                // Resource codes are scoped by the global and local workgroups; an unset workgroup
                // id is sent as null.
                parameters.Add("@GlobalworkgroupId", _globalWorkgroupId == Guid.Empty ? (Guid?)null : _globalWorkgroupId);
                parameters.Add("@WorkgroupId", _workgroupId == Guid.Empty ? (Guid?)null : _workgroupId);
            }
            else
            {
                procedure = "SearchUDFCodes";
                // Only Expense and BillingOffice entities with a GUID in AdditionalId get a
                // billing office scope; any other entity searches with null.
                var billingOfficeId = BillingOfficeId();
                parameters.Add("@BillingOfficeId", billingOfficeId == Guid.Empty ? (Guid?)null : billingOfficeId);
            }

            // The plain condition parameter is always empty; the client's delta travels only in
            // @UDFUDFCONDITIONXML.
            parameters.Add("@UDFCONDITIONXML", string.Empty);
            parameters.Add("@UDFUDFCONDITIONXML", conditions);

            // The table is named after the field, so the caller can tell which field a result
            // belongs to.
            var table = new DataTable(fieldId);
            using (var connection = ConnectionFactory.GetConnection())
            using (var reader = connection.ExecuteReader(procedure, parameters, commandType: CommandType.StoredProcedure))
            {
                table.Load(reader);
            }

            return table;
        }

        /// <summary>
        /// Applies the delta and validates; when saveOnValidMetadataCheck is set and no error is
        /// left after the Ignore flags, the values are saved. Returns the violations left, or an
        /// empty string.
        /// </summary>
        public string Set(string clientSideDelta = "", bool saveOnValidMetadataCheck = true)
        {
            // The delta is applied to freshly loaded values, so a Set without a delta validates
            // and can save the stored state as it is.
            var fields = LoadFields();
            ApplyDelta(fields, clientSideDelta);
            var violations = Filter(Violations(fields));
            // The save is decided after Filter, so IgnoreMetadataErrors lets values with errors be
            // saved. For example, a Mandatory error and a Duplicate warning with
            // IgnoreMetadataErrors set leave only the warning, so the values are saved and the
            // warning is returned.
            if (saveOnValidMetadataCheck && violations.All(x => x.Attribute("severity").Value != ViolationError))
            {
                Save(fields);
            }

            // Warnings, and errors when saveOnValidMetadataCheck is off, come back without
            // anything being saved.
            return violations.Count == 0 ? string.Empty : new XElement("violations", violations).ToString(SaveOptions.DisableFormatting);
        }

        /// <summary>
        /// Applies the delta and returns the violations left after the Ignore flags, or an empty
        /// string.
        /// </summary>
        public string Validate(string clientSideDelta = "")
        {
            // Runs the same load, delta and checks as Set but never calls Save; the duplicate
            // check still reads from the database.
            var fields = LoadFields();
            ApplyDelta(fields, clientSideDelta);
            var violations = Filter(Violations(fields));
            return violations.Count == 0 ? string.Empty : new XElement("violations", violations).ToString(SaveOptions.DisableFormatting);
        }

        public byte ValidateMetadataDuplicateCheck(UDFDuplicateCheck duplicateCheck, string field, string value)
        {
            // No check or an empty value returns 0 without a database call.
            if (duplicateCheck == UDFDuplicateCheck.None || string.IsNullOrEmpty(value))
            {
                return 0;
            }

            // The value tables key by item name; the flag makes MD_CheckDuplicate look there.
            return DuplicateCheckCommand.GetDuplicateCheck(Entity.ToString(), field, value, EntityId, true).DuplicateFound
                ? (byte)duplicateCheck
                : (byte)0;
        }

        public byte ValidateMetadataDuplicateCheck(UDFDuplicateCheck duplicateCheck, string field, decimal value)
        {
            // Formatted in the invariant culture so the query compares the same text whatever the
            // client's culture; 1234.50m becomes "1234.50".
            return ValidateMetadataDuplicateCheck(duplicateCheck, field, value.ToString(CultureInfo.InvariantCulture));
        }

        public void Dispose()
        {
            // Only references are dropped; connections are opened and closed inside each call, so
            // none is left open between calls.
            _preload = null;
            EntityXml = null;
        }

        #endregion

        #region Fields and values

        /// <summary>
        /// Null, "0" and any other text count as false.
        /// </summary>
        private static bool IsTrue(string value) =>
            value == "1" || string.Equals(value, bool.TrueString, StringComparison.OrdinalIgnoreCase);

        private static string ViolationMessage(string type, string field)
        {
            // Fixed English messages, one per violation type Violations produces; any other type
            // gets the generic text.
            switch (type)
            {
                case "Mandatory":
                    return $"{field} is mandatory.";
                case "BoundsCheck":
                    return $"{field} is outside its allowed range.";
                case "Duplicate":
                    return $"{field} duplicates the value of another record.";
                case "Noteditable":
                    return $"{field} cannot be changed.";
                case "Invalidformat":
                    return $"{field} has a value in the wrong format.";
                default:
                    return $"{field} is not valid.";
            }
        }

        private static string EntityAbbreviation(IDbConnection connection, UDFEntity entity)
        {
            // Delete and Save both stop with this exception before running any statement for an
            // entity whose abbreviation is null or empty.
            var abbreviation = connection.ExecuteScalar<string>("SELECT dbo.F_UDFEntityToAbbr(@Entity)", new { Entity = entity.ToString() });
            if (string.IsNullOrEmpty(abbreviation))
            {
                throw new InvalidOperationException($"The entity {entity} has no configurable fields abbreviation.");
            }

            return abbreviation;
        }

        /// <summary>
        /// Fields and stored values from the preloaded structure table: one row per field, a
        /// multi-choice code field one row per chosen code. Deleted rows are skipped.
        /// </summary>
        private static List<FieldState> FromPreload(DataTable table, bool isNew)
        {
            // The list keeps the order in which each field's first row appears; the
            // case-insensitive dictionary merges rows named "Text1" and "text1" into one field.
            var fields = new List<FieldState>();
            var byField = new Dictionary<string, FieldState>(StringComparer.OrdinalIgnoreCase);
            // Deleted rows are skipped because reading a column of a deleted DataRow throws.
            foreach (var row in table.Rows.Cast<DataRow>().Where(x => x.RowState != DataRowState.Deleted))
            {
                // Rows without a field name carry nothing this code can attach, so they are passed
                // over.
                var name = row["Field"] as string;
                if (string.IsNullOrEmpty(name))
                {
                    continue;
                }

                // Metadata comes from a field's first row only; later rows for the same field only
                // add values.
                if (!byField.TryGetValue(name, out var field))
                {
                    var metadata = new UDFMetadata
                    {
                        Field = name,
                        Item = row["Item"] as string ?? name,
                        FieldFormat = (FieldFormat)Convert.ToByte(row[ColumnIndexes.FieldFormat]),
                        Caption = row[ColumnIndexes.Caption] as string,
                        Mandatory = Flag(row, ColumnIndexes.Mandatory) || Flag(row, ColumnIndexes.SysMandatory),
                        NotEditable = Flag(row, ColumnIndexes.ReadOnly) || Flag(row, ColumnIndexes.SysReadOnly),
                        Hidden = Flag(row, ColumnIndexes.Hidden),
                        LockedAfterEntry = Flag(row, ColumnIndexes.LockedAfterEntry),
                        Minimum = row.IsNull(ColumnIndexes.Minimum) ? (decimal?)null : Convert.ToDecimal(row[ColumnIndexes.Minimum]),
                        Maximum = row.IsNull(ColumnIndexes.Maximum) ? (decimal?)null : Convert.ToDecimal(row[ColumnIndexes.Maximum]),
                        DuplicateCheck = row.IsNull(ColumnIndexes.DuplicateCheck) ? (byte)0 : Convert.ToByte(row[ColumnIndexes.DuplicateCheck]),
                        MultiSelect = Flag(row, ColumnIndexes.Multiple),
                        AssociatedEntity = row[ColumnIndexes.AssociatedEntity] as string,
                        Calculation = row.IsNull(ColumnIndexes.Calculation) ? 0 : Convert.ToInt32(row[ColumnIndexes.Calculation])
                    };
                    // The stored value starts empty and is filled by this row and any later rows
                    // of the field.
                    field = new FieldState(metadata, new FieldValue(), isNew);
                    byField.Add(name, field);
                    fields.Add(field);
                }

                // A row without the HasValues flag describes the field only, so no value is read
                // from it.
                if (!Flag(row, ColumnIndexes.HasValues))
                {
                    continue;
                }

                switch (field.Metadata.FieldFormat)
                {
                    case FieldFormat.Code:
                        // Each code row adds one chosen code with its description, so a
                        // multi-select field collects one code per row; the shared code detail is
                        // added only when present.
                        if (!row.IsNull(ColumnIndexes.UDFCode))
                        {
                            var code = (Guid)row[ColumnIndexes.UDFCode];
                            field.Stored.CodeValues.Add(new KeyValuePair<Guid, string>(code, row[ColumnIndexes.UDFDescription] as string ?? string.Empty));
                            if (!row.IsNull(ColumnIndexes.SharedCodeDetail))
                            {
                                field.Stored.SharedCodeValues.Add(new KeyValuePair<Guid, Guid>(code, (Guid)row[ColumnIndexes.SharedCodeDetail]));
                            }
                        }

                        break;
                    case FieldFormat.Text:
                        // For text, number and date fields a later row overwrites an earlier one,
                        // so the last row of the field wins.
                        field.Stored.TextValue = row[ColumnIndexes.UDFText] as string;
                        break;
                    case FieldFormat.Number:
                        field.Stored.NumericValue = row.IsNull(ColumnIndexes.UDFNumber) ? (decimal?)null : Convert.ToDecimal(row[ColumnIndexes.UDFNumber]);
                        break;
                    case FieldFormat.Date:
                        field.Stored.DateValue = row.IsNull(ColumnIndexes.UDFDate) ? (DateTime?)null : Convert.ToDateTime(row[ColumnIndexes.UDFDate]);
                        break;
                }
            }

            // Current is pointed back at Stored and InvalidValue cleared, so each field starts
            // unchanged.
            fields.ForEach(x => x.Reset());
            return fields;
        }

        /// <summary>
        /// A database null reads as false; other values go through Convert.ToBoolean, so a bit or a
        /// "True"/"False" string both work.
        /// </summary>
        private static bool Flag(DataRow row, int column) => !row.IsNull(column) && Convert.ToBoolean(row[column]);

        /// <summary>
        /// Combines the field's state into the metadata bits Get sends: a hidden, mandatory text
        /// field with a conversion failure gets MetadataViolation, Hidden, Mandatory and
        /// TextFormat, and the combined value is cast to short.
        /// </summary>
        private static short MetadataFlags(FieldState field, bool violated)
        {
            var flags = (ConfigurableFieldsMetadata)0;
            if (violated)
            {
                flags |= ConfigurableFieldsMetadata.MetadataViolation;
            }

            if (field.Metadata.Hidden)
            {
                flags |= ConfigurableFieldsMetadata.Hidden;
            }

            // Uses Locked rather than NotEditable, so a locked-after-entry field with a stored
            // value on an existing entity is reported as ReadOnly.
            if (field.Locked)
            {
                flags |= ConfigurableFieldsMetadata.ReadOnly;
            }

            if (field.Metadata.Mandatory)
            {
                flags |= ConfigurableFieldsMetadata.Mandatory;
            }

            if (field.Metadata.MultiSelect)
            {
                flags |= ConfigurableFieldsMetadata.MultiSelect;
            }

            switch (field.Metadata.FieldFormat)
            {
                case FieldFormat.Code:
                    flags |= ConfigurableFieldsMetadata.CodeFormat;
                    break;
                case FieldFormat.Text:
                    flags |= ConfigurableFieldsMetadata.TextFormat;
                    break;
                case FieldFormat.Number:
                    flags |= ConfigurableFieldsMetadata.NumberFormat;
                    break;
                case FieldFormat.Date:
                    flags |= ConfigurableFieldsMetadata.DateFormat;
                    break;
            }

            return (short)flags;
        }

        /// <summary>
        /// Applies the &lt;default&gt; values (to empty fields of a new entity) and the
        /// &lt;data&gt; changes of a delta. A field is found by its name with or without the entity
        /// prefix; a change to a field that is not accessible is ignored.
        /// </summary>
        private void ApplyDelta(List<FieldState> fields, string clientSideDelta)
        {
            // Cleared first so a blank or delta-less input leaves no fields listed from an earlier
            // call.
            ClientSideImpacts = string.Empty;
            if (string.IsNullOrWhiteSpace(clientSideDelta))
            {
                return;
            }

            // A malformed delta makes XElement.Parse throw; a well-formed one may be the delta
            // element itself or hold one deeper down.
            var root = XElement.Parse(clientSideDelta);
            var delta = root.Name.LocalName == "delta" ? root : root.Descendants("delta").FirstOrDefault();
            if (delta == null)
            {
                return;
            }

            // Matches by the field name first and the item name second, both case-insensitively; a
            // field not in the loaded list gives null, and its change is dropped.
            FieldState Find(string id) =>
                fields.FirstOrDefault(x => string.Equals(x.Metadata.Field, id, StringComparison.OrdinalIgnoreCase))
                ?? fields.FirstOrDefault(x => string.Equals(x.Metadata.Item, id, StringComparison.OrdinalIgnoreCase));

            // Grouping gathers all elements sent for one field, so a multi-select field's several
            // elements reach Assign together; the id attribute is read as "id" or "Id".
            IEnumerable<IGrouping<FieldState, XElement>> Changes(string section) =>
                (delta.Element(section)?.Element("fields")?.Elements("field") ?? Enumerable.Empty<XElement>())
                    .Select(x => new { Field = Find((string)x.Attribute("id") ?? (string)x.Attribute("Id")), Element = x })
                    .Where(x => x.Field != null)
                    .GroupBy(x => x.Field, x => x.Element);

            // Defaults are applied only to a new entity and only to fields still empty. Stored is
            // then set to the same object as Current, so a default does not count as a change: it
            // is not listed in ClientSideImpacts and cannot raise Noteditable.
            if (IsNew)
            {
                foreach (var change in Changes("default").Where(x => x.Key.Current.IsEmpty))
                {
                    change.Key.Assign(change, Culture, DbCulture);
                    change.Key.Stored = change.Key.Current;
                }
            }

            // User changes run after the defaults, so a field sent in both sections ends with the
            // user's value.
            foreach (var change in Changes("data"))
            {
                change.Key.Assign(change, Culture, DbCulture);
            }

            // Lists the field names whose value now differs from the stored one, for example
            // "Text1,Number2".
            ClientSideImpacts = string.Join(",", fields.Where(x => x.Changed).Select(x => x.Metadata.Field));
        }

        /// <summary>
        /// Expense and BillingOffice entities carry their billing office id in AdditionalId; every
        /// other entity, or a value that is not a GUID, gives Guid.Empty.
        /// </summary>
        private Guid BillingOfficeId() =>
            (Entity == UDFEntity.Expense || Entity == UDFEntity.BillingOffice) && Guid.TryParse(AdditionalId, out var value) ? value : Guid.Empty;

        /// <summary>
        /// Drops the violations the Ignore flags cover.
        /// </summary>
        private List<XElement> Filter(IEnumerable<XElement> violations)
        {
            // IgnoreMetadataErrors drops every Error and IgnoreMetadataWarnings every Warning;
            // with both set the list is empty.
            return violations
                .Where(x => !(IgnoreMetadataErrors && x.Attribute("severity").Value == ViolationError)
                            && !(IgnoreMetadataWarnings && x.Attribute("severity").Value == ViolationWarning))
                .ToList();
        }

        /// <summary>
        /// The entity's fields with their stored values: from the preloaded structure when there is
        /// one, else from the metadata and value tables.
        /// </summary>
        private List<FieldState> LoadFields()
        {
            // The preload path reads no cache and no database, and ExpireCache has no effect
            // there.
            if (_preload != null)
            {
                return FromPreload(_preload, IsNew);
            }

            // AdditionalId doubles as the request type for the metadata lookup.
            var args = new UDFMetadataArgs
            {
                ResourceId = ResourceId,
                Entity = Entity,
                Language = Language,
                Itd = ITD,
                RequestType = AdditionalId,
                BillingOfficeId = BillingOfficeId()
            };
            // The cache entry for these exact arguments is dropped, so the next read goes to the
            // repository.
            if (ExpireCache)
            {
                UDFMetadataRepository.Expire(args);
            }

            var metadata = new UDFMetadataCollection(_metadataRepository).GetMetadata(args);
            var initializer = new UDFDataAccessInitializer
            {
                Entity = Entity,
                EntityId = EntityId,
                IsNew = IsNew,
                CopyFromEntityId = CopyFromEntityId,
                TemplateId = TemplateId,
                ResourceId = ResourceId,
                AdditionalId = AdditionalId
            };
            // When FieldsRepository.SourceId gives Guid.Empty for these settings, no values are
            // read and every field starts empty. Otherwise the values come back keyed by EntityId,
            // and a missing entry also leaves every field empty.
            var stored = FieldsRepository.SourceId(initializer) == Guid.Empty
                ? new FieldValueCollection()
                : _fieldsRepository.GetValues(new[] { initializer }).TryGetValue(EntityId, out var values) ? values : new FieldValueCollection();

            // Stored values are matched to fields by Item, and the metadata order is kept.
            return metadata
                .Select(x => new FieldState(x, stored.TryGetValue(x.Item ?? string.Empty, out var value) ? value : new FieldValue(), IsNew))
                .ToList();
        }

        /// <summary>
        /// Writes every field but the calculated ones through UDF_SaveAll (UDF_SaveAllForTemplate
        /// for a template); an emptied field is written with delete="1", an emptied code field
        /// with the all-zero code.
        /// </summary>
        private void Save(List<FieldState> fields)
        {
            // Checked before the XML is built or a connection opened, so a new entity needs its id
            // before its values can be saved.
            if (EntityId == Guid.Empty)
            {
                throw new InvalidOperationException("EntityId is required to save configurable fields.");
            }

            var xml = SaveXml(fields);
            using (var connection = ConnectionFactory.GetConnection())
            {
                // The whole entity goes to one stored procedure call, recorded as updated by
                // ResourceId.
                connection.Execute(
                    IsTemplate ? "UDF_SaveAllForTemplate" : "UDF_SaveAll",
                    new { EntityAbb = EntityAbbreviation(connection, Entity), UpdatedBy = ResourceId, STRXML = xml.ToString(SaveOptions.DisableFormatting) },
                    commandType: CommandType.StoredProcedure);
            }

            // Recalculation runs after the save on its own connection; a failure there raises
            // UDFCalculationException after the values have already been written.
            if (UpdateCalculatedUDFOnSave)
            {
                var billingOfficeId = BillingOfficeId();
                UpdateCalculatedUDF(Entity, EntityId, billingOfficeId == Guid.Empty ? (Guid?)null : billingOfficeId);
            }
        }

        private XElement SaveXml(IEnumerable<FieldState> fields)
        {
            var codes = new XElement("codes");
            var texts = new XElement("texts");
            var numbers = new XElement("numbers");
            var dates = new XElement("dates");
            // Calculated fields are left out, so the values computed for them are not overwritten
            // by Save.
            foreach (var field in fields.Where(x => x.Metadata.Calculation <= 0))
            {
                var item = new XAttribute("itemname", field.Metadata.Item);
                var value = field.Current;
                switch (field.Metadata.FieldFormat)
                {
                    case FieldFormat.Code:
                        // Chosen codes are taken once each, skipping Guid.Empty; with none chosen,
                        // one element carrying Guid.Empty is still written, so the field always
                        // appears in the codes list.
                        var chosen = value.CodeValues.Where(x => x.Key != Guid.Empty).Select(x => x.Key).Distinct().ToList();
                        if (!chosen.Any())
                        {
                            chosen.Add(Guid.Empty);
                        }

                        codes.Add(chosen.Select(x => new XElement("code", item, new XAttribute("codeid", x.ToString("D")))));
                        break;
                    case FieldFormat.Text:
                        // Empty or null text becomes a delete="1" element instead of an empty
                        // value.
                        texts.Add(SaveElement("text", item, string.IsNullOrEmpty(value.TextValue) ? null : value.TextValue));
                        break;
                    case FieldFormat.Number:
                        // Numbers are written in the invariant culture, for example 1234.5 becomes
                        // "1234.5", whatever the client typed.
                        numbers.Add(SaveElement("number", item, value.NumericValue?.ToString(CultureInfo.InvariantCulture)));
                        break;
                    case FieldFormat.Date:
                        // Dates use a fixed, culture-free year-month-day pattern with a time part,
                        // so the procedure reads them the same way for every client.
                        dates.Add(SaveElement("date", item, value.DateValue?.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)));
                        break;
                }
            }

            // One element per entity holds the four lists; additionalid is added only when
            // AdditionalId parses to a non-empty GUID.
            return new XElement(
                "root",
                new XElement(
                    "element",
                    new XAttribute("elementid", EntityId.ToString("D")),
                    Guid.TryParse(AdditionalId, out var additionalId) && additionalId != Guid.Empty ? new XAttribute("additionalid", additionalId.ToString("D")) : null,
                    codes,
                    texts,
                    numbers,
                    dates));
        }

        private static XElement SaveElement(string name, XAttribute item, string value)
        {
            // A null value means delete with no value attribute; any other value is written with
            // delete="0".
            return value == null
                ? new XElement(name, item, new XAttribute("delete", "1"))
                : new XElement(name, item, new XAttribute("value", value), new XAttribute("delete", "0"));
        }

        private XElement ToXml(List<FieldState> fields)
        {
            // Read once so every field in this output is formatted in the same culture.
            var culture = Culture;
            // Only conversion failures mark a field with MetadataViolation here; mandatory, bounds
            // and duplicate problems are reported only through Set and Validate.
            var violated = new HashSet<string>(
                fields.Where(x => x.InvalidValue != null).Select(x => x.Metadata.Field),
                StringComparer.OrdinalIgnoreCase);
            return new XElement(
                "udf",
                new XAttribute("entity", Entity.ToString()),
                new XAttribute("entityId", EntityId.ToString("D")),
                new XAttribute("isNew", IsNew ? "1" : "0"),
                new XElement(
                    "fields",
                    fields
                        .Where(x => ForceFullSerialization || !x.Metadata.Hidden)
                        .Where(x => !OnlyMetadataMandatory || x.Metadata.Mandatory)
                        .Select(x => new XElement(
                            "field",
                            new XAttribute("Id", x.Metadata.Field),
                            new XAttribute("item", x.Metadata.Item ?? string.Empty),
                            new XAttribute("caption", x.Metadata.Caption ?? string.Empty),
                            new XAttribute("format", (byte)x.Metadata.FieldFormat),
                            new XAttribute("metadata", MetadataFlags(x, violated.Contains(x.Metadata.Field))),
                            x.Changed ? new XAttribute("changed", "1") : null,
                            x.ToXmlContent(culture)))));
        }

        /// <summary>
        /// Violations of the current values: a value in the wrong format, a change to a field that
        /// cannot be changed, an empty mandatory field, a value out of bounds, a duplicate.
        /// </summary>
        private IEnumerable<XElement> Violations(IEnumerable<FieldState> fields)
        {
            // The caption is kept on each violation so ConvertMetadataViolationsToBrokenRules can
            // name the field by its caption.
            XElement Violation(FieldState field, string type, string severity = ViolationError) =>
                new XElement(
                    "violation",
                    new XAttribute("id", field.Metadata.Field),
                    new XAttribute("type", type),
                    new XAttribute("severity", severity),
                    new XAttribute("fieldformat", (byte)field.Metadata.FieldFormat),
                    new XAttribute("caption", field.Metadata.Caption ?? string.Empty));

            foreach (var field in fields)
            {
                var metadata = field.Metadata;
                var value = field.Current;
                // A value that did not convert is reported once, and the field's other checks are
                // skipped because its Current still holds the previous value.
                if (field.InvalidValue != null)
                {
                    yield return Violation(field, "Invalidformat");
                    continue;
                }

                // A changed field that is locked is reported, and its other checks still run.
                if (field.Changed && field.Locked)
                {
                    yield return Violation(field, "Noteditable");
                }

                // An empty field can only raise Mandatory, and not when it is hidden or
                // calculated; bounds and duplicate checks are skipped for it.
                if (value.IsEmpty)
                {
                    if (metadata.Mandatory && !metadata.Hidden && metadata.Calculation <= 0)
                    {
                        yield return Violation(field, "Mandatory");
                    }

                    continue;
                }

                // For example, a text field with Minimum 3 and the value "ab" (length 2) is
                // reported here.
                if (field.OutOfBounds())
                {
                    yield return Violation(field, "BoundsCheck");
                }

                // Only changed text and number fields with a duplicate check are looked up, so an
                // unchanged stored value is never re-checked against other records.
                if (metadata.DuplicateCheck != 0 && field.Changed && (metadata.FieldFormat == FieldFormat.Text || metadata.FieldFormat == FieldFormat.Number))
                {
                    // A stored 1 gives a Warning and any other nonzero byte an Error; the lookup
                    // goes by Item, the name the value tables key on.
                    var check = metadata.DuplicateCheck == (byte)UDFDuplicateCheck.Warning ? UDFDuplicateCheck.Warning : UDFDuplicateCheck.Error;
                    var found = metadata.FieldFormat == FieldFormat.Text
                        ? ValidateMetadataDuplicateCheck(check, metadata.Item, value.TextValue)
                        : ValidateMetadataDuplicateCheck(check, metadata.Item, value.NumericValue.Value);
                    if (found != 0)
                    {
                        yield return Violation(field, "Duplicate", check == UDFDuplicateCheck.Warning ? ViolationWarning : ViolationError);
                    }
                }
            }
        }

        #endregion

        /// <summary>
        /// One field while a request is handled: its metadata, the value stored, the value after
        /// the delta, and the raw text of a value that did not convert.
        /// </summary>
        private sealed class FieldState
        {
            /// <summary>
            /// Read by Locked: locking after entry applies only to existing entities.
            /// </summary>
            private readonly bool _isNew;

            public FieldState(UDFMetadata metadata, FieldValue stored, bool isNew)
            {
                Metadata = metadata;
                Stored = stored;
                // Current starts as the very same object as Stored, so SameValue's reference check
                // makes an untouched field unchanged without comparing values.
                Current = stored;
                _isNew = isNew;
            }

            /// <summary>
            /// Recomputed on each read, so it follows both Assign and the default step that sets
            /// Stored.
            /// </summary>
            public bool Changed => !SameValue(Stored, Current);

            public FieldValue Current { get; private set; }

            /// <summary>
            /// Set by Assign when a code id is not a GUID or a number or date does not parse; Reset
            /// and the next Assign clear it.
            /// </summary>
            public string InvalidValue { get; private set; }

            /// <summary>
            /// Not editable, or locked after entry on an existing entity whose value is stored.
            /// </summary>
            public bool Locked => Metadata.NotEditable || (Metadata.LockedAfterEntry && !_isNew && !Stored.IsEmpty);

            public UDFMetadata Metadata { get; }

            public FieldValue Stored { get; set; }

            /// <summary>
            /// Converts the changes sent for this field into its current value: a code field takes
            /// each element's key (or its value when there is no key) as a code id, keeping the
            /// last one unless the field is multi-select; other fields take the last element's
            /// value, a number or date read in the client's culture and then in the database's.
            /// An empty value empties the field.
            /// </summary>
            public void Assign(IEnumerable<XElement> changes, CultureInfo culture, CultureInfo fallback)
            {
                // The changes are listed once, and a fresh FieldValue is built, so Current is
                // replaced rather than changed and Stored keeps the loaded value.
                var elements = changes.ToList();
                var value = new FieldValue();
                InvalidValue = null;
                if (Metadata.FieldFormat == FieldFormat.Code)
                {
                    foreach (var element in elements)
                    {
                        // The key attribute is the code id when present, otherwise the value
                        // attribute or, failing that, the element's text.
                        var key = (string)element.Attribute("key");
                        var text = (string)element.Attribute("value") ?? element.Value;
                        var id = string.IsNullOrEmpty(key) ? text : key;
                        if (string.IsNullOrEmpty(id))
                        {
                            continue;
                        }

                        // The bad id is remembered and the loop goes on; because InvalidValue is
                        // then set, Current is not replaced at the end.
                        if (!Guid.TryParse(id, out var code))
                        {
                            InvalidValue = id;
                            continue;
                        }

                        // Guid.Empty and codes already taken are passed over, so sending a code
                        // twice keeps it once.
                        if (code == Guid.Empty || value.CodeValues.Any(x => x.Key == code))
                        {
                            continue;
                        }

                        // When both a key and a text are sent, the text becomes the description;
                        // otherwise the description of the same code in Stored is used, or an
                        // empty string for a code not stored before.
                        var description = !string.IsNullOrEmpty(key) && !string.IsNullOrEmpty(text)
                            ? text
                            : Stored.CodeValues.FirstOrDefault(x => x.Key == code).Value ?? string.Empty;
                        // A single-select field is cleared before each add, so for elements A then
                        // B only B remains.
                        if (!Metadata.MultiSelect)
                        {
                            value.CodeValues.Clear();
                        }

                        value.CodeValues.Add(new KeyValuePair<Guid, string>(code, description));
                    }

                    // Shared code details are kept only for codes that are still chosen, and only
                    // as they were stored.
                    foreach (var shared in Stored.SharedCodeValues.Where(x => value.CodeValues.Any(y => y.Key == x.Key)))
                    {
                        value.SharedCodeValues.Add(shared);
                    }
                }
                else
                {
                    // For non-code fields only the last element sent counts.
                    var last = elements.LastOrDefault();
                    var text = last == null ? null : (string)last.Attribute("value") ?? last.Value;
                    // Empty text leaves the new value empty, which clears the field.
                    if (!string.IsNullOrEmpty(text))
                    {
                        switch (Metadata.FieldFormat)
                        {
                            case FieldFormat.Number:
                                // Tried in the client's culture first and en-US second; with de-DE
                                // as the client culture "1.234,5" reads as 1234.5, and text
                                // neither culture accepts becomes InvalidValue.
                                if (decimal.TryParse(text, NumberStyles.Number, culture, out var number)
                                    || decimal.TryParse(text, NumberStyles.Number, fallback, out number))
                                {
                                    value.NumericValue = number;
                                }
                                else
                                {
                                    InvalidValue = text;
                                }

                                break;
                            case FieldFormat.Date:
                                // Dates follow the same order, with no style flags, so both
                                // cultures' usual date forms are accepted.
                                if (DateTime.TryParse(text, culture, DateTimeStyles.None, out var date)
                                    || DateTime.TryParse(text, fallback, DateTimeStyles.None, out date))
                                {
                                    value.DateValue = date;
                                }
                                else
                                {
                                    InvalidValue = text;
                                }

                                break;
                            default:
                                value.TextValue = text;
                                break;
                        }
                    }
                }

                // A value that did not convert leaves the field as it was.
                if (InvalidValue == null)
                {
                    // The field is replaced only when every part of the change converted.
                    Current = value;
                }
            }

            /// <summary>
            /// Text length outside Minimum..Maximum for a text field, a number outside them for a
            /// number field; a limit of 0 (or none) is no limit, and a number field is checked only
            /// when one of its limits is set.
            /// </summary>
            public bool OutOfBounds()
            {
                // A missing limit reads as 0, and 0 counts as no limit.
                var minimum = Metadata.Minimum ?? 0;
                var maximum = Metadata.Maximum ?? 0;
                switch (Metadata.FieldFormat)
                {
                    case FieldFormat.Text:
                        // An empty text has length 0, so with Minimum 2 a null text would be too
                        // short; Violations, though, stops before this check for an empty field.
                        var length = Current.TextValue?.Length ?? 0;
                        return (minimum > 0 && length < minimum) || (maximum > 0 && length > maximum);
                    case FieldFormat.Number:
                        var number = Current.NumericValue ?? 0;
                        // With no limit set, no number is out of range. With Minimum 5 and no
                        // Maximum, 3 is out and 1000 is not. With Minimum 0 and Maximum 100, 150
                        // is out and so is -1, since the lower bound of 0 is checked once a
                        // maximum is set.
                        return (minimum != 0 || maximum != 0) && (number < minimum || (maximum != 0 && number > maximum));
                    default:
                        return false;
                }
            }

            public void Reset()
            {
                // Drops both the applied change and any conversion failure, leaving Current as the
                // same object as Stored.
                Current = Stored;
                InvalidValue = null;
            }

            /// <summary>
            /// The value as element content: code fields one value element per code (key and
            /// shared code detail as attributes, description as text); numbers and dates written in
            /// the given culture, a date at midnight as a short date.
            /// </summary>
            public object ToXmlContent(CultureInfo culture)
            {
                var value = Current;
                switch (Metadata.FieldFormat)
                {
                    case FieldFormat.Code:
                        // One value element per chosen code, skipping Guid.Empty; sharedCodeDetail
                        // is an empty string when the code has none.
                        return value.CodeValues
                            .Where(x => x.Key != Guid.Empty)
                            .Select(x => new XElement(
                                "value",
                                new XAttribute("key", x.Key.ToString("D")),
                                new XAttribute("sharedCodeDetail", value.SharedCodeValues.Where(y => y.Key == x.Key).Select(y => y.Value.ToString("D")).FirstOrDefault() ?? string.Empty),
                                x.Value ?? string.Empty))
                            .ToList();
                    case FieldFormat.Number:
                        // G29 drops trailing zeros, so 1234.500 is written as "1234.5" with the
                        // culture's decimal separator.
                        return value.NumericValue?.ToString("G29", culture) ?? string.Empty;
                    case FieldFormat.Date:
                        if (!value.DateValue.HasValue)
                        {
                            return string.Empty;
                        }

                        // A date at midnight is written as a short date only; any other time uses
                        // the general short date and short time form.
                        return value.DateValue.Value.TimeOfDay == TimeSpan.Zero
                            ? value.DateValue.Value.ToString(culture.DateTimeFormat.ShortDatePattern, culture)
                            : value.DateValue.Value.ToString("g", culture);
                    default:
                        return value.TextValue ?? string.Empty;
                }
            }

            /// <summary>
            /// Compares chosen code keys in order, so the same codes sent in another order count as
            /// a change. Null and empty text are equal, while descriptions and shared code details
            /// are not compared.
            /// </summary>
            private static bool SameValue(FieldValue left, FieldValue right)
            {
                if (ReferenceEquals(left, right))
                {
                    return true;
                }

                return left.CodeValues.Where(x => x.Key != Guid.Empty).Select(x => x.Key)
                           .SequenceEqual(right.CodeValues.Where(x => x.Key != Guid.Empty).Select(x => x.Key))
                       && string.Equals(left.TextValue ?? string.Empty, right.TextValue ?? string.Empty, StringComparison.Ordinal)
                       && left.NumericValue == right.NumericValue
                       && left.DateValue == right.DateValue;
            }
        }
    }
}
