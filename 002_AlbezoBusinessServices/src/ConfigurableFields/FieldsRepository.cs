/*
 * Loads configurable field data from SQL Server through Dapper. GetFieldStructure reads one
 * entity's field layout into a DataTable and then opens its columns for writing. GetValues reads
 * stored values for many entities in one pass: SourceId first maps each initializer to the entity
 * whose values it starts from, and Read then runs ValuesQuery for the distinct non-empty source
 * ids in batches of BatchSize. Read folds the four result sets into one FieldValueCollection per
 * entity, and the private row classes receive those result sets by column name. Each public call
 * opens and disposes its own connection from ConnectionFactory.
 */
namespace Albezo.BusinessServices.ConfigurableFields
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;
    using Albezo.BusinessServices.ConfigurableFields.DataController;
    using Albezo.CommonServices;
    using Albezo.CommonServices.Framework;
    using Dapper;

    /// <summary>
    /// SQL Server side of Fields: the field structure of an entity (one row per field in use, in
    /// the column order ColumnIndexes names) and the stored values of many entities at once.
    /// </summary>
    public class FieldsRepository : IFieldsRespository
    {
        /// <summary>
        /// Column positions follow ColumnIndexes; the positions it leaves out carry the remaining
        /// field settings. The value columns (HasValues to UDFDate, SharedCodeDetail) come back
        /// empty for Fields to fill. Fields are ordered by their section and place in the Edit
        /// layout.
        /// </summary>
        private const string StructureQuery = @"
        SELECT ISNULL(us.SectionName, N'') SectionName,
           us.SectionId,
           uis.ContentTabSectId ContentTabSectionId,
           ISNULL(us.SectionOrder, 0) SectionOrder,
           ISNULL(us.SectionName, N'') GroupName,
           us.SectionId GroupId,
           ISNULL(us.SectionName, N'') GroupHeader,
           CAST(CASE WHEN us.SectionId IS NULL THEN 0 ELSE 1 END AS BIT) GroupHeaderShow,
           CAST(1 AS INT) GroupHeaderLines,
           CAST(1 AS INT) DisplayableColumns,
           cm.Field,
           CAST(ISNULL(cm.SystemMandatory, 0) AS BIT) SysMandatory,
           CAST(0 AS BIT) SysReadOnly,
           CAST(CASE WHEN cm.Mandatory = 0x1 OR td.Mandatory = 0x1 THEN 1 ELSE 0 END AS BIT) Mandatory,
           CAST(ISNULL(cm.NotEditable, 0) AS BIT) [ReadOnly],
           CAST(ISNULL(cm.[Hidden], 0) AS BIT) [Hidden],
           CAST(ISNULL(cm.LockedAfterEntry, 0) AS BIT) LockedAfterEntry,
           CAST(cm.Minimum AS DECIMAL(28, 4)) Minimum,
           CAST(cm.Maximum AS DECIMAL(28, 4)) Maximum,
           CAST(ISNULL(cm.DuplicateCheck, 0) AS TINYINT) DuplicateCheck,
           td.Item,
           CAST(cm.FieldFormat AS TINYINT) FieldFormat,
           dbo.F_GetCaption(N'E', td.TitleDefinitionType, td.Item, 0x0) Caption,
           CAST(ISNULL(td.MultiSelect, 0) AS BIT) Multiple,
           CAST(CASE WHEN td.AssociatedEntity IS NULL THEN 0 ELSE 1 END AS BIT) EntityBased,
           td.AssociatedEntity,
           CAST(NULL AS NVARCHAR(255)) LinkUrl,
           CAST(1 AS INT) DisplayableRows,
           CAST(0 AS BIT) [Trigger],
           CAST(CASE WHEN EXISTS (SELECT 1 FROM UdfConditionFieldFormula f WITH (NOLOCK) WHERE f.Entity = cm.Entity AND f.Field = cm.Field) THEN 1 ELSE 0 END AS BIT) [Target],
           CAST(1 AS INT) DisplayColumn,
           CAST(ISNULL(td.Calculation, 0) AS INT) Calculation,
           CAST(0 AS BIT) SurveyList,
           CAST(0 AS BIT) HasValues,
           CAST(NULL AS UNIQUEIDENTIFIER) UDFCode,
           CAST(NULL AS NVARCHAR(255)) UDFDescription,
           CAST(NULL AS NVARCHAR(MAX)) UDFText,
           CAST(NULL AS DECIMAL(28, 4)) UDFNumber,
           CAST(NULL AS DATETIME) UDFDate,
           ISNULL(ul.SectionItemOrder, 0) SectionItemOrder,
           td.Formula,
           CAST(ISNULL(td.CalculateFrequency, 0) AS INT) CalculateFrequency,
           td.DefaultValues,
           td.TitleDefinitionType,
           cm.SystemMaximum,
           cm.TableName,
           CAST(ISNULL(td.UDFHistoryTracking, 0) AS BIT) HistoryTracking,
           CAST(CASE WHEN EXISTS (SELECT 1 FROM UdfConditionFieldFormula f WITH (NOLOCK) WHERE f.Entity = cm.Entity AND f.Field = cm.Field AND f.ConditionalType = 0) THEN 1 ELSE 0 END AS BIT) ConditionalValueImpact,
           CAST(CASE WHEN EXISTS (SELECT 1 FROM UdfConditionFieldFormula f WITH (NOLOCK) WHERE f.Entity = cm.Entity AND f.Field = cm.Field AND f.ConditionalType = 1) THEN 1 ELSE 0 END AS BIT) ConditionalPropertyImpact,
           CAST(0 AS BIT) ClientImpact,
           CAST(0 AS BIT) HideGroup,
           cm.Entity,
           CAST(0 AS TINYINT) DisplayMode,
           CAST(1 AS BIT) IsValidValue,
           cm.ColumnName,
           CAST(NULL AS UNIQUEIDENTIFIER) SharedCodeDetail
        FROM CPMetadata cm WITH (NOLOCK)
         INNER JOIN TitleDefinition td WITH (NOLOCK) ON td.Item = cm.Entity + cm.Field
                                                    AND td.TitleDefinitionType IN (cm.Entity + 'Code', cm.Entity + 'Text')
         LEFT OUTER JOIN UDFLayout ul WITH (NOLOCK) ON ul.Entity = cm.Entity
                                                   AND ul.Field = cm.Field
                                                   AND ul.UDFUIFormatId IN (SELECT uf.UDFUIFormatId FROM UDFUIFormat uf WITH (NOLOCK) WHERE uf.UIFormatName = 'Edit')
         LEFT OUTER JOIN UDFSection us WITH (NOLOCK) ON us.SectionId = ul.SectionId
         LEFT OUTER JOIN UDFUISection uis WITH (NOLOCK) ON uis.UDFUISectionId = us.UDFUISectionId
        WHERE cm.Entity = @Entity
          AND td.UnUsed = 0x0
        ORDER BY ISNULL(us.SectionOrder, 0), ISNULL(ul.SectionItemOrder, 0), cm.Field;";

        /// <summary>
        /// Stored values of the listed entities: codes with their descriptions (in the order they
        /// were stored), texts, numbers and dates.
        /// </summary>
        private const string ValuesQuery = @"
        SELECT u.EntityId, u.ItemName, u.UDFCode, ISNULL(cd.[Description], N'') [Description]
        FROM UDFCode u WITH (NOLOCK)
         LEFT OUTER JOIN CodeDetail cd WITH (NOLOCK) ON cd.CodeDetail = u.UDFCode
        WHERE u.EntityId IN @EntityIds
        ORDER BY u.EntityId, u.ItemName, u.UpdatedOn;
        SELECT u.EntityId, u.ItemName, u.UDFText FROM UDFText u WITH (NOLOCK) WHERE u.EntityId IN @EntityIds;
        SELECT u.EntityId, u.ItemName, u.UDFNumber FROM UDFNumber u WITH (NOLOCK) WHERE u.EntityId IN @EntityIds;
        SELECT u.EntityId, u.ItemName, u.UDFDate FROM UDFDate u WITH (NOLOCK) WHERE u.EntityId IN @EntityIds;";

        /// <summary>
        /// SQL Server takes at most 2,100 parameters in one command; ids are sent in batches of
        /// this size.
        /// </summary>
        private const int BatchSize = 1000;

        /// <summary>
        /// Returns a table named after the entity with one row per field that StructureQuery
        /// returns, in section and layout order. The billingOfficeId argument is not used in the
        /// query.
        /// </summary>
        public DataTable GetFieldStructure(UDFEntity entity, Guid billingOfficeId)
        {
            // The billing office narrows the fields through the metadata (UDFMetadataArgs), which
            // Fields applies to this structure; the structure itself is the entity's.
            var table = new DataTable(entity.ToString());
            // Only @Entity is bound, so the same structure comes back for every caller of the same
            // entity, whatever the billing office.
            using (var connection = ConnectionFactory.GetConnection())
            using (var reader = connection.ExecuteReader(StructureQuery, new { Entity = entity.ToString() }))
            {
                // DataTable.Load builds the columns from the reader's schema, using the aliases in
                // StructureQuery. Adding, removing or reordering a SELECT column therefore shifts
                // the positions that ColumnIndexes relies on.
                table.Load(reader);
            }

            // Fields writes the value columns and inserts rows for multiple choices.
            foreach (DataColumn column in table.Columns)
            {
                // Load can mark columns read-only from the reader's schema, and writing into such
                // a column would throw. Clearing the flag on every column lets the caller fill the
                // value columns that come back as NULL.
                column.ReadOnly = false;
                // Many columns are non-nullable in the query (ISNULL or CAST constants). Allowing
                // DBNull lets the caller insert extra rows for multiple choices without filling
                // every column.
                column.AllowDBNull = true;
            }

            return table;
        }

        /// <summary>
        /// One collection per initializer's entity id, keyed by item name ("TaskText1"). A new
        /// entity reads the values of the entity it is copied from, else of its template, else
        /// none.
        /// </summary>
        public Dictionary<Guid, FieldValueCollection> GetValues(IReadOnlyCollection<UDFDataAccessInitializer> initializers)
        {
            // The null check comes before any grouping or connection work, so a null argument
            // never opens a connection.
            if (initializers == null)
            {
                throw new ArgumentNullException(nameof(initializers));
            }

            // Grouping by EntityId keeps only the first initializer for each id, so repeated ids
            // cannot make ToDictionary throw a duplicate-key error. For example, two initializers
            // for the same id, the first existing and the second new, resolve through the first
            // one only.
            var sources = initializers
                .GroupBy(x => x.EntityId)
                .Select(x => x.First())
                .ToDictionary(x => x.EntityId, SourceId);
            // SourceId gives Guid.Empty for a new entity with neither a copy source nor a
            // template, and those are not queried. Distinct makes two new entities copied from the
            // same source read that source once.
            var stored = Read(sources.Values.Where(x => x != Guid.Empty).Distinct().ToList());

            // Every distinct initializer id gets an entry, and one whose source has no stored rows
            // gets a fresh empty collection. Entities that share a source receive the same
            // FieldValueCollection instance taken from stored.
            return sources.ToDictionary(
                x => x.Key,
                x => stored.TryGetValue(x.Value, out var values) ? values : new FieldValueCollection());
        }

        /// <summary>
        /// The entity whose stored values an initializer starts from.
        /// </summary>
        internal static Guid SourceId(UDFDataAccessInitializer initializer)
        {
            // An existing entity always reads its own stored values, whatever its copy or template
            // ids hold.
            if (!initializer.IsNew)
            {
                return initializer.EntityId;
            }

            // A copy source takes precedence over the template. When both are Guid.Empty the
            // result is Guid.Empty, which GetValues filters out before reading.
            return initializer.CopyFromEntityId != Guid.Empty ? initializer.CopyFromEntityId : initializer.TemplateId;
        }

        private static Dictionary<Guid, FieldValueCollection> Read(IList<Guid> entityIds)
        {
            var result = new Dictionary<Guid, FieldValueCollection>();
            // An empty id list returns at once, so no connection is opened and no IN list is built
            // with nothing in it.
            if (entityIds.Count == 0)
            {
                return result;
            }

            // This local function creates the entity entry and the item entry on first use. Rows
            // for the same entity and item from any of the four result sets therefore land on one
            // shared FieldValue.
            FieldValue Value(Guid entityId, string item)
            {
                if (!result.TryGetValue(entityId, out var values))
                {
                    values = new FieldValueCollection();
                    result.Add(entityId, values);
                }

                if (!values.TryGetValue(item, out var value))
                {
                    value = new FieldValue();
                    values.Add(item, value);
                }

                return value;
            }

            using (var connection = ConnectionFactory.GetConnection())
            {
                // Each pass sends at most BatchSize ids. For example, 2,500 ids run as batches of
                // 1,000, 1,000 and 500, each its own four-statement QueryMultiple on the same open
                // connection.
                for (var start = 0; start < entityIds.Count; start += BatchSize)
                {
                    // Dapper expands the list bound to @EntityIds into one parameter per id, so a
                    // batch of 1,000 binds 1,000 parameters.
                    var batch = entityIds.Skip(start).Take(BatchSize).ToList();
                    // The grid reader returns the result sets strictly in statement order. The
                    // four Read calls below must stay in the same order as the SELECTs in
                    // ValuesQuery: codes, texts, numbers, dates.
                    using (var multi = connection.QueryMultiple(ValuesQuery, new { EntityIds = batch }))
                    {
                        // Code rows are added in the order of ValuesQuery's ORDER BY, so a
                        // multi-select field collects its codes by UpdatedOn within each entity
                        // and item.
                        foreach (var code in multi.Read<CodeRow>())
                        {
                            // Add appends rather than replaces, which is how one item gathers
                            // several chosen codes.
                            Value(code.EntityId, code.ItemName).CodeValues.Add(new KeyValuePair<Guid, string>(code.UDFCode, code.Description));
                        }

                        foreach (var text in multi.Read<TextRow>())
                        {
                            // Text, number and date are plain assignments, so if one entity and
                            // item had several rows, the last row read would be kept.
                            Value(text.EntityId, text.ItemName).TextValue = text.UDFText;
                        }

                        foreach (var number in multi.Read<NumberRow>())
                        {
                            Value(number.EntityId, number.ItemName).NumericValue = number.UDFNumber;
                        }

                        foreach (var date in multi.Read<DateRow>())
                        {
                            // A NULL date from the database arrives as a null DateValue, which
                            // still counts as empty in FieldValue.IsEmpty.
                            Value(date.EntityId, date.ItemName).DateValue = date.UDFDate;
                        }
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Dapper maps each result column to the property with the same name. Description is never
        /// null here because the query wraps it in ISNULL.
        /// </summary>
        private class CodeRow
        {
            public string Description { get; set; }

            public Guid EntityId { get; set; }

            public string ItemName { get; set; }

            public Guid UDFCode { get; set; }
        }

        private class DateRow
        {
            public Guid EntityId { get; set; }

            public string ItemName { get; set; }

            public DateTime? UDFDate { get; set; }
        }

        private class NumberRow
        {
            public Guid EntityId { get; set; }

            public string ItemName { get; set; }

            public decimal? UDFNumber { get; set; }
        }

        private class TextRow
        {
            public Guid EntityId { get; set; }

            public string ItemName { get; set; }

            public string UDFText { get; set; }
        }
    }
}
