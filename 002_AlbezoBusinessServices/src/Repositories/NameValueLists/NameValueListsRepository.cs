/*
 * Serves drop-down lookup lists and RSW column metadata by running SQL through Dapper on
 * connections taken from the injected connection provider. Most public methods build a query,
 * sometimes splicing in a filter clause chosen by an entity-type enum, and pass it to
 * GetIdentityFieldsAsync, which returns Id/Name pairs. The fiscal period, PND mapping, billing
 * role and RSW column methods run their own queries, and several first pass the SQL through
 * ParseQueryForTempDb. RSW column definitions come from GetQuery, which unions SELECT fragments
 * and wraps them in the RSWColumnParameters batch that declares the variables those fragments use.
 * GetResourceMatchFields reuses the Shared column result to extend its resource match list, and
 * every query runs inside a scope requested with TransactionScopeOption.Suppress.
 */
using Albezo.BusinessServices.Invoice;
using Albezo.BusinessServices.Opportunity;
using Albezo.BusinessServices.Project;
using Albezo.BusinessServices.Repositories.NameValueLists;
using Albezo.BusinessServices.Request;
using Albezo.BusinessServices.Task;
using Albezo.BusinessServices.WebEntities.FiscalPeriods;
using Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandView;
using Albezo.BusinessServices.WebEntities.ResourceScheduling.Settings;
using Albezo.BusinessServices.WebEntities.Tbl;
using Albezo.CommonServices;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Dapper;
using Microsoft.Practices.EnterpriseLibrary.Common.Utility;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Transactions;
using Albezo.BusinessServices.Repositories.Invoice;



namespace Albezo.BusinessServices.Repositories.NameValueLists
{
    using System.Threading.Tasks;

    /// <summary>
    /// The only state is the connection provider, and each call opens and disposes its own scope
    /// and connection inside using blocks.
    /// </summary>
    public class NameValueListsRepository : INameValueListsRepository
    {
        /// <summary>
        /// Source of both the transaction scope and the database connection for every query; it is
        /// assigned once in the constructor.
        /// </summary>
        private readonly IConnectionProvider _connectionProvider;
        private const string FiscalPeriods = @"DECLARE @OffsetDate AS DATE
        SELECT @OffsetDate = OffsetDate
        FROM [~PPWSettings]

        SELECT  P.FiscalPeriodId,
        P.Period,
        P.StartDate,
        P.EndDate,
        DATEDIFF(d, @OffsetDate, P.StartDate) OffsetStart,
        DATEDIFF(d, @OffsetDate, P.EndDate) OffsetEnd
        FROM    FiscalPeriod P WITH (NOLOCK)
        INNER JOIN FiscalYear Y WITH (NOLOCK) ON Y.FiscalYearId = P.FiscalYearId
        WHERE   P.BillingOfficeId = @BillingOfficeId AND P.Deleted = 0x0 AND Y.Deleted = 0x0
        ORDER BY P.StartDate";

        /// <summary>
        /// Used by GetFiscalPeriodsAsync. Because the office test sits on the inner join, rows
        /// appear only when the office is active and not deleted. Period is returned as the year
        /// name, a hyphen and the period label, so year FY with period P3 gives FY-P3. Unlike the
        /// other two fiscal queries, it computes no day offsets and does not check
        /// FiscalYear.Deleted.
        /// </summary>
        private const string FiscalPeriodsFilter = @"
        SELECT 
            fp.FiscalPeriodId,
            fp.BillingOfficeId AS FPBillingOfficeId,
            bo.[Description] AS FPBillingOfficeName,
            fp.FiscalYearId,
            fy.[Name] AS FiscalYearName,
            fy.[Name] + '-' + fp.[Period] AS Period,
            fp.StartDate,
            fp.EndDate
        FROM FiscalPeriod fp WITH (NOLOCK)
            INNER JOIN FiscalYear fy WITH (NOLOCK)
                ON fp.FiscalYearId = fy.FiscalYearId
            INNER JOIN BillingOffice bo WITH (NOLOCK)
                ON fp.BillingOfficeId = bo.BillingOfficeId
                AND bo.Deleted = 0x00
                AND bo.Active = 0x01
        WHERE 
            fp.BillingOfficeId = @FPBillingOfficeId
            AND fp.Deleted = 0x00
            ORDER BY fp.StartDate";
        /// <summary>
        /// RSW counterpart of FiscalPeriods, returning the same columns and doing the same offset
        /// arithmetic. The difference is that OffsetDate comes from the RSW settings table, and the
        /// deleted-year test sits in the join condition rather than the WHERE clause. For an inner
        /// join, that placement filters the same rows.
        /// </summary>
        private const string FiscalPeriodsForRsw = @"
        DECLARE @OffsetDate AS DATE;
        SELECT @OffsetDate = OffsetDate FROM [~RSWSettings];

        SELECT
        p.FiscalPeriodId,
        p.Period,
        p.StartDate,
        p.EndDate,
        DATEDIFF(d, @OffsetDate, p.StartDate) OffsetStart,
        DATEDIFF(d, @OffsetDate, p.EndDate) OffsetEnd
        FROM    FiscalPeriod p WITH (NOLOCK)
        INNER JOIN FiscalYear y WITH (NOLOCK) ON y.FiscalYearId = p.FiscalYearId AND y.Deleted = 0x0
        WHERE   p.BillingOfficeId = @BillingOfficeId AND p.Deleted = 0x0 
        ORDER BY p.StartDate;";
        /// <summary>
        /// Maps Task and TaskAssignment columns to metadata fields for one PND unit letter, which
        /// GetPNDColumnMappings supplies. Rows come back grouped by entity and then by column name.
        /// </summary>
        private const string PNDColumnMapping = @"SELECT Entity, 
                        ColumnName,
                        MetadataField
                FROM    TblColumnDefinitionPND WITH (NOLOCK)
                WHERE    Entity IN ('Task', 'TaskAssignment')
                    AND PNDUnit = @PNDUnit
                ORDER BY Entity, ColumnName ";

        /// <summary>
        /// Builds the fixed part of the resource match list: one synthetic Availability row, plus
        /// the RSW-ready Resource columns among the four listed aliases that have an unqualified
        /// PND entry (blank PNDSetting). Captions come from the string lookup for the caller's
        /// language and fall back to the literal name, with colons stripped. UNION also drops exact
        /// duplicate rows, and GetResourceMatchFields later appends UDF entries and sorts again.
        /// </summary>
        private const string ResourceMatchFields = @"Select 'Resource' as Entity, 'Availability' as AliasName, ISNULL([dbo].[F_GetStringLookUp](@Language, 57252, @ITD), 'Availability') as Caption
                                                 Union
                                                 SELECT cd.Entity, cd.AliasName, REPLACE(ISNULL([dbo].[F_GetStringLookUp](@Language, cdpnd.PageContentId, @ITD), cdpnd.AliasName), ':', '') Caption
                                                 FROM RMVColumnDefinition cd WITH (NOLOCK)
                                                 Inner Join RMVColumnDefinitionPND cdpnd with (nolock) on cdpnd.Entity = cd.Entity and cdpnd.AliasName = cd.AliasName and cdpnd.PNDSetting = ''
                                                 WHERE cd.Entity = 'Resource'
                                                   AND cd.IsRSWViewReady = 0x01
                                                   AND cd.AliasName In ('Function', 'PrimaryFunction', 'Competency', 'Skill')
                                                 Order By Caption";
        private const string RSWColumnParameters = @"
        DECLARE @NullId UNIQUEIDENTIFIER = '00000000-0000-0000-0000-000000000000',
                @PNDUnit CHAR = (SELECT PNDUnit FROM [~RSWSettings] WITH (NOLOCK)),
                @EntityLevel NVARCHAR(10) = 'Entity',
                @RequestedResourceCaption NVARCHAR(1024) = REPLACE([dbo].[F_GetStringLookUp](@Language, 60004, @ITD), 'ÿxÿ', [dbo].[F_GetCaption](@Language, 'SingularTitle', 'Resource', @ITD)),
                @BilledToEngagementFixedFee NVARCHAR(1024) = REPLACE([dbo].[F_GetStringLookUp](@Language, 60011, @ITD), 'ÿxÿ', [dbo].[F_GetCaption](@Language, 'SingularTitle', 'Engagement', @ITD)),
                @ForecastFinishCaption NVARCHAR(1024) = REPLACE([dbo].[F_GetStringLookUp](@Language, 74140, @itd), ':', ''),
                @ForecastStartCaption NVARCHAR(1024) = REPLACE([dbo].[F_GetStringLookUp](@Language, 91281, @itd), ':', '');

