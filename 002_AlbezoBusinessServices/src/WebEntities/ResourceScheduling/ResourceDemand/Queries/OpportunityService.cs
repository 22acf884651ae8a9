/*
 * Supplies the T-SQL refresh batch for opportunity service ('OPP') rows listed in @Temp. It copies
 * dates, the assigned resource and planned effort in the @PNDUnit unit from OpportunityServices,
 * deletes rows whose service no longer exists, then copies daily effort.
 */
namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.ResourceDemand.Queries
{
	public sealed class OpportunityService : IRefreshQuery
    {
        /// <summary>
        /// 'D' takes EstimatedDay and any other unit falls back to EstimatedFTE. Only the highest
        /// DemandServices ID per service is used, so a single distribution snapshot is copied.
        /// Non-hour effort is DemandHours / ConversionToDay, e.g. 6 / 8 = 0.75, or 0 when the
        /// conversion is 0.
        /// </summary>
        const string RefreshQuery = @"
UPDATE  [~ResourceDemandItems]
    SET Item_PlannedStart = os.StartDate,
        Item_PlannedFinish = os.EndDate,
        Item_PlannedHours = CASE @PNDUnit
            WHEN 'H'
            THEN os.EstimatedHour
            WHEN 'D'
            THEN os.EstimatedDay
            ELSE os.EstimatedFTE
        END, 
        Resource_Name_Id = os.ResourceId,
        UserAction = '',
        SystemAction = ''
FROM    [~ResourceDemandItems] di WITH (NOLOCK) 
INNER JOIN @Temp t ON di.Item_Name_Id = t.EntityId AND t.EntityType = 'OPP'
INNER JOIN OpportunityServices os WITH (NOLOCK) ON os.ServicesId = di.Item_Name_Id;

DELETE  [~ResourceDemandItems]
FROM    [~ResourceDemandItems] d
INNER JOIN @Temp t ON t.EntityId = d.Item_Name_Id AND t.EntityType = 'OPP' 
WHERE   d.EntityType = 'OPP'
    AND NOT EXISTS(SELECT TOP 1 1 FROM OpportunityServices os WITH (NOLOCK) WHERE os.ServicesId = t.EntityId);

INSERT INTO [~ResourceDemandDailyDistribution]
(EntityId,
 DemandDate,
 Effort
)
SELECT os.Item_Name_ID,
              pd.DemandDate,
              CASE @PNDUnit
                  WHEN 'H'
                  THEN pd.DemandHours
                  ELSE CASE
                           WHEN os.ConversionToDay = 0
                           THEN 0
                           ELSE pd.DemandHours / os.ConversionToDay
                       END
              END
FROM 
(
    SELECT MAX(d.ID) ID, d.ServiceId
    FROM DemandServices d WITH (NOLOCK)
    INNER JOIN @Temp t ON d.ServiceId = t.EntityId AND t.EntityType = 'OPP'
	GROUP BY d.ServiceId
) tt 
INNER JOIN [~ResourceDemandItems] os WITH (NOLOCK) ON tt.ServiceId = os.Item_Name_Id
INNER JOIN ServicesDailyDistribution pd WITH (NOLOCK) ON tt.ID = pd.ID;
";

        public string GetRefreshQuery()
        {
            return RefreshQuery;
        }
    }
}
