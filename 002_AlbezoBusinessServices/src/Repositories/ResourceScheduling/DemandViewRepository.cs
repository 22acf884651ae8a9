/*
 * Persists demand grid views and their columns in SQL Server through Dapper, and reads them back
 * as DemandViewModel objects that carry captions, widths, data providers and visibility flags. Add
 * and Update write the view row, replace all of its column rows and adjust the user's default view
 * in one batch, and then reload the result through GetView. Get and GetView share GetViews, which
 * runs one large query returning two result sets: columns first, then views. Deleting repoints
 * defaults to a fixed view id before removing the view's rows.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Transactions;
using Albezo.CommonServices;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models;
using Albezo.WebApi.Models.ResourceScheduling;
using Dapper;
using Albezo.BusinessServices.ResourceScheduling;

namespace Albezo.BusinessServices.Repositories.ResourceScheduling
{
    /// <summary>
    /// Keeps no state apart from the connection provider and a fixed fallback view id, so each
    /// public call opens and disposes its own connection.
    /// </summary>
    public class DemandViewRepository : IDemandViewRepository
    {
        /// <summary>
        /// Supplies a new connection for each call, plus the transaction scope used for reads.
        /// </summary>
        private readonly IConnectionProvider _connectionProvider;
        /// <summary>
        /// Acts as the fallback default view. GetViewQuery seeds it into RMVDefaults for a resource
        /// on first read, Delete repoints defaults to it, and Update restores it when a view stops
        /// being the user's default.
        /// </summary>
        private readonly Guid _defaultViewId = new Guid("F46B6EF2-7331-488F-81EC-9A59ADE71090");

        private const string AddViewQuery = @"
DECLARE @Date DATETIME = getdate();
INSERT INTO [dbo].[RMVView] (
    ViewId, 
    Name, 
    ResourceId, 
    SystemDefined, 
    Shared,  
    CreatedOn, 
    CreatedBy, 
    UpdatedOn, 
    UpdatedBy,
    IsRSWReady
) VALUES (
    @ViewId, 
    @Name, 
    @ResourceId, 
    @SystemDefined, 
    @Shared,  
    @Date, 
    @UserId, 
    @Date, 
    @UserId,
    1
);";

        private const string AddViewColumnQuery = @"
DELETE FROM RMVViewColumn WHERE ViewId = @ViewId;
INSERT INTO [dbo].[RMVViewColumn] (
    ViewId, 
    ViewColumnId,
    ColumnOrder, 
    Frozen, 
    GroupBy, 
    AliasName, 
    OperandCode, 
    EntityLevel, 
    DisplayOnGroupLevel, 
    ItemDataType,
    OrderBy,
    BillingOfficeId,
    CreatedOn, 
    CreatedBy, 
    UpdatedOn, 
    UpdatedBy
)
VALUES
{0};";

        private const string GetViewQuery = @"
SET NOCOUNT ON;
DECLARE @NullId UNIQUEIDENTIFIER = '00000000-0000-0000-0000-000000000000';
DECLARE @t TABLE(ViewId UNIQUEIDENTIFIER);
DECLARE @PNDSetting CHAR(1)= REPLACE(dbo.F_GetEntityUnitUsedByResource(@ResourceId, 'RMV'), 'F', 'H');
DECLARE @EngagementCaption NVARCHAR(255), @ResourceCaption NVARCHAR(255), @Caption61304 NVARCHAR(1024), @Caption61305 NVARCHAR(1024), @Caption61306 NVARCHAR(1024), @RequestedResourceCaption NVARCHAR(1024), @BilledToEngagementFixedFeeCaption NVARCHAR(1024);
SELECT @ResourceCaption = [dbo].[F_GetCaption](@language, 'SingularTitle', 'Resource', @itd);
SELECT @EngagementCaption = [dbo].[F_GetCaption](@language, 'SingularTitle', 'Engagement', @itd);
SELECT @Caption61304 = [dbo].[F_GetStringLookUp](@language, 61304, @itd);
SELECT @Caption61305 = [dbo].[F_GetStringLookUp](@language, 61305, @itd);
SELECT @Caption61306 = [dbo].[F_GetStringLookUp](@language, 61306, @itd);
SELECT @RequestedResourceCaption = REPLACE([dbo].[F_GetStringLookUp](@language, 60004, @itd), 'ÿxÿ', @ResourceCaption);
SELECT @BilledToEngagementFixedFeeCaption = REPLACE([dbo].[F_GetStringLookUp](@Language, 60011, @ITD), 'ÿxÿ', @EngagementCaption);
IF NOT EXISTS(SELECT TOP 1 1 FROM [dbo].[RMVDefaults] WITH (NOLOCK) WHERE ResourceId = @ResourceId)
BEGIN
    INSERT INTO [dbo].[RMVDefaults] (ResourceId, ViewId, FilterId)
    VALUES (@ResourceId, @DefaultViewId, @NullId);
END 
INSERT INTO @t
       SELECT v.ViewId
       FROM RMVView v WITH (NOLOCK)
       WHERE v.IsRSWReady = 0x01
             AND (v.ResourceId = @ResourceId
                  OR v.Shared = 0x01)
             {0};

DECLARE @Columns TABLE (
	AliasName VARCHAR(255), 
	Title VARCHAR(255), 
	EntityLevel VARCHAR(255), 
	Providers VARCHAR(5000), 
	IsMultiValues BIT, 
	ViewId UNIQUEIDENTIFIER, 
	BillingOfficeId UNIQUEIDENTIFIER, 
	IsHidden BIT);
	
With hiddenColumns (ViewId,
			EntityLevel, 
			AliasName,
			IsHidden)
	AS (SELECT DISTINCT
                v.ViewId,
				v.EntityLevel, 
				v.AliasName,
				1
		FROM RMVViewColumn v WITH (NOLOCK)
        INNER JOIN @t t ON v.ViewId = t.ViewId
        INNER JOIN RMVColumnDefinition cd WITH (NOLOCK) ON v.AliasName = cd.AliasName
        INNER JOIN RMVEntityLevel el WITH (NOLOCK) ON v.EntityLevel = el.[Level]
                                                    AND el.Entity = cd.Entity
		INNER JOIN CPMetadata cm WITH (NOLOCK) ON cm.Entity = CASE WHEN el.Entity = 'ProjectedResource' THEN 'Engagement' 
																WHEN el.Entity = 'OpportunityService' THEN 'Opportunity' 
																WHEN el.Entity = 'RequestDemand' THEN 'Request' 
																ELSE el.Entity END
															AND cd.MetadataField = cm.Field
															AND cm.Hidden = '1' 
	)
INSERT INTO @Columns
SELECT DISTINCT
    rmv.AliasName,
    REPLACE(CASE
                WHEN rmv.PageContentId = 60004
                THEN @RequestedResourceCaption
                WHEN rmv.PageContentId = 60011
                THEN @BilledToEngagementFixedFeeCaption
                ELSE dbo.[F_GetStringLookUp](@language, rmv.PageContentId, @itd)
            END, ':', '') Title,
    el.[Level],
    ISNULL(STUFF(
                (
                    SELECT DISTINCT
                            '|'+ISNULL(p.ProviderEntity, rm.Entity)+'_'+ISNULL(p.Provider, rm.TableName)+':'+rm.ColumnSchema
                    FROM RMVColumnDefinition rm WITH (NOLOCK)
                            INNER JOIN RMVEntityLevel el2 WITH (NOLOCK) ON el2.Entity = rm.Entity
							LEFT OUTER JOIN RSWDataProviderMappings p WITH (NOLOCK) ON p.AliasName = rm.AliasName
								AND p.ProviderEntity = rm.Entity
								AND p.Provider <> ''
                    WHERE el.[Level] = el2.[Level]
                            AND rm.AliasName = rmv.AliasName
                            AND rm.ColumnSchema != '' FOR XML PATH('')
                ), 1, 1, ''), '') Providers,
				cd.IsMultiValuesColumn IsMultiValues,
                v.ViewId,
                v.BillingOfficeId,
				CAST(ISNULL(hd.IsHidden, 0) AS BIT) IsHidden
FROM RMVViewColumn v WITH (NOLOCK)
    INNER JOIN @t t ON v.ViewId = t.ViewId
    INNER JOIN RMVColumnDefinitionPND rmv WITH (NOLOCK) ON v.AliasName = rmv.AliasName
    INNER JOIN RMVColumnDefinition cd WITH (NOLOCK) ON v.AliasName = cd.AliasName
															AND rmv.Entity = cd.Entity
    INNER JOIN RMVEntityLevel el WITH (NOLOCK) ON v.EntityLevel = el.[Level]
                                                AND (el.Entity = rmv.Entity
                                                        OR rmv.Entity = 'ALL')
	LEFT OUTER JOIN hiddenColumns hd WITH (NOLOCK) ON v.ViewId = hd.ViewId
							AND v.AliasName = hd.AliasName
							AND v.EntityLevel = hd.EntityLevel
WHERE PNDSetting = ''
    OR PNDSetting = @PNDSetting;

--Get user preference data from server side cookie.
DECLARE @ObjId VARCHAR(500)= 'ViewColumnSettings';
DECLARE @cookieColumnData TABLE
(ViewId    UNIQUEIDENTIFIER,
 AliasName VARCHAR(255),
 Width     INTEGER
);
WITH CookieCTE(ViewId,
               CookieData)
     AS (SELECT CAST(c.ObjId2 AS UNIQUEIDENTIFIER) ViewId,
                CAST(c.XMLStr AS XML) CookieData
         FROM Cookies c WITH (NOLOCK)
              INNER JOIN @t t ON t.ViewId = CAST(c.ObjId2 AS UNIQUEIDENTIFIER)
         WHERE ObjId = @ObjId
               AND Rid = @ResourceId)
     INSERT INTO @cookieColumnData
            SELECT ViewId,
                   [columns].col.value('(@name)[1]', 'varchar(255)') Name,
                   [columns].col.value('(@width)[1]', 'int') Width
            FROM CookieCTE c
                 CROSS APPLY c.CookieData.nodes('root/columns/col') [columns](col);
WITH sharedUdf(SourceUDFItem,
		SourceBillingOfficeId,
		UDFItem, 
		BillingOfficeId,
		IsHidden)
	AS (
			 SELECT vc.AliasName SourceUDFItem,  vc.BillingOfficeId SourceBillingOfficeId, usf.Item UDFItem, usf.BillingOfficeId BillingOfficeId,
				CASE WHEN cm1.Hidden = '1' OR a.Access = 0 OR td.UnUsed = 0x1 OR td1.UnUsed = 0x1 THEN 1 ELSE 0 END IsHidden
                FROM RMVView v WITH (NOLOCK)
                INNER JOIN RMVViewColumn vc WITH (NOLOCK) ON v.ViewId = vc.ViewId AND vc.BillingOfficeId IS NULL {0} 
                INNER JOIN TitleDefinition td WITH (NOLOCK) ON vc.AliasName = td.Item 
                INNER JOIN UDFSharedFields usf WITH (NOLOCK) ON usf.SharedItem = td.Item AND usf.Deleted = 0x0 AND usf.SharedBillingOfficeId IS NULL
                                AND td.TitleDefinitionType IN ('OpportunityCode', 'ProjectCode', 'RequestCode', 'ResourceCode', 'TaskCode', 'TaskAssignmentCode', 'ResourceRequestCode',
                                                                'OpportunityText', 'ProjectText','RequestText', 'ResourceText', 'TaskText', 'TaskAssignmentText', 'ResourceRequestText')

                INNER JOIN TitleDefinition td1 WITH (NOLOCK) ON usf.Item = td1.Item AND usf.BillingOfficeId IS NULL
                                AND td1.TitleDefinitionType IN ('OpportunityCode', 'ProjectCode', 'RequestCode', 'ResourceCode', 'TaskCode', 'TaskAssignmentCode', 'ResourceRequestCode',
                                                                'OpportunityText', 'ProjectText','RequestText', 'ResourceText', 'TaskText', 'TaskAssignmentText', 'ResourceRequestText')
                INNER JOIN CPMetadata cm1 WITH (NOLOCK) ON td1.Item = (cm1.Entity + cm1.Field) 
			 CROSS APPLY [dbo].[FT_IsUDFAvail](@ResourceId, td1.TitleDefinitionType, td1.Item, '') a
                UNION
			 SELECT vc.AliasName,  vc.BillingOfficeId, usf.Item, usf.BillingOfficeId,
				CASE WHEN cm1.Hidden = '1' OR a.Access = 0 OR td.UnUsed = 0x1 OR ec1.UnUsed = 0x1 THEN 1 ELSE 0 END IsHidden
                FROM RMVView v WITH (NOLOCK)
                INNER JOIN RMVViewColumn vc WITH (NOLOCK) ON v.ViewId = vc.ViewId AND vc.BillingOfficeId IS NULL {0} 
                INNER JOIN TitleDefinition td WITH (NOLOCK) ON vc.AliasName = td.Item 
                                AND td.TitleDefinitionType IN ('OpportunityCode', 'ProjectCode', 'RequestCode', 'ResourceCode', 'TaskCode', 'TaskAssignmentCode', 'ResourceRequestCode',
                                                                'OpportunityText', 'ProjectText','RequestText', 'ResourceText', 'TaskText', 'TaskAssignmentText', 'ResourceRequestText')
                INNER JOIN UDFSharedFields usf WITH (NOLOCK) ON usf.SharedItem = td.Item AND usf.Deleted = 0x0 AND usf.SharedBillingOfficeId IS NULL
					    AND usf.BillingOfficeId IS NOT NULL
                INNER JOIN BillingOffice bo1 WITH (NOLOCK) ON usf.BillingOfficeId = bo1.BillingOfficeId AND bo1.Deleted = 0x0
                INNER JOIN EngagementCodes ec1 WITH (NOLOCK) ON bo1.BillingOfficeId = ec1.BillingOfficeId AND usf.Item = ec1.EngagementCodeId 
                                AND ec1.Deleted = 0x0 
                INNER JOIN CPMetadata cm1 WITH (NOLOCK) ON ec1.EngagementCodeId = (cm1.Entity + cm1.Field)
			 CROSS APPLY [dbo].[FT_IsUDFAvail](@ResourceId,  ec1.BillingOfficeId, ec1.EngagementCodeId,  '') a
                UNION
                SELECT vc.AliasName, vc.BillingOfficeId, usf.Item, usf.BillingOfficeId,
				CASE WHEN cm1.Hidden = '1' OR a.Access = 0 OR td1.UnUsed = 0x1 THEN 1 ELSE 0 END IsHidden
                FROM RMVView v WITH (NOLOCK)
                INNER JOIN RMVViewColumn vc WITH (NOLOCK) ON v.ViewId = vc.ViewId {0} 
                INNER JOIN BillingOffice bo WITH (NOLOCK) ON vc.BillingOfficeId = bo.BillingOfficeId
                INNER JOIN EngagementCodes ec WITH (NOLOCK) ON bo.BillingOfficeId = ec.BillingOfficeId AND vc.AliasName = ec.EngagementCodeId
                INNER JOIN UDFSharedFields usf WITH (NOLOCK) ON ec.BillingOfficeId = usf.SharedBillingOfficeId AND ec.EngagementCodeId = usf.SharedItem AND usf.Deleted = 0x0 AND usf.BillingOfficeId IS NULL
                INNER JOIN TitleDefinition td1 WITH (NOLOCK) ON td1.Item = usf.Item
                                AND td1.TitleDefinitionType IN ('OpportunityCode', 'ProjectCode', 'RequestCode', 'ResourceCode', 'TaskCode', 'TaskAssignmentCode', 'ResourceRequestCode',
                                                                'OpportunityText', 'ProjectText','RequestText', 'ResourceText', 'TaskText', 'TaskAssignmentText', 'ResourceRequestText')
                INNER JOIN CPMetadata cm1 WITH (NOLOCK) ON td1.Item = (cm1.Entity + cm1.Field) 
			 CROSS APPLY [dbo].[FT_IsUDFAvail](@ResourceId, td1.TitleDefinitionType, td1.Item, '') a
                UNION
                SELECT vc.AliasName, vc.BillingOfficeId, usf.Item, usf.BillingOfficeId,
				CASE WHEN cm1.Hidden = '1' OR a.Access = 0 OR ec1.UnUsed = 0x1 THEN 1 ELSE 0 END IsHidden
                FROM RMVView v WITH (NOLOCK)
                INNER JOIN RMVViewColumn vc WITH (NOLOCK) ON v.ViewId = vc.ViewId {0} 
                INNER JOIN BillingOffice bo WITH (NOLOCK) ON vc.BillingOfficeId = bo.BillingOfficeId
                INNER JOIN EngagementCodes ec WITH (NOLOCK) ON bo.BillingOfficeId = ec.BillingOfficeId AND vc.AliasName = ec.EngagementCodeId
                INNER JOIN UDFSharedFields usf WITH (NOLOCK) ON ec.BillingOfficeId = usf.SharedBillingOfficeId 
                                AND ec.EngagementCodeId = usf.SharedItem AND usf.Deleted = 0x0 AND usf.BillingOfficeId IS NOT NULL
                INNER JOIN BillingOffice bo1 WITH (NOLOCK) ON usf.BillingOfficeId = bo1.BillingOfficeId AND bo1.Deleted = 0x0                       
                INNER JOIN EngagementCodes ec1 WITH (NOLOCK) ON bo1.BillingOfficeId = ec1.BillingOfficeId AND usf.Item = ec1.EngagementCodeId AND ec1.Deleted = 0x0 
                INNER JOIN CPMetadata cm1 WITH (NOLOCK) ON ec1.EngagementCodeId = (cm1.Entity + cm1.Field)
			 CROSS APPLY [dbo].[FT_IsUDFAvail](@ResourceId, ec1.BillingOfficeId, ec1.EngagementCodeId, '') a
	),
	sharedUdf1 (SourceUDFItem, 
			SourceBillingOfficeId,
			IsHidden,
			UDFItems)
	AS (
			SELECT DISTINCT SourceUDFItem,
				SourceBillingOfficeId,
				IsHidden,
				stuff((
					SELECT DISTINCT ','+ sudf1.UDFItem + CASE WHEN BillingOfficeId IS NULL THEN '' ELSE '_' + LOWER(CAST(BillingOfficeID AS nvarchar(36))) END
                    FROM   sharedUDF sudf1 WITH (NOLOCK)
                    WHERE  sudf1.SourceUDFItem = sudf.SourceUDFItem
                            AND sudf1.UDFItem != ''
                    FOR XML PATH('') 
                    ),1,1,'') AS UDFItems
			FROM   sharedUDF sudf	
		),
	cte(AliasName,
         Title,
         [Level],
         Providers,
         IsUDF,
         IsMultiValues,
         ViewId,
         BillingOfficeId,
         Entity,
		 IsHidden)
     AS (SELECT AliasName, 
				Title, 
				EntityLevel,
				Providers, 
				CAST(0 AS BIT) IsUDF,
				IsMultiValues, 
				ViewId, 
				BillingOfficeId, 
				NULL Entity,
				IsHidden
		 FROM @Columns
         UNION
         SELECT v.AliasName,
            CASE 
				WHEN ISNULL(tdd.PageContentId,0) = 0 OR tdd.bCustomCaption = 0x1 THEN tdd.Caption 
				ELSE REPLACE(ISNULL([dbo].[F_GetStringLookUp](@Language, tdd.PageContentId, @itd), ''), ':', '') 
			END Title,
            v.EntityLevel,
            '' Providers,
            CAST(1 AS BIT) IsUDF,
			td.MultiSelect IsMultiValues,
            v.ViewId,
            v.BillingOfficeId,
            cm.Entity,
			CASE WHEN cm.Hidden = '1' OR a.Access = 0 OR td.UnUsed = 0X1 THEN CAST(1 AS BIT)
				 ELSE CAST(0 AS BIT)
			END IsHidden
         FROM RMVViewColumn v WITH (NOLOCK)
              INNER JOIN @t t ON v.ViewId = t.ViewId
		      INNER JOIN TitleDefinition td WITH (NOLOCK) ON v.AliasName = td.Item       
			    AND td.TitleDefinitionType IN (	'OpportunityCode','ProjectCode','ProjectTeamCode','RequestCode','ResourceCode','TaskCode','TaskAssignmentCode', 'ResourceRequestCode',
											'OpportunityText','ProjectText','ProjectTeamText','RequestText','ResourceText','TaskText','TaskAssignmentText', 'ResourceRequestText')
     		INNER JOIN TitleDefinitionDescription tdd WITH (NOLOCK) ON td.Item = tdd.Item
			INNER JOIN CPMetadata cm WITH (NOLOCK) ON td.Item = (cm.Entity + cm.Field) 
			CROSS APPLY [dbo].[FT_IsUDFAvail](@ResourceId, td.TitleDefinitionType, td.Item, '') a
               LEFT OUTER JOIN RMVColumnDefinitionPND rmv WITH (NOLOCK) ON v.AliasName = rmv.AliasName
         WHERE rmv.AliasName IS NULL 
		 UNION
		 SELECT v.AliasName,
            ec.Caption + ' (' + bo.Description + ')' Title,
            v.EntityLevel,
            '' Providers,
            CAST(1 AS BIT) IsUDF,
			ec.MultiSelect IsMultiValues,
            v.ViewId,
            v.BillingOfficeId,
            cm.Entity,
			CASE WHEN cm.Hidden = '1' OR a.Access = 0 OR ec.UnUsed = 0X1 THEN CAST(1 AS BIT)
				 ELSE CAST(0 AS BIT)
			END IsHidden
         FROM RMVViewColumn v WITH (NOLOCK)
            INNER JOIN @t t ON v.ViewId = t.ViewId
			INNER JOIN BillingOffice bo WITH (NOLOCK) ON v.BillingOfficeId = bo.BillingOfficeId AND bo.Deleted = 0X0
			INNER JOIN EngagementCodes ec WITH (NOLOCK) ON bo.BillingOfficeId = ec.BillingOfficeId 
				AND v.AliasName = ec.EngagementCodeId AND ec.Deleted = 0X0
				AND v.BillingOfficeId = ec.BillingOfficeId
			INNER JOIN CPMetadata cm WITH (NOLOCK) ON ec.EngagementCodeId = (cm.Entity + cm.Field) 
			CROSS APPLY [dbo].[FT_IsUDFAvail](@ResourceId,  ec.BillingOfficeId, ec.EngagementCodeId,  '') a
    ),
     cte2
     AS (SELECT DISTINCT
                v.ViewId,
                v.ViewColumnId,
                v.ColumnOrder,
                isNull(ccd.Width, 0) Width,
                v.Frozen,
                v.GroupBy,
                v.AliasName,
                v.OperandCode,
                v.EntityLevel,
                c.Providers,
                v.DisplayOnGroupLevel,
                v.ItemDataType,
                v.OrderBy,
                c.IsMultiValues,
                c.Title,
                c.IsUDF,
                v.BillingofficeId,
                c.Entity,
				c.IsHidden
         FROM RMVViewColumn v WITH (NOLOCK)
              INNER JOIN @t t ON v.ViewId = t.ViewId
              INNER JOIN cte c ON
                    c.AliasName = v.AliasName 
                    AND c.ViewId = v.ViewId
                    AND v.EntityLevel = c.[Level] 
                    AND ISNULL(c.BillingOfficeId, @NULLID) = ISNULL(v.BillingOfficeId, @NULLID)
              LEFT OUTER JOIN @cookieColumnData ccd ON
                    ccd.ViewId = v.ViewId
                    AND ccd.AliasName = CASE WHEN v.BillingofficeId IS NULL 
                        THEN v.EntityLevel + '_' + v.AliasName
                        ELSE v.EntityLevel + '_' + v.AliasName + '_' + LOWER(CAST(v.BillingOfficeId AS VARCHAR(36))) END
    ), 
    cteUnique 
    AS (SELECT cd2.AliasName, 
               cd2.Entity,
               'Entity' EntityLevel
		FROM RMVColumnDefinition cd2 WITH (NOLOCK)
		WHERE cd2.IsRSWViewReady = 0x01
				AND cd2.Entity IN ('Engagement', 'Opportunity', 'Project', 'Request')
				AND NOT EXISTS(SELECT TOP 1 1 FROM RMVColumnDefinition d WITH (NOLOCK) 
								WHERE d.Entity IN ('Engagement', 'Opportunity', 'Project', 'Request')
										AND d.AliasName = cd2.AliasName
										AND d.Entity <> cd2.Entity
                                        AND d.IsRSWViewReady = 0x01)
		UNION
		SELECT cd2.AliasName, 
               cd2.Entity,
              'Item' EntityLevel
		FROM RMVColumnDefinition cd2 WITH (NOLOCK)
		WHERE cd2.IsRSWViewReady = 0x01
				AND cd2.Entity IN ('Calendar', 'OpportunityService', 'ProjectedResource', 'ProjectTeam', 'RequestDemand', 'TaskAssignment')
				AND NOT EXISTS(SELECT TOP 1 1 FROM RMVColumnDefinition d WITH (NOLOCK) 
								WHERE d.Entity IN ('Calendar', 'OpportunityService', 'ProjectedResource', 'ProjectTeam', 'RequestDemand', 'TaskAssignment')
										AND d.AliasName = cd2.AliasName
										AND d.Entity <> cd2.Entity
                                        AND d.IsRSWViewReady = 0x01)
)
     SELECT   t.ViewId,
              t.ViewColumnId,
              ISNULL(t.Title, t.AliasName)+CASE t.EntityLevel
                                        WHEN 'Item'
                                        THEN+' ('+@Caption61304+')'
                                        WHEN 'Entity'
                                        THEN+' ('+@Caption61305+')'
                                        WHEN 'Resource'
                                        THEN+' ('+@ResourceCaption+')'
                                        WHEN 'Task'
                                        THEN+' ('+@Caption61306+')'
                                        ELSE ''
                                    END Title,
              t.ColumnOrder,
              t.Width,
              t.Frozen,
              t.GroupBy,
              t.AliasName,
              t.OperandCode,
              t.EntityLevel,
			  CASE WHEN t.EntityLevel = 'Resource' OR t.EntityLevel = 'Task'
                   THEN t.EntityLevel
				   ELSE ISNULL(t.Entity, ISNULL(u.Entity, ''))
			  END Entity,
              t.DisplayOnGroupLevel,
              t.ItemDataType,
              t.OrderBy,
              t.Providers,
              t.IsMultiValues,
              t.IsUDF,
              ISNULL(sudf.UDFItems,'') UDFItems,
              t.BillingOfficeId,
			  t.IsHidden
     FROM     cte2 t
              LEFT OUTER JOIN sharedUdf1 sudf
                ON sudf.SourceUDFItem = t.AliasName
                AND t.EntityLevel = 'Shared'
              LEFT OUTER JOIN cteUnique u
                ON u.AliasName = t.AliasName
                AND u.EntityLevel = t.EntityLevel
     ORDER BY ViewId,
              ColumnOrder;


SELECT v.ViewId,
       v.Name,
       v.ResourceId,
	   r.FullName ResourceName,
       v.SystemDefined,
       v.Shared,
	   CASE WHEN d.ViewId IS NULL THEN CAST(0 AS BIT) ELSE CAST(1 AS BIT) END IsDefault,
       v.CreatedOn,
       v.CreatedBy CreatedById,
       c.FullName CreatedByName,
       v.UpdatedOn,
       v.UpdatedBy UpdatedById,
       u.FullName UpdatedByName
FROM RMVView v WITH (NOLOCK)
     INNER JOIN @t t ON v.ViewId = t.ViewId
	 INNER JOIN Resources r WITH (NOLOCK) ON v.ResourceId = r.ResourceId
     INNER JOIN Resources c WITH (NOLOCK) ON v.CreatedBy = c.ResourceId
     LEFT OUTER JOIN Resources u WITH (NOLOCK) ON v.UpdatedBy = u.ResourceId 
	 LEFT OUTER JOIN RMVDefaults d WITH (NOLOCK) ON v.ViewId = d.ViewId 
	   AND d.ResourceId = @ResourceId ORDER BY v.Name;
SET NOCOUNT OFF;
";

        /// <summary>
        /// Repoints every resource's default that referenced this view to the fallback id first, so
        /// no RMVDefaults row is left pointing at a view that no longer exists. It then removes the
        /// column rows, the view row and any stored column-width cookies keyed by the view id.
        /// </summary>
        private const string DeleteViewQuery = @"
UPDATE RMVDefaults SET ViewId = @DefaultViewId WHERE ViewId = @ViewId;
DELETE FROM RMVViewColumn WHERE ViewId = @ViewId;
DELETE FROM RMVView WHERE ViewId = @ViewId;
DELETE FROM Cookies WHERE ObjId = 'ViewColumnSettings' AND ObjId2 = @ViewId;
";
        private const string UpdateViewQuery = @"DECLARE @Date DATETIME = getdate();
UPDATE [dbo].[RMVView]
    SET Name = @Name, 
        SystemDefined = @SystemDefined, 
        Shared = @Shared,   
        UpdatedOn = @Date, 
        UpdatedBy = @UserId
WHERE ViewId = @ViewId;";

        private const string UpdateDefaultViewQuery = @"
UPDATE  [dbo].[RMVDefaults]
    SET ViewId = @DefaultViewId 
WHERE   ResourceId = @UserId 
{0};";
        /// <summary>
        /// Stores the provider only; nothing connects until a repository method runs.
        /// </summary>
        public DemandViewRepository(IConnectionProvider connectionProvider)
        {
            connectionProvider.ArgumentIsNotNull("connectionProvider");
            _connectionProvider = connectionProvider;
        }

        /// <summary>
        /// Inserts the view, its columns and, when the view is flagged default, the user's default
        /// pointer in a single Execute batch. It then reads the saved view back so computed fields
        /// such as captions and providers are filled in.
        /// </summary>
        public DemandViewModel Add(IExecutionContext executionContext, DemandViewModel view)
        {
            executionContext.ArgumentIsNotNull("executionContext");
            view.ArgumentIsNotNull("view");
            // An empty id means a new view and gets a fresh Guid; any other id is inserted as
            // given.
            var viewId = view.Id == Guid.Empty ? Guid.NewGuid() : view.Id;
            var parameters = new DynamicParameters();
            // Runs before the anonymous parameters are merged because it adds the per-column
            // parameters to the same DynamicParameters instance.
            var columnValues = BuildColumnValuesQuery(view.Columns, parameters);
            // UserId and ResourceId both come from the caller, so the creator owns the view.
            // DefaultViewId is the new id, which UpdateDefaultViewQuery uses when IsDefault is
            // set.
            var query = new 
                                            {
                                                ViewId = viewId,
                                                view.Name,
                                                ResourceId = executionContext.ResourceId,
                                                view.SystemDefined,
                                                view.Shared,
                                                UserId = executionContext.ResourceId,
                                                DefaultViewId = viewId,
                                            };
            // Merges ViewId, UserId and the others into the column parameters, so a single
            // parameter set serves every statement in the batch.
            parameters.AddDynamicParams(query);
            using (IDbConnection connection = _connectionProvider.GetConnection())
            {
                // Statement order matters: the view insert declares @Date before the column tuples
                // use it. With IsDefault false no default statement is appended. With it true,
                // every RMVDefaults row of the user is switched to the new view. If the user has
                // no RMVDefaults row yet (one is seeded by the first read), that update matches
                // nothing.
                connection.Execute(
                    string.Join(Environment.NewLine,
                        string.Join(Environment.NewLine,
                            AddViewQuery,
                            string.Format(AddViewColumnQuery, string.Join(",", columnValues)),
                            view.IsDefault ? string.Format(UpdateDefaultViewQuery, string.Empty) : string.Empty)
                    ),
                    parameters
                );
            }
            // Re-reads through the same query used by Get, so the returned model shows titles,
            // widths and providers as they would appear on a later load.
            return GetView(executionContext, viewId);
        }
        /// <summary>
        /// Returns every view the caller may see, meaning their own views plus shared ones, with
        /// columns attached.
        /// </summary>
        public IEnumerable<DemandViewModel> Get(IExecutionContext executionContext)
        {
            executionContext.ArgumentIsNotNull("executionContext");
            // Guid.Empty tells GetViews to leave the view-id filter out of the query.
            return GetViews(executionContext, Guid.Empty);
        }
        /// <summary>
        /// Returns a single visible view, or null when the id matches no RSW-ready view that the
        /// caller owns or that is shared.
        /// </summary>
        public DemandViewModel GetView(IExecutionContext executionContext, Guid viewId)
        {
            executionContext.ArgumentIsNotNull("executionContext");
            viewId.ArgumentIsNotNull("viewId");
            // Because Guid.Empty removes the filter, passing it returns the first visible view
            // ordered by name rather than null.
            return GetViews(executionContext, viewId).FirstOrDefault();
        }

        /// <summary>
        /// Reads columns and views with one QueryMultiple call and joins them in memory by ViewId.
        /// ViewId equal to Guid.Empty selects all visible views; any other value restricts every
        /// {0} placeholder in GetViewQuery to that view.
        /// </summary>
        private IEnumerable<DemandViewModel> GetViews(IExecutionContext executionContext, Guid ViewId)
        {
            executionContext.ArgumentIsNotNull("executionContext");
            // Passed as the ITD parameter to the caption lookup functions; only an exact,
            // case-sensitive "ITD" profile sets it.
            var isITD = executionContext.CompanyProfile.Equals("ITD", StringComparison.Ordinal);
            // Suppresses any ambient transaction, so this read does not enlist in a caller's
            // TransactionScope.
            using (_connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
            {
                using (IDbConnection connection = _connectionProvider.GetConnection())
                {
                    // For a specific view, string.Format inserts " AND v.ViewId = @ViewId " at
                    // each {0}. DefaultViewId is used only if the query has to create the
                    // resource's RMVDefaults row.
                    using (var gridReader = connection.QueryMultiple(string.Format(GetViewQuery, ViewId == Guid.Empty ? string.Empty : " AND v.ViewId = @ViewId "), new
                    {
                        ResourceId = executionContext.ResourceId,
                        Language = executionContext.Language,
                        ITD = isITD,
                        ViewId = ViewId,
                        DefaultViewId = _defaultViewId
                    }))
                    {
                        // The first result set must be read before the second. ToLookup
                        // materializes the rows while the reader is open and keeps source order
                        // inside each group, so each view's columns stay in ColumnOrder. Providers
                        // is an empty string when a column has no provider entries, and that
                        // becomes null here instead of an empty list.
                        var columnsLookup = gridReader.Read(true).Select(x => new
                        {
                            ViewId = (Guid)x.ViewId,
                            DemandViewColumn = new DemandViewColumnModel
                            {
                                Id = (Guid)x.ViewColumnId,
                                Frozen = x.Frozen,
                                GroupBy = x.GroupBy,
                                AliasName = x.AliasName,
                                Order = x.ColumnOrder,
                                Width = x.Width,
                                OperandCode = x.OperandCode,
                                EntityLevel = x.EntityLevel,
                                Entity = x.Entity,
                                DisplayOnGroupLevel = x.DisplayOnGroupLevel,
                                DataType = x.ItemDataType,
                                Caption = x.Title,
                                OrderBy = x.OrderBy,
                                ColumnProviders = (x.Providers != string.Empty) ? GetColumnProviders(x.Providers.ToString()) : null,
                                IsMultiValues = x.IsMultiValues,
                                IsUDF = x.IsUDF,
                                UDFItems = x.UDFItems,
                                BillingOfficeId = x.BillingOfficeId,
                                IsHidden = x.IsHidden
                            }
                        }).ToLookup(x => x.ViewId, x => x.DemandViewColumn);

                        // The second result set holds views sorted by name. Indexing the lookup
                        // with an id that has no column rows yields an empty sequence rather than
                        // failing. ToList runs the projection before the reader and connection are
                        // disposed. UpdatedBy uses a nullable id because its join in the query is
                        // an outer join.
                        return gridReader.Read(true).Select(x => new DemandViewModel(columnsLookup[x.ViewId])
                        {
                            Id = x.ViewId,
                            Name = x.Name,
                            Resource = new IdentityModel<Guid>
                            {
                                Id = x.ResourceId,
                                Name = x.ResourceName
                            },
                            Shared = x.Shared,
                            SystemDefined = x.SystemDefined,
                            IsDefault = x.IsDefault,
                            CreatedOn = x.CreatedOn,
                            CreatedBy = new IdentityModel<Guid>
                            {
                                Id = x.CreatedById,
                                Name = x.CreatedByName
                            },
                            UpdatedOn = x.UpdatedOn,
                            UpdatedBy = new IdentityModel<Guid?>
                            {
                                Id = x.UpdatedById,
                                Name = x.UpdatedByName
                            }
                        }).ToList();
                    }
                }
            }

        }

        /// <summary>
        /// Parses the Providers string built by the query, where entries are joined with '|' and
        /// each entry has the form Entity_Provider:ColumnSchema. For example, "A_B:C" gives Entity
        /// A if A is an AlbezoEntity name, Provider B parsed as a DemandProvider name, and
        /// ColumnSchema C.
        /// </summary>
        private IEnumerable<DemandViewColumnProviderModel> GetColumnProviders(string providers)
        {
            // The query strips the leading '|' with STUFF, so no empty first entry appears; the
            // caller sends only non-empty strings.
            string[] columnProvider = providers.Split('|');
            List<DemandViewColumnProviderModel> cp = new List<DemandViewColumnProviderModel>();
            foreach(string p in columnProvider)
            {
                DemandViewColumnProviderModel source = new DemandViewColumnProviderModel();
                string[] temp = p.Split(':');       //zero index - entity or information on provider and other zero index is column schema / field
                AlbezoEntity entity;
                // An entity name that is not a AlbezoEntity value leaves Entity at its default
                // instead of failing.
                if(Enum.TryParse<AlbezoEntity>(temp[0].Split('_')[0], out entity))
                {
                    source.Entity = entity;
                }
                // Unlike the entity, the provider part is parsed strictly, so a name that is not a
                // DemandProvider value throws. An entry with no '_' in its first part fails on the
                // index.
                source.Provider = (DemandProvider)(Enum.Parse(typeof(DemandProvider), temp[0].Split('_')[1].ToString()));
                // Everything after the first ':' is discarded, because only index 1 of the split
                // is kept.
                source.ColumnSchema = temp[1];
                cp.Add(source);
            }
            return cp;
        }

        /// <summary>
        /// Removes one view and everything keyed to it; the caller's identity is not checked here.
        /// </summary>
        public void Delete(Guid viewId)
        {
            viewId.ArgumentIsNotNull("viewId");
            // Guid.Empty never names a stored view, so the call returns without opening a
            // connection.
            if (viewId == Guid.Empty) { return; }

            // DefaultViewId is where DeleteViewQuery repoints any resource's default that
            // referenced this view.
            var queryParametes = new
            {
                ViewId = viewId,
                DefaultViewId = _defaultViewId
            };

            // Runs all four statements as one batch on a single connection.
            using (IDbConnection connection = _connectionProvider.GetConnection())
            {
                connection.Execute(
                    DeleteViewQuery,
                    queryParametes
                );
            }
        }

        /// <summary>
        /// Rewrites the view row, replaces all its columns and corrects the user's default pointer
        /// in one batch, then re-reads the view the same way Add does.
        /// </summary>
        public DemandViewModel Update(IExecutionContext executionContext, DemandViewModel view)
        {
            executionContext.ArgumentIsNotNull("executionContext");
            view.ArgumentIsNotNull("view");
            // Uses the same fallback as Add when the model has no id.
            var viewId = view.Id == Guid.Empty ? Guid.NewGuid() : view.Id;
            var parameters = new DynamicParameters();
            var columnValues = BuildColumnValuesQuery(view.Columns, parameters);
            // The flags are passed as 1 or 0. DefaultViewId depends on IsDefault: the view's own
            // id when it becomes the default, otherwise the fixed fallback id.
            var query = new 
                                            {
                                                ViewId = viewId,
                                                view.Name,
                                                SystemDefined = view.SystemDefined ? 1 : 0,
                                                Shared = view.Shared ? 1 : 0,
                                                UserId = executionContext.ResourceId,
                                                DefaultViewId = view.IsDefault ? viewId : _defaultViewId
                                            };
            parameters.AddDynamicParams(query);
            using (IDbConnection connection = _connectionProvider.GetConnection())
            {
                // When IsDefault is true, there is no extra filter, so the user's default becomes
                // this view. When it is false, the " AND ViewId = @ViewId" filter limits the
                // change. If the user's default is this view, it reverts to the fallback id. If
                // the default is another view, no row matches and the default is left alone.
                connection.Execute(
                    string.Join(Environment.NewLine,
                        string.Join(Environment.NewLine,
                            UpdateViewQuery,
                            string.Format(AddViewColumnQuery, string.Join(",", columnValues)),
                            string.Format(UpdateDefaultViewQuery, view.IsDefault ? string.Empty : " AND ViewId = @ViewId")
                            )
                    ),
                    parameters
                );
            }
            // The column rows were all recreated with newId(), so the re-read returns new column
            // ids rather than the ones the caller sent.
            return GetView(executionContext, viewId);

        }
        /// <summary>
        /// Turns each column into one VALUES tuple for AddViewColumnQuery. String fields become
        /// numbered parameters, and Order and the bit flags are written into the text as literals.
        /// Null strings are stored as empty strings.
        /// </summary>
        private IEnumerable<string> BuildColumnValuesQuery(IEnumerable<DemandViewColumnModel> columns, DynamicParameters parameters)
        {
            List<string> columnValues = new List<string>();
            // The index suffix keeps parameter names unique within the batch, for example
            // @AliasName0 and @AliasName1 for the first two columns.
            var index = 0;
            foreach (var column in columns)
            {
                parameters.Add("AliasName" + index, column.AliasName ?? string.Empty);
                parameters.Add("OperandCode" + index, column.OperandCode ?? string.Empty);
                parameters.Add("EntityLevel" + index, column.EntityLevel ?? string.Empty);
                parameters.Add("DataType" + index, column.DataType ?? string.Empty);
                parameters.Add("OrderBy" + index, column.OrderBy ?? string.Empty);
                // A column with Order 5, Frozen true, GroupBy false, DisplayOnGroupLevel false and
                // no billing office at index 0 becomes "(@ViewId, newId(), 5, 0x01, 0x00,
                // @AliasName0, @OperandCode0, @EntityLevel0, 0x00, @DataType0, @OrderBy0, NULL,
                // @Date, @UserId, @Date, @UserId)". A billing office id of Guid.Empty is also
                // written as NULL.
                columnValues.Add(
                    string.Format(
                        "(@ViewId, newId(), {0}, {1}, {2}, @AliasName{3}, @OperandCode{3}, @EntityLevel{3}, {4}, @DataType{3}, @OrderBy{3}, {5}, @Date, @UserId, @Date, @UserId)",
                        column.Order, column.Frozen ? "0x01" : "0x00", column.GroupBy ? "0x01" : "0x00",
                        index, column.DisplayOnGroupLevel?"0x01":"0x00",
                        (column.BillingOfficeId.HasValue && column.BillingOfficeId.Value != Guid.Empty) ? "'" + column.BillingOfficeId.Value + "'" : "NULL"
                    )
                );
                // Increments only after the tuple is formatted, so each tuple references the
                // parameters added in the same pass.
                index++;
            }
            // The tuples come back in input order, and the caller joins them with commas into the
            // VALUES list.
            return columnValues;
        }
    }
}