        SELECT    @EntityLevel = [Level] 
        FROM    RMVEntityLevel WITH (NOLOCK) 
        WHERE    Entity = @Entity;

        DECLARE @UDFEntities TABLE (Entity VARCHAR(255));
        INSERT INTO @UDFEntities
        SELECT CASE WHEN @Entity = 'taskassignment' THEN 'task' ELSE @Entity END
        UNION
        SELECT 'resourcerequest'
        WHERE @Entity IN ('projectteam', 'projectedresource', 'taskassignment');

        SELECT    t.Entity,
                t.AliasName, 
                t.Caption,
                t.DataType,
                t.IsMultiValues,
                t.TargetAliasNames,
                t.BillingOfficeId,
                CASE WHEN t.Entity = 'Entity' THEN 0 
                     WHEN t.Entity = 'Task' OR t.Entity = 'Resource' THEN 1
                     ELSE CASE WHEN ISNULL(u.CNT, 1) > 1
                               THEN 0
                               ELSE 1
                          END
                END IsUnique
        FROM ( {0} ) t
        LEFT OUTER JOIN  
        (
            SELECT COUNT(1) CNT, cd2.AliasName
            FROM RMVColumnDefinition cd2 WITH (NOLOCK)
            INNER JOIN RMVEntityLevel el WITH (NOLOCK)
                ON cd2.Entity = el.Entity
            WHERE cd2.IsRSWViewReady = 0x01
                  AND el.Level = @EntityLevel
            GROUP BY cd2.AliasName
            HAVING COUNT(1) > 1
        ) u ON t.AliasName = u.AliasName
        ORDER BY Caption, 
        Entity;";

        private const string RSWEntityColumns = @"
SELECT cd.Entity, 
       cd.AliasName,
       CASE
           WHEN pnd.PageContentId = 60004
           THEN @RequestedResourceCaption
           WHEN pnd.PageContentId = 60011
           THEN @BilledToEngagementFixedFee
           WHEN pnd.PageContentId = 43815
                AND @Entity = 'taskassignment'
           THEN @ForecastFinishCaption
           WHEN pnd.PageContentId = 43816
                AND @Entity = 'taskassignment'
           THEN @ForecastStartCaption
           ELSE REPLACE(ISNULL([dbo].[F_GetStringLookUp](@Language, pnd.PageContentId, @ITD), pnd.AliasName), ':', '')
       END Caption, 
       cd.DataType, 
       cd.IsMultiValuesColumn IsMultiValues, 
       '' AS TargetAliasNames, 
       NULL AS BillingOfficeId
FROM
(
    SELECT ISNULL(m.ProviderEntity, cd.Entity) Entity, 
           cd.AliasName, 
           cd.ColumnDataType DataType, 
           cd.IsMultiValuesColumn
    FROM RMVColumnDefinition cd WITH(NOLOCK)
         LEFT OUTER JOIN RSWDataProviderMappings m WITH(NOLOCK) ON m.Entity = cd.Entity
                                                                   AND m.AliasName = cd.AliasName
    WHERE cd.Entity = @Entity
          AND cd.IsRSWViewReady = 0x01
          AND cd.AliasName <> 'Resource'
          AND cd.AliasName <> cd.Entity
    UNION
    SELECT cd.Entity, 
           cd.AliasName, 
           cd.ColumnDataType DataType, 
           cd.IsMultiValuesColumn
    FROM RMVColumnDefinition cd WITH(NOLOCK)
    WHERE cd.Entity = 'Resource'
          AND cd.IsRSWViewReady = 0x01
          AND cd.AliasName = 'Name'
          AND EXISTS
    (
        SELECT TOP 1 1
        FROM RMVColumnDefinition cd WITH(NOLOCK)
        WHERE cd.Entity = @Entity
              AND cd.IsRSWViewReady = 0x01
              AND cd.AliasName = 'Resource'
    )
) cd
INNER JOIN RMVColumnDefinitionPND pnd WITH(NOLOCK) ON cd.Entity = pnd.Entity
                                                      AND cd.AliasName = pnd.AliasName
                                                      AND (pnd.PNDSetting = ''
                                                           OR pnd.PNDSetting = @PNDUnit)
INNER JOIN RMVEntityLevel el1 WITH(NOLOCK) ON cd.Entity = el1.Entity
LEFT OUTER JOIN CPMetadata cm WITH(NOLOCK) ON cm.Entity = CASE
                                                              WHEN pnd.Entity = 'ProjectedResource'
                                                              THEN 'Engagement'
                                                              WHEN pnd.Entity = 'OpportunityService'
                                                              THEN 'Opportunity'
                                                              WHEN pnd.Entity = 'RequestDemand'
                                                              THEN 'Request'
                                                              ELSE pnd.Entity
                                                          END
                                              AND cm.Field = pnd.MetadataField
WHERE ISNULL(cm.Hidden, 0) = 0
      AND NOT EXISTS
(
    SELECT TOP 1 1
    FROM CPMetadata cm1
         INNER JOIN RMVEntityLevel el ON cm1.Entity = CASE
                                                          WHEN el.Entity = 'ProjectedResource'
                                                          THEN 'Engagement'
                                                          WHEN el.Entity = 'OpportunityService'
                                                          THEN 'Opportunity'
                                                          WHEN el.Entity = 'RequestDemand'
                                                          THEN 'Request'
                                                          ELSE el.Entity
                                                      END
                                         AND ISNULL(cm1.Hidden, 0) = '1'
                                         AND cm.Field = cm1.Field
                                         AND el.[Level] = el1.[Level]
)";

