/*
 * Supplies the T-SQL refresh batch for projected resource ('ENG') rows listed in @Temp, sourced
 * from ProjectedResources. It updates dates, planned effort taken from the Estimated columns in
 * the @PNDUnit unit, the displayed and requested resource, and soft-booking. It then deletes rows
 * whose projected resource no longer exists, and copies daily effort from the latest
 * DemandProjectedResources snapshot.
 */
namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.ResourceDemand.Queries
{
	public sealed class ProjectedResource : IRefreshQuery
    {
        const string RefreshQuery = @"
UPDATE  [~ResourceDemandItems]
    SET Item_PlannedStart = pr.StartDate,
        Item_PlannedFinish = pr.FinishDate,
        Item_PlannedHours = CASE @PNDUnit
            WHEN 'H'
            THEN pr.EstimatedHours
            WHEN 'D'
            THEN pr.EstimatedDays
            ELSE pr.EstimatedFTE
        END,
        Resource_Name_Id = ISNULL(CASE WHEN @ShowAssignedResource = 0x00 AND ISNULL(dr.ResourceType, 'N') = 'N'
                                       THEN r2.ResourceId
                                       ELSE pr.ResourceId
                                  END, @NullId),
        Item_RequestedResource_Id = ISNULL(CASE WHEN pr.RequestId IS NULL
                                                THEN pr.RequestedResourceId
                                                ELSE prr.RequestedResourceId
                                            END, @NullId),
        Item_SoftBooked = pr.SoftBooked,
        UserAction = '',
        SystemAction = ''
FROM    [~ResourceDemandItems] di WITH (NOLOCK) 
INNER JOIN @Temp t ON di.Item_Name_Id = t.EntityId AND t.EntityType = 'ENG'
INNER JOIN ProjectedResources pr WITH (NOLOCK) ON pr.ProjectedResourceID = di.Item_Name_Id
LEFT JOIN [~DemandResources] dr ON pr.ResourceId = dr.ResourceId
LEFT JOIN ProjectedResourcesRequest prr WITH (NOLOCK) ON pr.RequestId = prr.RequestId
LEFT JOIN [Resources] r2 WITH (NOLOCK) ON ISNULL(CASE WHEN pr.RequestId IS NULL
                                                      THEN pr.RequestedResourceId
                                                      ELSE prr.RequestedResourceId
                                                 END, @NullId) = r2.ResourceId
                                               AND r2.Deleted = 0x00; 

DELETE  [~ResourceDemandItems]
FROM    [~ResourceDemandItems] d
INNER JOIN @Temp t ON t.EntityId = d.Item_Name_Id AND t.EntityType = 'ENG' 
WHERE   d.EntityType = 'ENG'
    AND NOT EXISTS(SELECT TOP 1 1 FROM ProjectedResources pr WITH (NOLOCK) WHERE pr.ProjectedResourceId = t.EntityId);

INSERT INTO [~ResourceDemandDailyDistribution]
(EntityId,
 DemandDate,
 Effort
)
SELECT pr.Item_Name_ID,
        pd.DemandDate,
        CASE @PNDUnit
            WHEN 'H'
            THEN pd.DemandHours
            ELSE CASE
                    WHEN pr.ConversionToDay = 0
                    THEN 0
                    ELSE pd.DemandHours / pr.ConversionToDay
                END
        END
FROM 
(
    SELECT MAX(d.ID) ID, d.ProjectedResourceId
    FROM DemandProjectedResources d WITH (NOLOCK)
    INNER JOIN @Temp t ON d.ProjectedResourceId = t.EntityId AND t.EntityType = 'ENG'
	GROUP BY d.ProjectedResourceId
) tt 
INNER JOIN [~ResourceDemandItems] pr WITH (NOLOCK) ON tt.ProjectedResourceId = pr.Item_Name_Id
INNER JOIN ProjectedResourcesDailyDistribution pd WITH (NOLOCK) ON tt.ID = pd.ID;
";
        public string GetRefreshQuery()
        {
            return RefreshQuery;
        }
    }
}
