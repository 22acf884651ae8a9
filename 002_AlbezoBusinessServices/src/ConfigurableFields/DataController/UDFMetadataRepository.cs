namespace Albezo.BusinessServices.ConfigurableFields.DataController
{
    using System;
    using System.Linq;
    using Albezo.CommonServices;
    using Albezo.CommonServices.CPCache;
    using Albezo.CommonServices.Framework;
    using Dapper;

    /// <summary>
    /// Reads the configurable field metadata of an entity from CPMetadata and TitleDefinition,
    /// keeping only the fields in use that FT_IsUDFAvail grants the resource (for a request, of its
    /// request type). A billing office, where given, is checked in place of the title definition
    /// type, as billing office scoped codes are. Results are cached in the UDFMetadataCache region,
    /// which the formula and condition editors clear.
    /// </summary>
    public class UDFMetadataRepository : IUDFMetadataRepository
    {
        private const string RetrievalQuery = @"
        SELECT cm.Field,
           td.Item,
           CAST(cm.FieldFormat AS TINYINT) FieldFormat,
           dbo.F_GetCaption(@Language, td.TitleDefinitionType, td.Item, @ITD) Caption,
           CAST(CASE WHEN cm.Mandatory = 0x1 OR cm.SystemMandatory = 0x1 OR td.Mandatory = 0x1 THEN 1 ELSE 0 END AS BIT) Mandatory,
           CAST(ISNULL(cm.NotEditable, 0) AS BIT) NotEditable,
           CAST(ISNULL(cm.[Hidden], 0) AS BIT) [Hidden],
           CAST(ISNULL(cm.LockedAfterEntry, 0) AS BIT) LockedAfterEntry,
           CAST(cm.Minimum AS DECIMAL(28, 4)) Minimum,
           CAST(cm.Maximum AS DECIMAL(28, 4)) Maximum,
           CAST(ISNULL(cm.DuplicateCheck, 0) AS TINYINT) DuplicateCheck,
           CAST(ISNULL(td.MultiSelect, 0) AS BIT) MultiSelect,
           td.AssociatedEntity,
           CAST(ISNULL(td.Calculation, 0) AS INT) Calculation,
           CAST(ISNULL(td.CalculateFrequency, 0) AS INT) CalculateFrequency
        FROM CPMetadata cm WITH (NOLOCK)
         INNER JOIN TitleDefinition td WITH (NOLOCK) ON td.Item = cm.Entity + cm.Field
                                                    AND td.TitleDefinitionType IN (cm.Entity + 'Code', cm.Entity + 'Text')
         CROSS APPLY dbo.FT_IsUDFAvail(@ResourceId,
                                       CASE WHEN @BillingOfficeId IS NULL THEN td.TitleDefinitionType ELSE CONVERT(NVARCHAR(36), @BillingOfficeId) END,
                                       td.Item,
                                       @RequestType) x
        WHERE cm.Entity = @Entity
          AND td.UnUsed = 0x0
          AND x.access <> 0
        ORDER BY cm.Field;";

        public UDFMetadataDTO Get(UDFMetadataArgs args)
        {
            if (args == null)
            {
                throw new ArgumentNullException(nameof(args));
            }

            var cacheKey = CacheKey(args);
            var result = MemCache<UDFMetadataDTO>.CacheGet(cacheKey, CacheRegion.UDFMetadataCache);
            if (result != null)
            {
                return result;
            }

            using (var connection = ConnectionFactory.GetConnection())
            {
                result = new UDFMetadataDTO
                {
                    Fields = connection.Query<UDFMetadata>(
                        RetrievalQuery,
                        new
                        {
                            Entity = args.Entity.ToString(),
                            args.ResourceId,
                            Language = string.IsNullOrEmpty(args.Language) ? "E" : args.Language,
                            ITD = args.Itd,
                            // Only a request's additional id is its request type.
                            RequestType = args.Entity == UDFEntity.Request ? args.RequestType ?? string.Empty : string.Empty,
                            BillingOfficeId = args.BillingOfficeId == Guid.Empty ? (Guid?)null : args.BillingOfficeId
                        }).ToList()
                };
            }

            result.CachePut(cacheKey, CacheRegion.UDFMetadataCache, TimeSpan.FromMinutes(10));
            return result;
        }

        /// <summary>
        /// Drops the cached metadata of the arguments, so the next Get reads the database.
        /// </summary>
        internal static void Expire(UDFMetadataArgs args) => MemCache.CacheRemove(CacheKey(args), CacheRegion.UDFMetadataCache);

        private static string CacheKey(UDFMetadataArgs args) =>
            $"{CacheKeys.UDFMetadata}_{args.Entity}_{args.ResourceId}_{args.Language}_{args.Itd}_{args.RequestType}_{args.BillingOfficeId}";
    }
}