        private readonly string RSWEngagementUDFColumns = @"
        SELECT
            cm.Entity,
            ec.EngagementCodeId AliasName,
            CASE 
                WHEN ISNULL(cm.PageContentId,0) = 0 THEN ec.Caption 
                ELSE REPLACE(ISNULL([dbo].[F_GetStringLookUp](@Language, cm.PageContentId, @ITD), ''), ':', '')
            END + ' (' + bo.Description + ')' Caption,
            CASE WHEN LEFT(ec.EngagementCodeId, 14) = cm.Entity + 'Code' THEN 'uniqueidentifier'
                 WHEN cm.FieldFormat = 4 THEN 'datetime'
                 WHEN cm.FieldFormat = 3 THEN 'numeric'
                 ELSE 'nvarchar'
            END DataType,
            ec.MultiSelect IsMultiValues,
            '' as TargetAliasNames,
            ec.BillingOfficeId
        FROM EngagementCodes ec WITH (NOLOCK) 
        INNER JOIN CPMetadata cm WITH (NOLOCK) ON cm.Entity+cm.Field = ec.EngagementCodeId
            AND cm.Entity = 'Engagement'
            AND ec.UnUsed = 0x0
            AND ec.Deleted = 0x0 
        INNER JOIN BillingOffice bo WITH (NOLOCK) ON ec.BillingOfficeId = bo.BillingOfficeId
        CROSS APPLY [dbo].[FT_IsUDFAvail](@ResourceId, ec.EngagementCodeId, ec.BillingOfficeId, '') a
        WHERE a.Access != 0
        AND cm.Hidden = 0
        AND bo.Deleted = 0x00";

        /// <summary>
        /// Fragment that GetQuery always places first. It returns the single EntityType column of
        /// the pseudo-entity All, reported under Entity 'Entity', which the outer batch always
        /// marks as not unique.
        /// </summary>
        private readonly string RSWEntityAllColumns = @"SELECT 'Entity' Entity,
       cd.AliasName,
       REPLACE(ISNULL([dbo].[F_GetStringLookUp](@Language, pnd.PageContentId, @ITD), pnd.AliasName), ':', '') Caption,
       cd.ColumnDataType DataType,
       cd.IsMultiValuesColumn IsMultiValues,
       '' as TargetAliasNames,
       NULL as BillingOfficeId
FROM RMVColumnDefinition cd WITH (NOLOCK)
     INNER JOIN RMVColumnDefinitionPND pnd WITH (NOLOCK) ON cd.Entity = pnd.Entity
                                                            AND cd.AliasName = pnd.AliasName
                                                            AND (pnd.PNDSetting = ''
                                                                 OR pnd.PNDSetting = @PNDUnit)
WHERE cd.Entity = 'All'
      AND cd.AliasName = 'EntityType'
      AND cd.IsRSWViewReady = 0x01";

        private readonly string RSWEntityUDFColumns = @"
        SELECT    @Entity,
            td.Item AliasName,
            CASE 
                WHEN ISNULL(tdd.PageContentId,0) = 0 OR tdd.bCustomCaption = 0x1 THEN tdd.Caption 
                ELSE REPLACE(ISNULL([dbo].[F_GetStringLookUp](@Language, tdd.PageContentId, @ITD), ''), ':', '')
            END Caption,
            CASE WHEN td.TitleDefinitionType = cm.Entity + 'Code' THEN 'uniqueidentifier'
                    WHEN cm.FieldFormat = 4 THEN 'datetime'
                    WHEN cm.FieldFormat = 3 THEN 'numeric'
                    ELSE 'nvarchar'
            END DataType,
            td.MultiSelect IsMultiValues,
            '' as TargetAliasNames,
            NULL as BillingOfficeId
        FROM TitleDefinition td WITH (NOLOCK) 
        INNER JOIN @UDFEntities e ON td.TitleDefinitionType IN (e.Entity + 'Code', e.Entity + 'Text')
        INNER JOIN TitleDefinitionDescription tdd WITH (NOLOCK) ON td.Item = tdd.Item
            AND td.UnUsed = 0x0
        CROSS APPLY [dbo].[FT_IsUDFAvail](@ResourceId, td.TitleDefinitionType, td.Item, '') a
        INNER JOIN CPMetadata cm WITH (NOLOCK) ON cm.Entity+cm.Field = td.Item
            AND cm.Entity = e.Entity
            AND cm.Hidden = 0
        WHERE a.Access != 0";

