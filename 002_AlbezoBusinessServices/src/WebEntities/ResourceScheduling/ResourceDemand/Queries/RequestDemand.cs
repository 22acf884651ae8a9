/*
 * Supplies the T-SQL refresh batch for request demand ('REQ') rows listed in @Temp. It copies
 * dates, planned effort in the @PNDUnit unit, resource and soft-booking from RequestDemand,
 * deletes rows whose request demand is gone, then copies daily effort from
 * RequestDemandDailyDistribution.
 */
namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.ResourceDemand.Queries
{
	public sealed class RequestDemand : IRefreshQuery
    {
        /// <summary>
        /// 'H' uses Effort, 'D' uses EffortDays and any other unit uses EffortFTE. The insert joins
        /// only the highest DemandRequestItems ID per request demand. It converts non-hour effort
        /// as DemandHours / ConversionToDay, e.g. 4 / 8 = 0.5, or 0 when ConversionToDay is 0.
        /// </summary>
        const string RefreshQuery = @"
UPDATE  [~ResourceDemandItems]
    SET Item_PlannedStart = rd.StartDate,
        Item_PlannedFinish = rd.EndDate,
        Item_PlannedHours = CASE @PNDUnit
            WHEN 'H'
            THEN rd.Effort
            WHEN 'D'
            THEN rd.EffortDays
            ELSE rd.EffortFTE
        END,
        Resource_Name_Id = rd.ResourceId,
        Item_SoftBooked = rd.SoftBooked,
        UserAction = '',
        SystemAction = ''
FROM    [~ResourceDemandItems] di WITH (NOLOCK)
INNER JOIN @Temp t ON di.Item_Name_Id = t.EntityId AND t.EntityType = 'REQ'
INNER JOIN RequestDemand rd WITH (NOLOCK) ON rd.RequestDemandId = di.Item_Name_Id; 

DELETE  [~ResourceDemandItems]
FROM    [~ResourceDemandItems] d
INNER JOIN @Temp t ON t.EntityId = d.Item_Name_Id AND t.EntityType = 'REQ' 
WHERE   d.EntityType = 'REQ'
    AND NOT EXISTS(SELECT TOP 1 1 FROM RequestDemand rd WITH (NOLOCK) WHERE rd.RequestDemandId = t.EntityId);

INSERT INTO [~ResourceDemandDailyDistribution]
(EntityId,
 DemandDate,
 Effort
)
SELECT rd.Item_Name_ID,
        rda.DemandDate,
        CASE @PNDUnit
            WHEN 'H'
            THEN rda.DemandHours
            ELSE CASE
                    WHEN rd.ConversionToDay = 0
                    THEN 0
                    ELSE rda.DemandHours / rd.ConversionToDay
                END
        END
FROM 
(
    SELECT MAX(d.ID) ID, d.RequestDemandId
    FROM DemandRequestItems d WITH (NOLOCK)
    INNER JOIN @Temp t ON d.RequestDemandId = t.EntityId AND t.EntityType = 'REQ'
	GROUP BY d.RequestDemandId
) tt
INNER JOIN [~ResourceDemandItems] rd WITH (NOLOCK) ON tt.RequestDemandId = rd.Item_Name_Id
INNER JOIN RequestDemandDailyDistribution rda WITH (NOLOCK) ON tt.ID = rda.ID;
";
        public string GetRefreshQuery()
        {
            return RefreshQuery;
        }
    }
}
