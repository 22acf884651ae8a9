/*
 * Supplies dropdown options for an entity type's configurable fields, as seen by one resource. Get
 * runs a SQL batch with two result sets, builds a FieldOptions from them and caches it for ten
 * minutes per entity type and resource. The first result set holds field definitions and the
 * second the code values visible through the resource's workgroup, global workgroup or system
 * lookups. IntersectEntityFieldOptions starts from Get's result and checks the client's submitted
 * values for fields tied to another entity. It runs each such field's formula query restricted to
 * those values and keeps only fields that come back with matches.
 */
namespace Albezo.BusinessServices.Repositories.ConfigurableFields
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;
    using Albezo.BusinessServices.ConfigurableFields.DataController;
    using Albezo.BusinessServices.WebEntities.ConfigurableFields;
    using Albezo.CommonServices;
    using Albezo.CommonServices.CPCache;
    using Albezo.CommonServices.Framework;
    using Dapper;

    /// <summary>
    /// Provides a concrete implementation of the field option repository interface.
    /// </summary>
    public class FieldOptionsRepository : IFieldOptionsRepository
    {
        /// <summary>
        /// Wraps a field's formula query as a CTE, so {0} must return exactly the five listed
        /// columns in that order and contain no ORDER BY, which T-SQL rejects inside a CTE without
        /// TOP. {1} receives a comma-separated list of parameter names. Because the template ends
        /// with a semicolon, the next concatenated WITH always follows a terminated statement.
        /// </summary>
        private const string EntityValidatorTemplate = @"
        WITH CTE (CodeId, EntityId, EntityName, DefaultCodeDetail, Accessible)
        AS({0}) SELECT CodeId [CodeType], EntityId [Key], EntityName [Value] FROM CTE WHERE EntityId IN ({1});";

        /// <summary>
        /// Batch whose two result sets Get reads in order. It looks up the resource's current
        /// workgroup ids, then flags each field as a conditional value target (1 unless every
        /// ConditionalType for it is above 0) and as a conditional property target (1 when its
        /// largest ConditionalType is 1). The first set lists in-use TitleDefinition fields of type
        /// EntityType+'Code' plus CPMetadata conditional filter fields. The second set lists
        /// non-deleted code values for fields without an associated entity, reached through any of
        /// three lookup tables, with UNION removing duplicates.
        /// </summary>
        private const string RetrievalQuery = @"        
        DECLARE @GlobalWorkgroupId UNIQUEIDENTIFIER, @WorkgroupId UNIQUEIDENTIFIER;

        SELECT @GlobalWorkgroupId = GlobalWorkgroupId,
           @WorkgroupId = WorkgroupId
        FROM WorkgroupMember WITH (NOLOCK)
        WHERE ResourceId = @ResourceId
          AND Historical = 0x0;

        DECLARE @CTE TABLE
        (UDFCode             NVARCHAR(30),
         ConditionalValue    BIT,
         ConditionalProperty BIT
        );

        INSERT INTO @CTE
           SELECT DISTINCT
              Entity + Field ConditionalTarget,
              CASE
                  WHEN MIN(ConditionalType) > 0
                  THEN 0x0
                  ELSE 0x1
              END ConditionalValue,
              CASE
                  WHEN MAX(ConditionalType) = 1
                  THEN 0x1
                  ELSE 0x0
              END ConditionalProperty
           FROM UdfConditionFieldFormula WITH (NOLOCK)
           WHERE Entity = @EntityType
           GROUP BY Entity + Field;

        SELECT td.Item [Id],
           ta.TableName 'AssociatedEntity',           
           isNull(c.ConditionalProperty, CAST(0 AS BIT)) ConditionalPropertyTarget,
           isNull(c.ConditionalValue, CAST(0 AS BIT)) ConditionalValueTarget,
           dbo.CP2009UDF_GetEntityBasedCodes(@ResourceId, td.Item, td.Formula, td.AssociatedEntity, NULL, 0x0, NULL, 0x0) AS Formula,
           td.MultiSelect Multi
        FROM TitleDefinition td WITH (NOLOCK)
         LEFT OUTER JOIN TableAbbrev ta WITH (NOLOCK) ON td.AssociatedEntity = ta.Abbreviation
         LEFT OUTER JOIN @CTE c ON td.Item = c.UDFCode
        WHERE td.TitleDefinitionType = @EntityType+'Code'
          AND td.UnUsed = 0x0
        UNION
        SELECT ConditionalFilterFieldName Id,
           ConditionalFilterFieldName AssociatedEntity,           
           CAST(0 AS BIT) ConditionalPropertyTarget,
           CAST(0 AS BIT) ConditionalValueTarget,
           ConditionalFilterFieldLookup Formula,
           CAST(0 AS BIT) Multi
        FROM CPMetadata WITH (NOLOCK)
        WHERE Entity = @EntityType
          AND ConditionalFilterFieldName IS NOT NULL
        ORDER BY Id;

        SELECT c.CodeType,
           c.CodeDetail [Key],
           c.[Description] [Value]
        FROM CodeDetail c WITH (NOLOCK)
         INNER JOIN WorkgroupLookup wl WITH (NOLOCK) ON c.CodeTypeSummary = wl.Code
                                                    AND wl.Globalworkgroupid = @GlobalWorkgroupId
                                                    AND wl.Workgroupid = @WorkgroupId
         INNER JOIN TableName tn WITH (NOLOCK) ON wl.TableId = tn.TableId
                                              AND tn.Name = 'Codedetail'
         INNER JOIN TitleDefinition td WITH (NOLOCK) ON td.Item = c.CodeType
        WHERE c.Deleted = 0x0
          AND c.CodeType LIKE @EntityType+'%'
          AND td.AssociatedEntity IS NULL
          AND td.UnUsed = 0x0
        UNION
        SELECT c.CodeType,
           c.CodeDetail [Key],
           c.[Description] [Value]
        FROM CodeDetail c WITH (NOLOCK)
         INNER JOIN GlobalWorkgroupLookup gwl WITH (NOLOCK) ON c.CodeTypeSummary = gwl.Code
                                                           AND gwl.GlobalWorkgroupId = @GlobalWorkgroupId
         INNER JOIN TableName tn WITH (NOLOCK) ON gwl.Tableid = tn.TableId
                                              AND tn.Name = 'Codedetail'
         INNER JOIN TitleDefinition td WITH (NOLOCK) ON td.Item = c.CodeType
        WHERE c.Deleted = 0x0
          AND c.CodeType LIKE @EntityType+'%'
          AND td.AssociatedEntity IS NULL
          AND td.UnUsed = 0x0
        UNION
        SELECT c.CodeType,
           c.CodeDetail [Key],
           c.[Description] [Value]
        FROM CodeDetail c WITH (NOLOCK)
         INNER JOIN SystemLookup sl WITH (NOLOCK) ON c.CodeTypeSummary = sl.Code
         INNER JOIN TableName tn WITH (NOLOCK) ON sl.TableId = tn.TableId
                                              AND tn.Name = 'Codedetail'
         INNER JOIN TitleDefinition td WITH (NOLOCK) ON td.Item = c.CodeType
        WHERE c.Deleted = 0x0
          AND c.CodeType LIKE @EntityType+'%'
          AND td.AssociatedEntity IS NULL
          AND td.UnUsed = 0x0
        ORDER BY CodeType,
         Description;
        ";

        /// <summary>
        /// Returns the field options required for an entity.
        /// </summary>
        /// <param name="resourceId">The resource associated with the field options.</param>
        /// <param name="entityType">The type of entity that the field options are required for.</param>
        /// <returns>An instance of <see cref="FieldOptions"/> with all available field options for the specified tuple.</returns>
        public FieldOptions Get(Guid resourceId, UDFEntity entityType)
        {
            // Both public methods reject an empty resource id, or an entity value outside the
            // enum, before any cache or database access.
            if (resourceId == Guid.Empty)
            {
                throw new ArgumentException("'resourceId' cannot be empty.", nameof(resourceId));
            }

            if (!Enum.IsDefined(entityType.GetType(), entityType))
            {
                throw new ArgumentOutOfRangeException(nameof(entityType));
            }

            // For Project and resource G the key is "{CacheKeys.FieldOptions}_Project_G" and the
            // tag is "G_" followed by that key, so entries stay separate per entity type and
            // resource.
            string cacheKey = $"{CacheKeys.FieldOptions}_{entityType}_{resourceId}";
            string cacheTag = $"{resourceId}_{cacheKey}";
            // A non-null cached instance is returned directly, skipping the database.
            var result = MemCache<FieldOptions>.CacheGet(cacheKey, cacheTag);
            if (result != null)
            {
                return result;
            }

            List<CodeTypeDTO> codeTypes;
            List<CodeTypeValueDTO> codeTypeValues;
            var entityName = entityType.ToString();

            // Five defined entity types throw NotImplementedException, and the supported types
            // listed below fall through to the query. Any other defined value reaches default and
            // throws ArgumentOutOfRangeException; C# ignores case order, so default sitting in the
            // middle changes nothing.
            switch (entityType)
            {
                case UDFEntity.PlannedTask:
                case UDFEntity.ResourceAssignment:
                case UDFEntity.ProjectResourceAssignment:
                case UDFEntity.InvoiceTask:
                case UDFEntity.Activity:
                    throw new NotImplementedException(entityName);

                default:
                    throw new ArgumentOutOfRangeException(nameof(entityType), entityType, null);

                case UDFEntity.Project:
                case UDFEntity.Organization:
                case UDFEntity.Request:
                case UDFEntity.Client:
                case UDFEntity.Resource:
                case UDFEntity.Invoice:
                case UDFEntity.ProjectedExpense:
                case UDFEntity.Expense:
                case UDFEntity.Contact:
                case UDFEntity.Assignment:
                case UDFEntity.HumanResourceEarningProfile:
                case UDFEntity.HumanResourcesCostScheduleChange:
                case UDFEntity.WorkerPerson:
                case UDFEntity.Staff:
                case UDFEntity.PlannedTaskResource:
                case UDFEntity.CompanyResourceAssignment:
                case UDFEntity.Qualification:
                case UDFEntity.Contract:
                    using (var connection = ConnectionFactory.GetConnection())
                    {
                        var parameters = new
                        {
                            ResourceId = resourceId,
                            EntityType = entityName
                        };

                        // Result sets must be read in the batch's order: field definitions first,
                        // then code values.
                        using (var multi = connection.QueryMultiple(RetrievalQuery, parameters))
                        {
                            codeTypes = multi.Read<CodeTypeDTO>().ToList();
                            codeTypeValues = multi.Read<CodeTypeValueDTO>().ToList();
                        }
                    }

                    // The new result is cached for ten minutes under the same key and tag checked
                    // above.
                    result = CreateFieldOptions(entityName, codeTypes, codeTypeValues);
                    result.CachePut(cacheKey, cacheTag, TimeSpan.FromMinutes(10));
                    return result;
            }
        }

        /// <summary>
        /// Intersects the entities field options retrieved from the database with the field changes supplied by the client and return only entity field options that exist in the client side field changes.
        /// Field changes do not include properties of type "Text" or "Numeric" since those fields do not have a drop down and therefore, no field options.
        /// </summary>
        /// <param name="resourceId">The user that the entity's field options should be returned for.</param>
        /// <param name="entityType">The type of entity that the field options are required for.</param>
        /// <param name="clientChanges">A collection of <see cref="FieldChange"/> that define which entity fields the field validation templates are built for.</param>
        /// <param name="fieldOptionsRepository">Optional parameter that represent the underlying repository for field options. Defaults to <see cref="FieldOptionsRepository"/>.</param>
        /// <returns>An instance of <see cref="FieldOptions"/> with all available field options for the specified tuple.</returns>
        public FieldOptions IntersectEntityFieldOptions(Guid resourceId, UDFEntity entityType, IEnumerable<FieldChange> clientChanges, IFieldOptionsRepository fieldOptionsRepository = null)
        {
            if (resourceId == Guid.Empty)
            {
                throw new ArgumentException("'resourceId' cannot be empty.", nameof(resourceId));
            }

            if (!Enum.IsDefined(entityType.GetType(), entityType))
            {
                throw new ArgumentOutOfRangeException(nameof(entityType));
            }

            // A null change list returns an empty FieldOptions without loading or querying
            // anything.
            if (clientChanges == null)
            {
                return new FieldOptions();
            }

            var codeTypeValues = new List<CodeTypeValueDTO>();
            var entityName = entityType.ToString();

            // The repository parameter lets a caller substitute the source. The default instance's
            // Get uses the same cache, so repeated calls within ten minutes skip the retrieval
            // batch.
            var repository = fieldOptionsRepository ?? new FieldOptionsRepository();
            var fieldOptions = repository.Get(resourceId, entityType);

            // Keeps changes with a non-empty Key whose FieldId matches, ignoring case, a field
            // that has an AssociatedEntity. Grouping uses the default case-sensitive comparer, so
            // "Code1" and "code1" become separate entries. The result maps each FieldId to its
            // submitted keys, e.g. {"Code1": ["A", "B"]}, and FieldId is compared with ids from
            // which Get already removed the entity name.
            var changes = clientChanges
                    .Where(x => !string.IsNullOrEmpty(x.Key)
                        && fieldOptions.Fields.Any(fieldOption => fieldOption.Id.Equals(x.FieldId, StringComparison.OrdinalIgnoreCase) && !string.IsNullOrEmpty(fieldOption.AssociatedEntity)))
                    .GroupBy(x => x.FieldId)
                    .ToDictionary(x => x.Key, x => x.Select(y => y.Key).ToList());

            var paramCount = 0;
            var parameters = new DynamicParameters();
            // Single picks each field's one matching option and throws if none or several match
            // ignoring case. The formula is cut at its first ORDER BY and trimmed so it fits
            // inside the CTE template, and each submitted key becomes a parameter.
            var queries = changes.Keys
                .Select(id => new { id, fieldOption = fieldOptions.Fields.Where(x => x.Id.Equals(id, StringComparison.OrdinalIgnoreCase)).Select(x => {
                    var orderByPost = x.Formula.IndexOf("ORDER BY", StringComparison.OrdinalIgnoreCase);
                    return x.Formula.Substring(0, orderByPost >= 0 ? orderByPost : x.Formula.Length).TrimEnd();
                }).Single() })
                .Select(a => string.Format(EntityValidatorTemplate, a.fieldOption, string.Join(",", changes[a.id].Select(x =>
                {
                    // paramCount is captured by the lambda and keeps counting across all fields,
                    // so names stay unique in the combined batch: keys "A" and "B" for one field
                    // and "C" for the next give @p0, @p1 and @p2. Keys that parse as GUIDs are
                    // bound as Guid, others as strings.
                    var paramName = $"@p{paramCount++}";
                    if (Guid.TryParse(x, out var id))
                    {
                        parameters.Add(paramName, id);
                    }
                    else
                    {
                        parameters.Add(paramName, x);
                    }

                    return paramName;
                }))))
                .ToList();

            // With no qualifying changes the empty value list is passed on, which yields a
            // FieldOptions with no fields at all.
            if (!queries.Any())
            {
                return CreateFieldOptions(fieldOptions, codeTypeValues);
            }

            using (var connection = ConnectionFactory.GetConnection())
            {
                // All queries run as one batch with no separator between them, relying on each
                // template's closing semicolon.
                using (var multi = connection.QueryMultiple(string.Join(string.Empty, queries), parameters))
                {
                    // One result set comes back per query, and reading continues until Dapper
                    // reports the reader consumed. Every occurrence of the entity name is removed
                    // from CodeType so it lines up with Get's stripped field ids.
                    do
                    {
                        codeTypeValues.AddRange(multi.Read<CodeTypeValueDTO>()
                            .Select(x => new CodeTypeValueDTO
                            {
                                CodeType = x.CodeType.Replace(entityName, string.Empty),
                                Key = x.Key,
                                Value = x.Value
                            }));
                    }
                    while (!multi.IsConsumed);
                }
            }

            return CreateFieldOptions(fieldOptions, codeTypeValues);
        }

        /// <summary>
        /// Keeps only fields whose Id appears among the returned CodeTypes, a case-sensitive
        /// Contains, and copies their settings. Values come from rows whose CodeType matches
        /// ignoring case, and ToDictionary throws if one field gets two rows with the same Key.
        /// </summary>
        private static FieldOptions CreateFieldOptions(FieldOptions fieldOptions, IEnumerable<CodeTypeValueDTO> codeTypeValues)
        {
            var values = codeTypeValues.ToList();
            var fields = values.Select(x => x.CodeType).Distinct().ToList();

            return
                new FieldOptions(
                    fieldOptions.Fields
                        .Where(x => fields.Contains(x.Id))
                        .Select(x => new FieldOption
                        {
                            AssociatedEntity = x.AssociatedEntity,
                            ConditionalPropertyTarget = x.ConditionalPropertyTarget,
                            ConditionalValueTarget = x.ConditionalValueTarget,
                            Formula = x.Formula,
                            Multi = x.Multi,
                            Id = x.Id,
                            Values = values
                                .Where(y => y.CodeType.Equals(x.Id, StringComparison.OrdinalIgnoreCase))
                                .ToDictionary(y => y.Key, y => y.Value)
                        }));
        }

        /// <summary>
        /// Turns every code type into a field, removing the entity name from its Id while matching
        /// values against the unchanged Id, because the second result set's CodeType still carries
        /// the name. A field with no values gets an empty dictionary, and duplicate keys for one
        /// field throw.
        /// </summary>
        private static FieldOptions CreateFieldOptions(
            string entityName,
            IEnumerable<CodeTypeDTO> codeTypes,
            IEnumerable<CodeTypeValueDTO> codeTypeValues)
        {
            return
                new FieldOptions(
                    codeTypes
                        .Select(x => new FieldOption
                            {
                                AssociatedEntity = x.AssociatedEntity,
                                ConditionalPropertyTarget = x.ConditionalPropertyTarget,
                                ConditionalValueTarget = x.ConditionalValueTarget,
                                Formula = x.Formula,
                                Multi = x.Multi,
                                Id = x.Id.Replace(entityName, string.Empty),
                                Values = codeTypeValues
                                    .Where(y => y.CodeType.Equals(x.Id, StringComparison.OrdinalIgnoreCase))
                                    .ToDictionary(y => y.Key, y => y.Value)
                            }));
        }
    }
}