        private readonly string RSWSharedUDFColumns = @"
        SELECT 'Shared',
            sf.SharedItem AliasName,
            CASE 
                WHEN ISNULL(tdd.PageContentId,0) = 0 OR tdd.bCustomCaption = 0x1 THEN tdd.Caption 
                ELSE REPLACE(ISNULL([dbo].[F_GetStringLookUp](@Language, tdd.PageContentId, @ITD), ''), ':', '')
            END Caption,
            CASE WHEN td.TitleDefinitionType = cm.Entity + 'Code' THEN 'uniqueidentifier'
                    WHEN cm.FieldFormat = 4 THEN 'datetime'
                    WHEN cm.FieldFormat = 3 THEN 'numeric'
                    ELSE 'nvarchar'
            END DataType,
            td.MultiSelect IsMultiValues,
            stuff((SELECT DISTINCT ','+ sf1.Item + CASE WHEN sf1.BillingOfficeId IS NULL THEN '' ELSE '_' + LOWER(CAST(sf1.BillingOfficeId AS nvarchar(36))) END
                    FROM   UDFSharedFields sf1 WITH (NOLOCK)
                    WHERE  sf1.SharedItem = sf.SharedItem
                            AND ISNULL(sf1.SharedBillingOfficeId, @NullId) = ISNULL(sf.SharedBillingOfficeId, @NullId)
                            AND sf1.Item != ''
                            AND EXISTS(SELECT TOP 1 1 FROM RMVColumnDefinition rmv WITH (NOLOCK) 
                                       WHERE rmv.IsRSWViewReady = 0x01 
                                         AND sf1.TitleDefinitionType IN (rmv.Entity + 'Code', rmv.Entity + 'Text', 'ResourceRequest'))
                    FOR XML PATH('')
                    ),1,1,'') AS TargetAliasNames,
            sf.SharedBillingOfficeId as BillingOfficeId
        FROM UDFSharedFields sf WITH (NOLOCK)
        INNER JOIN TitleDefinition td WITH (NOLOCK) ON sf.SharedItem = td.Item
        INNER JOIN CPMetadata cm WITH (NOLOCK) ON sf.SharedItem = cm.Entity+cm.Field
            AND cm.Hidden = 0
        INNER JOIN TitleDefinitionDescription tdd WITH (NOLOCK) ON td.Item = tdd.Item
            AND td.UnUsed = 0x00
        CROSS APPLY [dbo].[FT_IsUDFAvail](@ResourceId, td.TitleDefinitionType, td.Item, '') a
        WHERE a.Access != 0
            AND sf.Deleted = 0x00
            AND EXISTS(SELECT TOP 1 1 FROM RMVColumnDefinition rmv WITH (NOLOCK) 
                       WHERE rmv.IsRSWViewReady = 0x01 
                       AND sf.TitleDefinitionType IN (rmv.Entity + 'Code', rmv.Entity + 'Text', 'ResourceRequest'))
        UNION
        SELECT
            'Shared',
            sf.SharedItem AliasName,
            CASE 
                WHEN ISNULL(cm.PageContentId,0) = 0 THEN ec.Caption 
                ELSE REPLACE(ISNULL([dbo].[F_GetStringLookUp](@Language, cm.PageContentId, @ITD), ''), ':', '')
            END + ' (' + bo.Description + ')' Caption,
            CASE WHEN sf.TitleDefinitionType = cm.Entity + 'Code' THEN 'uniqueidentifier'
                 WHEN cm.FieldFormat = 4 THEN 'datetime'
                 WHEN cm.FieldFormat = 3 THEN 'numeric'
                 ELSE 'nvarchar'
            END DataType,
            ec.MultiSelect IsMultiValues,
            stuff((SELECT DISTINCT ','+ sf1.Item + CASE WHEN sf1.BillingOfficeId IS NULL THEN '' ELSE '_' + LOWER(CAST(sf1.BillingOfficeId AS nvarchar(36))) END
                    FROM   UDFSharedFields sf1 WITH (NOLOCK)
                    WHERE  sf1.SharedItem = sf.SharedItem
                            AND ISNULL(sf1.SharedBillingOfficeId, @NullId) = ISNULL(sf.SharedBillingOfficeId, @NullId)
                            AND sf1.Item != ''
                    FOR XML PATH('')
                    ),1,1,'') AS TargetAliasNames,
            sf.SharedBillingOfficeId as BillingOfficeId
        FROM UDFSharedFields sf WITH (NOLOCK)
        INNER JOIN EngagementCodes ec WITH (NOLOCK) ON sf.SharedItem = ec.EngagementCodeId
            AND ISNULL(sf.SharedBillingOfficeId, @NullId) = ec.BillingOfficeId
            AND ec.Deleted = 0x00
            AND ec.UnUsed = 0x00
        INNER JOIN CPMetadata cm WITH (NOLOCK) ON cm.Entity+cm.Field = ec.EngagementCodeId
            AND cm.Hidden = 0
        INNER JOIN BillingOffice bo WITH (NOLOCK) ON ec.BillingOfficeId = bo.BillingOfficeId
            AND bo.Deleted = 0x00
        CROSS APPLY [dbo].[FT_IsUDFAvail](@ResourceId, ec.EngagementCodeId, ec.BillingOfficeId, '') a
        WHERE a.Access != 0
            AND sf.Deleted = 0x00";
        /// <summary>
        /// Stores the provider after the ArgumentIsNotNull check; every method below draws its
        /// scope and connection from it.
        /// </summary>
        public NameValueListsRepository(IConnectionProvider connectionProvider)
        {
            connectionProvider.ArgumentIsNotNull(nameof(connectionProvider));
            this._connectionProvider = connectionProvider;
        }
        /// <summary>
        /// Gets the account types asynchronous.
        /// </summary>
        /// <returns></returns>
        public Task<IEnumerable<IdentityField<Guid>>> GetAccountTypesAsync()
        {
            // Lists non-deleted account types ordered by description. The columns are aliased Id
            // and Name so that GetIdentityFieldsAsync can map them onto IdentityField<Guid>.
            var query = @"SELECT Code Id, 
       [Description] Name
FROM AccountType WITH(NOLOCK)
WHERE Deleted = 0x0
ORDER BY [Description];";
            return this.GetIdentityFieldsAsync<Guid>(query);
        }
        /// <summary>
        /// Gets the bound invoice billing offices asynchronous.
        /// </summary>
        /// <param name="executionContext">The execution context.</param>
        /// <param name="invoiceFilterEntityType">Type of the invoice filter entity.</param>
        /// <param name="entityId">The entity identifier.</param>
        /// <returns></returns>
        /// <exception cref="ArgumentNullException">executionContext</exception>
        /// <exception cref="InvalidEnumArgumentException">invoiceFilterEntityType</exception>
        public Task<IEnumerable<IdentityField<Guid>>> GetBoundInvoiceBillingOfficesAsync(IExecutionContext executionContext,
            InvoiceEntities? invoiceFilterEntityType = null, Guid? entityId = null)
        {
            // The context is required because its ResourceId drives the
            // FT_AccessCheckBillingOffice access check in the query.
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }

            // The filter type is validated only when supplied; a null filter type skips the check
            // and adds no invoice condition.
            if (invoiceFilterEntityType.HasValue && !Enum.IsDefined(typeof(InvoiceEntities), invoiceFilterEntityType))
                throw new InvalidEnumArgumentException(nameof(invoiceFilterEntityType), (int)invoiceFilterEntityType.Value,
                    typeof(InvoiceEntities));

            // Although it is named a join clause, this text is appended inside the WHERE of the
            // EXISTS subquery, narrowing which invoices count toward an office.
            string innerJoinClause;

            // invoiceFilterEntityType is either InvoiceEntities.Customer or InvoiceEntities.Engagement
            if (invoiceFilterEntityType.HasValue && invoiceFilterEntityType == InvoiceEntities.Customer)
            {
                // Keeps only offices that hold a non-deleted invoice of the customer passed as
                // entityId.
                innerJoinClause = " AND i.CustomerId = @EntityId";
            }
            else if (invoiceFilterEntityType.HasValue && invoiceFilterEntityType == InvoiceEntities.Engagement)
            {
                // Keeps only offices that hold a non-deleted invoice of the engagement passed as
                // entityId.
                innerJoinClause = " AND i.EngagementId = @EntityId";
            }
            else
            {
                // Without a filter, or with any other defined InvoiceEntities value, every
                // accessible office holding at least one non-deleted invoice is listed.
                innerJoinClause = string.Empty;
            }

            // Returns the billing offices the user has access to
            // that hold at least one invoice
            var query = @"
     SELECT bo.BillingOfficeId 'Id', 
            bo.[Description] 'Name'
     FROM FT_AccessCheckBillingOffice(@ResourceId, 0) ac
        INNER JOIN BillingOffice bo WITH (NOLOCK) ON ac.BillingOfficeId = bo.BillingOfficeId
     WHERE EXISTS(SELECT TOP 1 1 FROM Invoice i WITH (NOLOCK) WHERE i.BillingOfficeId = ac.BillingOfficeId AND i.Deleted = 0x00
           " + innerJoinClause + @");
          ";

            // EntityId is sent even when it is null; the SQL references it only when one of the
            // two clauses above was chosen.
            var param = new { ResourceId = executionContext.ResourceId, EntityId = entityId };

            return this.GetIdentityFieldsAsync<Guid>(query, param);
        }

        /// <summary>
        /// Gets the bound invoice status asynchronous.
        /// </summary>
        /// <param name="executionContext">The execution context.</param>
        /// <param name="invoiceFilterEntityType">Type of the invoice filter entity.</param>
        /// <param name="entityId">The entity identifier.</param>
        /// <returns></returns>
        /// <exception cref="ArgumentNullException">executionContext</exception>
        /// <exception cref="InvalidEnumArgumentException">invoiceFilterEntityType</exception>
        public Task<IEnumerable<IdentityField<string>>> GetBoundInvoiceStatusesAsync(IExecutionContext executionContext,
            InvoiceEntities? invoiceFilterEntityType = null, Guid? entityId = null)
        {
            // The same argument checks as GetBoundInvoiceBillingOfficesAsync apply, and a null
            // filter type means no invoice restriction.
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }

            if (invoiceFilterEntityType.HasValue && !Enum.IsDefined(typeof(InvoiceEntities), invoiceFilterEntityType))
                throw new InvalidEnumArgumentException(nameof(invoiceFilterEntityType), (int)invoiceFilterEntityType.Value,
                    typeof(InvoiceEntities));

            // The chosen clause is pasted into both halves of the UNION below. In the credit-note
            // half, the alias i is the credit note's parent invoice, so a customer or engagement
            // filter applies through that invoice.
            string innerJoinClause;

