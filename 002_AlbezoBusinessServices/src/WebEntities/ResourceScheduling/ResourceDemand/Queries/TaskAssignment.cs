/*
 * Supplies the T-SQL refresh batch for task assignment ('PRJ') rows listed in @Temp, sourced from
 * non-deleted TaskAssignment records. The update copies dates, effort, duration, resources,
 * loading method, and the completion, lock, soft-booking and inclusion flags. The delete removes
 * rows whose assignment is missing or deleted. The insert copies daily effort from
 * DailyDistribution for the highest DemandItems ID per assignment.
 */
namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.ResourceDemand.Queries
{
	public sealed class TaskAssignment : IRefreshQuery
    {
        const string RefreshQuery = @"
UPDATE  [~ResourceDemandItems]
     SET Item_PlannedStart = ta.PlannedStart,
        Item_PlannedFinish = ta.PlannedFinish,
        Item_PlannedHours = CASE @PNDUnit
            WHEN 'H'
            THEN ta.PlannedHours
            WHEN 'D'
            THEN ta.PlannedDays
            ELSE ta.PlannedFTE
        END,
        Duration = ta.Duration, 
        Resource_Name_Id = CASE WHEN @ShowAssignedResource = 0x00 AND ISNULL(ta.RequestId, @NullId) <> @NullId AND ISNULL(dr.ResourceType, 'N') = 'N'
						  THEN ISNULL(prr.RequestedResourceId, @NullId)
						  ELSE ISNULL(ta.ResourceId, @NullId)
					  END,
        Item_RequestedResource_Id = ISNULL(CASE WHEN ta.RequestId IS NULL
                                                THEN @NullId
                                                ELSE prr.RequestedResourceId
                                            END, @NullId),
        Item_LoadingMethodId = CASE
           WHEN di.CurrentFPDate IS NULL
           THEN CASE
                    WHEN ta.LoadingMethod IN(0, 3)
                    THEN 3
                    ELSE 4
                END
           ELSE ta.LoadingMethod
        END,
        Item_LoadingMethod = CAST(CASE
        WHEN di.CurrentFPDate IS NULL
            THEN CASE
                    WHEN ta.LoadingMethod IN(0, 3)
                    THEN 3
                    ELSE 4
                END
            ELSE ta.LoadingMethod
        END AS NVARCHAR(1)) + ' - ' + ISNULL(wlm.Description, ''),
        Item_Completed = CASE
            WHEN ta.TaskStatus = 'C'
            THEN 0x01
            ELSE 0x00
        END, 
        Item_Locked = ta.Locked,
        Item_SoftBooked = ta.SoftBooked,
        Item_IncludeInRD = ta.IncludeInRD,
        UserAction = '',
        SystemAction = ''
FROM    [~ResourceDemandItems] di WITH (NOLOCK)
INNER JOIN @Temp t ON di.Item_Name_Id = t.EntityId AND t.EntityType = 'PRJ'
INNER JOIN TaskAssignment ta WITH (NOLOCK) ON ta.TaskAssignmentId = di.Item_Name_Id AND ta.Deleted = 0x00
INNER JOIN Engagement e WITH (NOLOCK) ON ta.EngagementId = e.EngagementId
                                              AND e.Deleted = 0x00
INNER JOIN BillingOfficeInvoiceDefaults boid WITH (NOLOCK) ON e.BillingOfficeId = boid.BillingOfficeId
LEFT JOIN ProjectedResourcesRequest prr WITH (NOLOCK) ON ta.RequestId = prr.RequestId
                                                              AND boid.RestrictTaskAssignments = 0x01
                                                              AND e.AllowTaskResourceRequest = 0x01
LEFT JOIN [~DemandResources] dr ON ta.ResourceId = dr.ResourceId
LEFT JOIN WorkSheetLoadingMethod wlm WITH (NOLOCK) ON 
                                         wlm.Code = CASE
                                                    WHEN di.CurrentFPDate IS NULL
                                                    THEN CASE
                                                        WHEN ta.LoadingMethod IN (0, 3)
                                                        THEN 3
                                                        ELSE 4
                                                        END
                                                    ELSE ta.LoadingMethod
                                                    END;

DELETE  [~ResourceDemandItems]
FROM    [~ResourceDemandItems] d
INNER JOIN @Temp t ON t.EntityId = d.Item_Name_Id AND t.EntityType = 'PRJ' 
WHERE   d.EntityType = 'PRJ'
    AND NOT EXISTS(SELECT TOP 1 1 FROM TaskAssignment ta WITH (NOLOCK) WHERE ta.TaskAssignmentId = t.EntityId AND ta.Deleted = 0x00);

INSERT INTO [~ResourceDemandDailyDistribution]
(EntityId,
 DemandDate,
 Effort
)
SELECT ta.Item_Name_ID,
              da.DemandDate,
              CASE @PNDUnit
                  WHEN 'H'
                  THEN da.DemandHours
                  ELSE CASE
                           WHEN ta.ConversionToDay = 0
                           THEN 0
                           ELSE da.DemandHours / ta.ConversionToDay
                       END
              END
FROM (
    SELECT MAX(d.ID) ID, d.EntityId
    FROM DemandItems d WITH (NOLOCK)
    INNER JOIN @Temp t ON d.EntityId = t.EntityId AND t.EntityType = 'PRJ'
	GROUP BY d.EntityId
) tt
INNER JOIN [~ResourceDemandItems] ta WITH (NOLOCK) ON tt.EntityId = ta.Item_Name_Id 
INNER JOIN DailyDistribution da WITH (NOLOCK) ON tt.ID = da.ID;
";
        public string GetRefreshQuery()
        {
            return RefreshQuery;
        }
    }
}
