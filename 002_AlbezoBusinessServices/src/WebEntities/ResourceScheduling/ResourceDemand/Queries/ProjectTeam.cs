/*
 * Supplies the T-SQL refresh batch for project team ('PRT') rows listed in @Temp, sourced from
 * ProjectTeam records not flagged Deleted. It updates dates, planned and estimated effort in the
 * @PNDUnit unit, the displayed and requested resource, and soft-booking. It then deletes rows
 * whose team record is missing or deleted, and copies daily effort from the latest
 * DemandProjectTeams snapshot.
 */
namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.ResourceDemand.Queries
{
	public sealed class ProjectTeam : IRefreshQuery
    {
        const string RefreshQuery = @"
UPDATE  [~ResourceDemandItems]
    SET Item_PlannedStart = pt.StartDate,
        Item_PlannedFinish = pt.FinishDate,
        Item_PlannedHours = CASE @PNDUnit
            WHEN 'H'
            THEN pt.DemandHours
            WHEN 'D'
            THEN pt.DemandDays
            ELSE pt.DemandFTE
        END,
        Item_EstimatedHours = CASE @PNDUnit
            WHEN 'H'
            THEN pt.EstimatedHours
            WHEN 'D'
            THEN pt.EstimatedDays
            ELSE pt.EstimatedFTE
        END,
        Resource_Name_Id = ISNULL(CASE WHEN @ShowAssignedResource = 0x00 AND ISNULL(dr.ResourceType, 'N') = 'N'
                                       THEN r2.ResourceId
                                       ELSE pt.ResourceId
                                  END, @NullId),
        Item_RequestedResource_Id = ISNULL(CASE WHEN pt.RequestId IS NULL
                                                THEN pt.RequestedResourceId
                                                ELSE prr.RequestedResourceId
                                            END, @NullId),
        Item_SoftBooked = pt.SoftBooked,
        UserAction = '',
        SystemAction = ''
FROM    [~ResourceDemandItems] di WITH (NOLOCK) 
INNER JOIN @Temp t ON di.Item_Name_Id = t.EntityId AND t.EntityType = 'PRT'
INNER JOIN ProjectTeam pt WITH (NOLOCK) ON pt.ProjectTeamId = di.Item_Name_Id AND pt.Deleted = 0x00
LEFT JOIN [~DemandResources] dr ON pt.ResourceId = dr.ResourceId
LEFT JOIN ProjectedResourcesRequest prr WITH (NOLOCK) ON pt.RequestId = prr.RequestId
LEFT JOIN [Resources] r2 WITH (NOLOCK) ON ISNULL(CASE WHEN pt.RequestId IS NULL
                                                      THEN pt.RequestedResourceId
                                                      ELSE prr.RequestedResourceId
                                                  END, @NullId) = r2.ResourceId
                                               AND r2.Deleted = 0x00; 

DELETE  [~ResourceDemandItems]
FROM    [~ResourceDemandItems] d
INNER JOIN @Temp t ON t.EntityId = d.Item_Name_Id AND t.EntityType = 'PRT' 
WHERE   d.EntityType = 'PRT'
    AND NOT EXISTS(SELECT TOP 1 1 FROM ProjectTeam pt WITH (NOLOCK) WHERE pt.ProjectTeamId = t.EntityId AND pt.Deleted = 0x00);

INSERT INTO [~ResourceDemandDailyDistribution]
(EntityId,
 DemandDate,
 Effort
)
SELECT pt.Item_Name_ID,
        pda.DemandDate,
        CASE @PNDUnit
            WHEN 'H'
            THEN pda.DemandHours
            ELSE CASE
                    WHEN pt.ConversionToDay = 0
                    THEN 0
                    ELSE pda.DemandHours / pt.ConversionToDay
                END
        END
FROM 
(
    SELECT MAX(d.ID) ID, d.ProjectTeamId
    FROM DemandProjectTeams d WITH (NOLOCK)
    INNER JOIN @Temp t ON d.ProjectTeamId = t.EntityId AND t.EntityType = 'PRT'
	GROUP BY d.ProjectTeamId
) tt 
INNER JOIN [~ResourceDemandItems] pt WITH (NOLOCK) ON tt.ProjectTeamId = pt.Item_Name_Id
INNER JOIN ProjectTeamsDailyDistribution pda WITH (NOLOCK) ON tt.ID = pda.ID;
";

        public string GetRefreshQuery()
        {
            return RefreshQuery;
        }
    }

}