            // invoiceFilterEntityType is either InvoiceEntities.Customer or InvoiceEntities.Engagement
            if (invoiceFilterEntityType.HasValue && invoiceFilterEntityType == InvoiceEntities.Customer)
            {
                innerJoinClause = " AND i.CustomerId = @EntityId";
            }
            else if (invoiceFilterEntityType.HasValue && invoiceFilterEntityType == InvoiceEntities.Engagement)
            {
                innerJoinClause = " AND i.EngagementId = @EntityId";
            }
            else
            {
                innerJoinClause = string.Empty;
            }

            // All this complication to get distinct Invoice Statuses that the user
            // has access to - so that we return Statuses even when they don't have any content
            var query = @"
          WITH CTE(InvoiceId)
    AS  (SELECT InvoiceId
         FROM AccessCheck_Invoice WITH(NOLOCK)
         WHERE ResourceId = @ResourceId
               AND Accessible = 0x1)
     SELECT invs.Code 'Id', 
            invs.[Description] 'Name'
     FROM Invoice i WITH(NOLOCK)
          INNER JOIN CTE cte ON i.InvoiceID = cte.InvoiceId
          INNER JOIN InvoiceStatus invs WITH(NOLOCK) ON i.[Status] = invs.Code
     WHERE i.Deleted = 0x00
           " + innerJoinClause + @"
     UNION
     SELECT invs.Code 'Id', 
            invs.[Description] 'Name'
     FROM CreditNotes cn WITH(NOLOCK)
          INNER JOIN Invoice i WITH(NOLOCK) ON cn.InvoiceId = i.InvoiceId
          INNER JOIN CTE cte ON i.InvoiceID = cte.InvoiceId
          INNER JOIN InvoiceStatus invs WITH(NOLOCK) ON cn.[Status] = invs.Code
     WHERE cn.Deleted = 0x00
            " + innerJoinClause + @"
     ORDER BY Name;
          ";

            // Both branches take accessible invoice ids from the CTE for @ResourceId. A status
            // used by both an invoice and a credit note appears once, because UNION removes
            // duplicate Id/Name pairs before the sort by name.
            var param = new { ResourceId = executionContext.ResourceId, EntityId = entityId };

            return this.GetIdentityFieldsAsync<string>(query, param);
        }
        /// <summary>
        /// Gets the bound request types asynchronous.
        /// </summary>
        /// <param name="executionContext">The execution context.</param>
        /// <param name="requestFilterEntityType">Type of the request filter entity.</param>
        /// <param name="entityId">The entity identifier.</param>
        /// <returns></returns>
        /// <exception cref="ArgumentNullException">executionContext</exception>
        /// <exception cref="InvalidEnumArgumentException">requestFilterEntityType</exception>
        public Task<IEnumerable<IdentityField<string>>> GetBoundRequestTypesAsync(IExecutionContext executionContext,
            RequestFilterEntityType requestFilterEntityType, Guid entityId)
        {
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }

            // Unlike the invoice lookups, the filter type is required here, so every call must
            // pass a defined RequestFilterEntityType.
            if (!Enum.IsDefined(typeof(RequestFilterEntityType), requestFilterEntityType))
                throw new InvalidEnumArgumentException(nameof(requestFilterEntityType), (int)requestFilterEntityType,
                    typeof(RequestFilterEntityType));

            // Each case contributes one or more AND conditions. Billing and TimeAndExpense filter
            // on RequestEntity columns, which is why the query adds that join only for those two.
            string whereClause;
            switch (requestFilterEntityType)
            {
                // Resource filters on the request's initiator rather than on an assignment.
                case RequestFilterEntityType.Resource:
                    whereClause = @"     AND r.Initiator = @EntityId";
                    break;
                case RequestFilterEntityType.Customer:
                    whereClause = @"     AND r.CustomerId = @EntityId";
                    break;
                case RequestFilterEntityType.Engagement:
                    whereClause = @"     AND r.EngagementId = @EntityId";
                    break;
                case RequestFilterEntityType.Product:
                    whereClause = @"     AND r.Product = @EntityId";
                    break;
                case RequestFilterEntityType.Billing:
                    // Billing matches request links of entity type P whose action is R, and UPPER
                    // makes the action test ignore letter case.
                    whereClause = @"     AND re.EntityId = @EntityId AND re.RequestEntityType = 'P'  AND UPPER(re.ACTION) = 'R' ";
                    break;
                case RequestFilterEntityType.TimeAndExpense:
                    // TimeAndExpense matches request links of entity type T regardless of action.
                    whereClause = @"     AND re.EntityId = @EntityId AND re.RequestEntityType = 'T' ";
                    break;
                // Any other defined member adds no entity filter, leaving only the access and
                // suspension conditions.
                default:
                    whereClause = string.Empty;
                    break;
            }

            // DISTINCT collapses the many requests that share a type into one Id/Name row.
            // Requests that FT_IsReqAvail reports as inaccessible are excluded, as are suspended
            // requests; a NULL Suspend counts as not suspended. The inner joins to Customer and
            // Engagement also drop requests lacking either.
            var query = @"
SELECT DISTINCT
       r.RequestType AS Id,
       rt.Description AS Name
FROM Request r WITH(NOLOCK)
     CROSS APPLY dbo.FT_IsReqAvail(@ResourceId, r.RequestId, r.HelpdeskId, r.QueueId, 0) acl 
     INNER JOIN Customer c WITH(NOLOCK) ON c.CustomerId = r.CustomerId
     INNER JOIN Engagement e WITH(NOLOCK) ON e.EngagementId = r.EngagementId
     " + ((requestFilterEntityType == RequestFilterEntityType.Billing || requestFilterEntityType == RequestFilterEntityType.TimeAndExpense) ? "INNER JOIN RequestEntity re WITH(NOLOCK) ON re.RequestId = r.RequestId" : string.Empty) + @"
     INNER JOIN RequestType rt WITH(NOLOCK) ON rt.Code = r.RequestType
WHERE acl.Accessible > 0 
" + whereClause + @"
     AND ISNULL(r.[Suspend], 0) = 0
ORDER BY rt.Description;";
            // ResourceId feeds FT_IsReqAvail, and EntityId is used only by the clause chosen
            // above.
            var param = new { ResourceId = executionContext.ResourceId, EntityId = entityId };

            return this.GetIdentityFieldsAsync<string>(query, param);
        }

        /// <summary>
        /// This query is made for get all the values exists in the Engagement table for the Status column.
        /// </summary>
        /// <param name="customerId"></param>
        /// <param name="resourceId"></param>
        /// <returns></returns>
        public Task<IEnumerable<IdentityField<string>>> GetContractStatusAsync(Guid customerId, Guid resourceId)
        {
            // Returns the distinct statuses of the customer's non-deleted engagements that the
            // resource can access, ignoring deleted status codes.
            var param = new { CustomerId = customerId, ResourceId = resourceId };
            var query = @"
SELECT DISTINCT 
       es.Code Id, 
       es.Description [Name]
FROM Engagement e WITH(NOLOCK)
     INNER JOIN EngagementStatus es WITH(NOLOCK) ON e.EngagementStatus = es.Code
                                                    AND es.Deleted = 0x0
     INNER JOIN dbo.AccessCheck_Engagement ae WITH(NOLOCK) ON e.EngagementId = ae.EngagementId
                                                              AND ae.ResourceId = @ResourceId
                                                              AND ae.Accessible = 0x01
WHERE e.CustomerId = @CustomerId
      AND e.Deleted = 0x0
ORDER BY es.Description;";
            return this.GetIdentityFieldsAsync<string>(query, param);
        }

        /// <summary>
        /// This query is made to get all the Statuses from Contract Status internal table.
        /// </summary>
        /// <returns></returns>
        public Task<IEnumerable<IdentityField<string>>> GetContractStatusesAsync()
        {
            // Unlike GetContractStatusAsync, this lists every non-deleted status whether or not
            // any engagement uses it.
            var query = @"
SELECT Code Id, 
       [Description] Name
FROM EngagementStatus WITH(NOLOCK)
WHERE Deleted = 0x0
ORDER BY [Description];";
            return this.GetIdentityFieldsAsync<string>(query);
        }

        /// <summary>
        /// Runs synchronously. The SQL passes through ParseQueryForTempDb with the resource and
        /// project ids before running, and only BillingOfficeId is bound as a parameter.
        /// </summary>
        public IEnumerable<FiscalPeriodDTO> GetFiscalPeriods(Guid billingOfficeId, Guid projectId, Guid resourceId)
        {
            // Nothing is awaited inside this scope, so the async-flow option is suppressed.
            using (this._connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress,
                TransactionScopeAsyncFlowOption.Suppress))
            using (var connection = this._connectionProvider.GetConnection())
            {
                // ToList materialises the rows before the using blocks dispose the connection.
                return connection.Query<FiscalPeriodDTO>(
                     FiscalPeriods.ParseQueryForTempDb(resourceId, projectId, true),
                    new { BillingOfficeId = billingOfficeId }).ToList();
            }
        }

        /// <summary>
        /// Returns FiscalPeriodFilterDTO rows from FiscalPeriodsFilter, running the query text
        /// unchanged without ParseQueryForTempDb.
        /// </summary>
        public async Task<IEnumerable<FiscalPeriodFilterDTO>> GetFiscalPeriodsAsync(Guid fpBillingOfficeId)
        {
            // Async flow is enabled because the scope stays open across the await below.
            using (this._connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Enabled))
            using (var connection = this._connectionProvider.GetConnection())
            {
                return (await connection.QueryAsync<FiscalPeriodFilterDTO>(
                        FiscalPeriodsFilter,
                            new { FPBillingOfficeId = fpBillingOfficeId })).ToList();
            }
        }

        /// <summary>
        /// Pairs with FiscalPeriodsForRsw and passes AlbezoEntity.Resource to ParseQueryForTempDb
        /// where GetFiscalPeriods passes a project id.
        /// </summary>
        public IEnumerable<FiscalPeriodDTO> GetFiscalPeriodsForRsw(Guid billingOfficeId, Guid resourceId)
        {
            using (this._connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress,
                TransactionScopeAsyncFlowOption.Suppress))
            using (var connection = this._connectionProvider.GetConnection())
            {
                return connection.Query<FiscalPeriodDTO>(
                     FiscalPeriodsForRsw.ParseQueryForTempDb(resourceId, AlbezoEntity.Resource, true),
                    new { BillingOfficeId = billingOfficeId }).ToList();
            }
        }

        /// <summary>
        /// This query is made to fill the Line of business dropdown from the 
        /// LineOfBusiness internal table
        /// </summary>
        /// <returns></returns>
        public Task<IEnumerable<IdentityField<Guid>>> GetLineOfBusinessesAsync()
        {
            // Lists non-deleted lines of business ordered by description as Guid-keyed Id/Name
            // pairs.
            var query = @"
SELECT Code Id, 
       [Description] Name
FROM LineOfBusiness WITH(NOLOCK)
WHERE Deleted = 0x0
ORDER BY [Description];";

            return this.GetIdentityFieldsAsync<Guid>(query);
        }

        /// <summary>
        /// This query is made to populate Opportunity status dropdown list
        /// for the Request Resolution page.
        /// </summary>
        /// <param name="executionContext"></param>
        /// <param name="entityType"></param>
        /// <param name="entityId"></param>
        /// <returns></returns>
        public Task<IEnumerable<IdentityField<Guid>>> GetOpportunityStatusAsync(IExecutionContext executionContext, OpportunityFilterEntityType entityType, Guid entityId)
        {
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }

            // Only Customer and Request change the SQL below. Any other defined type returns the
            // status of every accessible, non-deleted opportunity.
            if (!Enum.IsDefined(typeof(OpportunityFilterEntityType), entityType))
                throw new InvalidEnumArgumentException(nameof(entityType), (int)entityType,
                    typeof(OpportunityFilterEntityType));

            // For Request, the RequestEntity join keeps opportunities linked to request @EntityId
            // with entity type O and action C. For Customer, the WHERE filter keeps that
            // customer's opportunities. Deleted statuses are dropped in the join, and DISTINCT
            // leaves one row per status.
            var query = @"
SELECT  DISTINCT os.Code AS Id,
                  os.DESCRIPTION AS Name
FROM    Opportunity o WITH (NOLOCK)
        INNER JOIN OpportunityStatus os WITH (NOLOCK)
            ON os.Code = o.Status
                AND os.Deleted = 0x0
        INNER JOIN AccessCheck_Opportunity ao WITH (NOLOCK)
            ON o.OpportunityId = ao.OpportunityID
                AND ao.ResourceID = @LoggedInUserId
                AND ao.Accessible = 0x1
        " + (entityType == OpportunityFilterEntityType.Request ? @"
INNER JOIN RequestEntity re WITH (NOLOCK) 
    ON re.RequestId = @EntityId
        AND re.EntityId = o.OpportunityId
        AND re.RequestEntityType = 'O'
        AND re.Action = 'C'" : string.Empty) + @"
WHERE   o.Deleted = 0x0
        " + (entityType == OpportunityFilterEntityType.Customer ? @"AND o.CustomerId = @EntityId" : string.Empty) + @" 
ORDER BY os.DESCRIPTION
";


            // The SQL names the user parameter @LoggedInUserId, so this property name must match
            // it.
            var param = new { LoggedInUserId = executionContext.ResourceId, EntityId = entityId };
            return this.GetIdentityFieldsAsync<Guid>(query, param);
        }

        public IEnumerable<TblPNDColumnMappingDTO> GetPNDColumnMappings(PNDUnit pndUnit)
        {
            // The unit becomes the letter stored in TblColumnDefinitionPND: "D" days, "F" FTEs
            // and Percentage, "H" hours; any unlisted unit falls back to "H" like Hours.
            var pndUnitString = string.Empty;
            switch (pndUnit)
            {
                case PNDUnit.Days:
                    pndUnitString = "D"; break;
                case PNDUnit.Hours:
                    pndUnitString = "H"; break;
                case PNDUnit.FTEs:
                case PNDUnit.Percentage:
                    pndUnitString = "F";
                    break;
                default:
                    pndUnitString = "H";
                    break;
            }

            // The letter chosen above is bound as @PNDUnit, and each call queries the table again.
            using (this._connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
            using (var connection = this._connectionProvider.GetConnection())
            {
                return connection.Query<TblPNDColumnMappingDTO>(
                        PNDColumnMapping, new { PNDUnit = pndUnitString })
                    .ToList();
            }
        }

        /// <summary>
        /// This query is made to fill the Project status dropdown list for 
        /// various screens where its needed. It is querying Project external 
        /// table and cte based on the Project status.
        /// </summary>
        /// <param name="executionContext"></param>
        /// <param name="entityType"></param>
        /// <param name="entityId"></param>
        /// <returns></returns>
        public Task<IEnumerable<IdentityField<string>>> GetProjectStatusAsync(IExecutionContext executionContext,
            RelatedProjectEntityType? entityType = null, Guid? entityId = null)
        {
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }

            // entityType is optional; when it is null, neither the Request join nor a WHERE filter
            // is added, so every accessible non-deleted project counts.
            if (entityType.HasValue && !Enum.IsDefined(typeof(RelatedProjectEntityType), entityType))
                throw new InvalidEnumArgumentException(nameof(entityType), (int)entityType.Value,
                    typeof(RelatedProjectEntityType));

            var query = @"
WITH cte_ProjectStatus(Code,DESCRIPTION)
    AS (SELECT 'A',
            dbo.F_GetStringLookUp(@Language,'66052',@Itd)
        UNION ALL
        SELECT 'C',
            dbo.F_GetStringLookUp(@Language,'66053',@Itd)
        UNION ALL
        SELECT 'I',
            dbo.F_GetStringLookUp(@Language,'66054',@Itd)
        UNION ALL
        SELECT 'R',
            dbo.F_GetStringLookUp(@Language,'66055',@Itd))
SELECT  DISTINCT ps.Code AS Id,
                 ps.DESCRIPTION AS Name
FROM    Project p WITH (NOLOCK)
        INNER JOIN cte_ProjectStatus ps WITH (NOLOCK)
            ON ps.Code = p.ProjectStatus
        INNER JOIN AccessCheck_Project ap WITH (NOLOCK)
            ON p.ProjectId = ap.ProjectID
                AND ap.ResourceID = @LoggedInUserId
                AND ap.Accessible = 0x1
        " + ((entityType != null && entityType == RelatedProjectEntityType.Request) ? @"
INNER JOIN RequestEntity re WITH (NOLOCK) 
    ON re.RequestId = @EntityId
        AND re.EntityId = p.ProjectId
        AND re.RequestEntityType = 'P'
        AND re.Action = 'C'" : string.Empty) +
              @"
WHERE   p.Deleted = 0x0
        " + ((entityType != null && entityType == RelatedProjectEntityType.Customer) ? @"AND p.Customerid = @EntityId" :
              (entityType != null && entityType == RelatedProjectEntityType.Engagement) ? @"AND p.EngagementId = @EntityId" :
              (entityType != null && entityType == RelatedProjectEntityType.Opportunity) ? @"AND p.OpportunityId = @EntityId" : string.Empty) + @" 
ORDER BY ps.DESCRIPTION
";


            // A null entityId becomes the default Guid through GetValueOrDefault. Language and Itd
            // feed the status caption lookups in the CTE.
            var param = new { LoggedInUserId = executionContext.ResourceId, EntityId = entityId.GetValueOrDefault(), Language = executionContext.Language, Itd = executionContext.IsItd };
            return this.GetIdentityFieldsAsync<string>(query, param);
        }

        /// <summary>
        /// This query is made for fill Priority dropdown in the Create and View service screen.
        /// </summary>
        /// <returns></returns>
        public Task<IEnumerable<IdentityField<Guid>>> GetRequestPrioritiesAsync()
        {
            // Lists non-deleted request priorities ordered by description as Guid-keyed pairs.
            var query = @"
SELECT Code AS Id, 
       [Description] AS Name
FROM RequestPriority WITH(NOLOCK)
WHERE Deleted = 0x0
ORDER BY [Description];
";
            return this.GetIdentityFieldsAsync<Guid>(query);
        }
        /// <summary>
        /// This query is made for filling Queue dropdown in the Create and View Request window.
        /// </summary>
        /// <returns></returns>
        public Task<IEnumerable<IdentityField<Guid>>> GetRequestQueuesAsync(IExecutionContext executionContext)
        {
            // The context is checked before its ResourceId is read for the access test.
            executionContext.ArgumentIsNotNull(nameof(executionContext));

            var param = new { ResourceID = executionContext.ResourceId };
            // A queue is listed when at least one of its requests is accessible to the resource.
            // The CROSS APPLY with TOP 1 keeps a request only if some access row qualifies,
            // DISTINCT removes repeats from several requests in the same queue, and deleted queues
            // are skipped.
            var query = @"
SELECT DISTINCT rq.QueueId AS Id, rq.QueueName AS Name
FROM Request r WITH (NOLOCK)
INNER JOIN Queue rq WITH (NOLOCK) on r.QueueId = rq.QueueId AND rq.Deleted = 0x0
CROSS APPLY (
    SELECT TOP 1 1 AS Counter FROM AccessCheck_Request ac WITH (NOLOCK)
    WHERE ac.RequestId = r.RequestId AND ac.ResourceId = @ResourceId AND ac.Accessible > 0
) tt
ORDER BY rq.QueueName;";

            return this.GetIdentityFieldsAsync<Guid>(query, param);
        }

        /// <summary>
        /// This query is made for filling type dropdown in the Create and View Request window.
        /// </summary>
        /// <returns></returns>
        public Task<IEnumerable<IdentityField<string>>> GetRequestTypesAsync()
        {
            // Lists non-deleted request types with string codes, ordered by description.
            var query = @"
SELECT Code AS Id, 
       [Description] AS Name
FROM RequestType WITH(NOLOCK)
WHERE Deleted = 0x0
ORDER BY [Description];
";
            return this.GetIdentityFieldsAsync<string>(query);
        }

        /// <summary>
        /// Merges three sources: the fixed ResourceMatchFields rows, shared UDFs whose own alias is
        /// a resource code or text, and the resource members named inside other shared UDFs'
        /// TargetAliasNames.
        /// </summary>
        public IEnumerable<ResourceMatchFieldDTO> GetResourceMatchFields(IExecutionContext executionContext)
        {
            executionContext.ArgumentIsNotNull(nameof(executionContext));

            List<ResourceMatchFieldDTO> resourceMatchFieldList;
            using (this._connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
            using (var connection = this._connectionProvider.GetConnection())
            {
                // Language and Itd are the only parameters this query uses.
                resourceMatchFieldList = connection
                    .Query<ResourceMatchFieldDTO>(ResourceMatchFields,
                        new { executionContext.Language, Itd = executionContext.IsItd }).ToList();

                // Calls GetRSWColumnDefinitions while this method's connection is still open; that
                // call opens its own scope and connection for the Shared fragment with UDFs
                // included.
                var sharedColumnDefinitions = this.GetRSWColumnDefinitions(executionContext, "Shared", true);

                // Selects shared items that are themselves resource UDFs, using a case-insensitive
                // prefix test on the alias.
                var sharedOrgLevelsUDFColumns = sharedColumnDefinitions.Where(x =>
                    x.AliasName.StartsWith("ResourceCode", StringComparison.OrdinalIgnoreCase) ||
                    x.AliasName.StartsWith("ResourceText", StringComparison.OrdinalIgnoreCase));

                foreach (var column in sharedOrgLevelsUDFColumns)
                {
                    // An office-specific item gets its office id appended after an underscore.
                    // Guid.ToString() gives the lowercase hyphenated form, the same shape the SQL
                    // builds in TargetAliasNames, so alias ResourceCode1 with office id g becomes
                    // ResourceCode1_g.
                    resourceMatchFieldList.Add(new ResourceMatchFieldDTO()
                    {
                        Entity = "Resource",
                        AliasName = column.BillingOfficeId == Guid.Empty ? column.AliasName : $"{column.AliasName}_{column.BillingOfficeId.ToString()}",
                        Caption = column.Caption
                    });
                }

                // Selects shared items whose member list mentions a resource code or text
                // anywhere. The split below keeps only the members that begin with those prefixes,
                // and each already carries its office suffix from the SQL.
                var nonSharedOrgLevelsUDFColumns = sharedColumnDefinitions.Where(x =>
                    x.TargetAliasNames.IndexOf("ResourceCode", StringComparison.OrdinalIgnoreCase) >= 0 ||
                    x.TargetAliasNames.IndexOf("ResourceText", StringComparison.OrdinalIgnoreCase) >= 0
                );
                foreach (var column in nonSharedOrgLevelsUDFColumns)
                {
                    // Each qualifying member becomes its own entry with the shared item's caption,
                    // so one shared field can yield several resource entries with the same
                    // caption.
                    column.TargetAliasNames.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries)
                        .Where(x => x.StartsWith("ResourceCode", StringComparison.OrdinalIgnoreCase) || x.StartsWith("ResourceText", StringComparison.OrdinalIgnoreCase))
                        .ForEach(x =>
                        {
                            resourceMatchFieldList.Add(new ResourceMatchFieldDTO()
                            {
                                Entity = "Resource",
                                AliasName = x,
                                Caption = column.Caption
                            });
                        });
                }
            }
            // Sorts by caption again, because the UDF entries were added after the SQL's own ORDER
            // BY; an empty list is returned as is.
            return resourceMatchFieldList.Any() ? resourceMatchFieldList.OrderBy(x => x.Caption).ToList() : resourceMatchFieldList;
        }
        /// <summary>
        /// Returns the RSW column definitions for entityType; includeUdfs adds the UDF fragment
        /// that GetQuery picks for that type.
        /// </summary>
        public IEnumerable<ColumnDefinitionDTO> GetRSWColumnDefinitions(IExecutionContext executionContext, string entityType, bool includeUdfs)
        {
            var 
                columnDefinitions = new List<ColumnDefinitionDTO>();
            using (this._connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
            using (var connection = this._connectionProvider.GetConnection())
            {
                // GetQuery assembles the full batch; the branch below runs it only when text was
                // produced.
                var queryString = this.GetQuery(entityType, includeUdfs);
                if (queryString != string.Empty)
                {
                    // entityType is bound as @Entity exactly as passed. The batch passes through
                    // ParseQueryForTempDb with the resource id and AlbezoEntity.Resource, and
                    // ResourceId also feeds the FT_IsUDFAvail checks.
                    columnDefinitions = connection.Query<ColumnDefinitionDTO>(
                        queryString.ParseQueryForTempDb(executionContext.ResourceId, AlbezoEntity.Resource, true),
                        new { Language = executionContext.Language, Itd = executionContext.IsItd, ResourceId = executionContext.ResourceId, Entity = entityType }).ToList();
                }
            }
            return columnDefinitions;
        }
        /// <summary>
        /// This query is made to fill Sales status drop down list on the 
        /// view/create/resolve pages.
        /// </summary>
        /// <returns></returns>
        public Task<IEnumerable<IdentityField<string>>> GetSalesStatusAsync()
        {
            var query = @"
SELECT Code Id, 
       [Description] Name
FROM SalesStatus WITH(NOLOCK)
WHERE Deleted = 0x0
ORDER BY [Description];
";
            return this.GetIdentityFieldsAsync<string>(query);
        }

        /// <summary>
        /// Gets the resource request billing roles using BillingOfficeId and EngagementId
        /// </summary>
        /// <param name="billingOfficeId"></param>
        /// <param name="engagementId"></param>
        /// <returns></returns>
        public IEnumerable<IdentityField<Guid>> GetResourceRequestBillingRolesAsync(Guid billingOfficeId, Guid engagementId)
        {
            // Lists the roles of active, non-request-only billing rates on the engagement,
            // restricted to the given billing office and ordered by role description. The rows are
            // returned as a list.
            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
            using (var connection = _connectionProvider.GetConnection())
            {
                return connection.Query<IdentityField<Guid>>(@"
SELECT br.BillingRoleId Id, br.[Description] [Name]
FROM BillingRatesEffectiveDates bred WITH (NOLOCK) 
INNER JOIN BillingRole br WITH (NOLOCK) ON bred.BillingRoleId = br.BillingRoleId 
WHERE bred.EngagementId = @EngagementId 
    AND bred.Active = 0x01 
    AND bred.RequestOnly = 0x00 
    AND br.BillingOfficeId = @BillingOfficeId
ORDER BY br.[Description] ",
                new
                {
                    BillingOfficeId = billingOfficeId,
                    EngagementId = engagementId
                }).ToList();
            }
        }

        /// <summary>
        /// Gets the results of the query and returns list of identity fields.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="query"></param>
        /// <param name="param"></param>
        /// <returns></returns>
        private async Task<IEnumerable<IdentityField<T>>> GetIdentityFieldsAsync<T>(string query, object param = null)
        {
            // Shared by every lookup that returns Id/Name pairs. Each caller aliases its columns
            // Id and Name so that Dapper's by-name mapping fills IdentityField<T>, and passes an
            // anonymous parameter object or none.
            using (this._connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Enabled))
            using (var connection = this._connectionProvider.GetConnection())
            {
                // ConfigureAwait(false) resumes without the caller's context, and ToList buffers
                // the rows so nothing is read after the using blocks dispose the connection.
                return (await connection.QueryAsync<IdentityField<T>>(query, param).ConfigureAwait(false)).ToList();
            }
        }
        /// <summary>
        /// Picks which SELECT fragments make up the RSW column query for one entity type.
        /// </summary>
        private string GetQuery(string entityType, bool includeUdfs)
        {
            // These two fragments are always included. Each fragment returns the same seven
            // columns in the same order (Entity, AliasName, Caption, DataType, IsMultiValues,
            // TargetAliasNames, BillingOfficeId), which UNION requires.
            var query = new List<string>() { RSWEntityAllColumns, RSWEntityColumns };
            // Entity-type names are compared case-insensitively. With includeUdfs false or an
            // empty entity type, no UDF fragment is added.
            if (includeUdfs && entityType != string.Empty)
            {
                if (entityType.Equals("shared", StringComparison.OrdinalIgnoreCase))
                {
                    query.Add(RSWSharedUDFColumns);
                }
                else if (entityType.Equals("engagement", StringComparison.OrdinalIgnoreCase))
                {
                    query.Add(RSWEngagementUDFColumns);
                }
                else
                {
                    query.Add(RSWEntityUDFColumns);
                }
            }
            // The outer batch sets IsUnique on each row: 0 for Entity 'Entity', 1 for Task or
            // Resource, otherwise 0 when the alias occurs more than once among RSW-ready columns
            // of entities on @EntityLevel. For example, an alias present in three entities on that
            // level gets count 3 and IsUnique 0. An alias with no entry in that HAVING list falls
            // back to 1 through ISNULL and is unique.
            return query.Any() == false ? "" : string.Format(RSWColumnParameters, string.Join(" UNION ", query));
        }
    }
}
