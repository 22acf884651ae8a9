/*
 * Supplies a T-SQL batch that refreshes calendar ('CAL') rows of the [~ResourceDemandItems]
 * working table for the entity ids listed in @Temp, using ResourceAvailability as the source. The
 * batch runs four statements in order. First it copies start and end dates and clears the action
 * flags. Next it deletes rows whose availability record no longer exists. Then it writes one
 * effort row per working day into [~ResourceDemandDailyDistribution], and last it sums those rows
 * back into Item_PlannedHours. @Temp and @PNDUnit are not declared in the text, so the caller must
 * run it in a batch that defines them.
 */
namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.ResourceDemand.Queries
{
	public sealed class Calendar : IRefreshQuery
    {
        /// <summary>
        /// In hours ('H'), daily effort for a partial day is the StartTime to EndTime span, e.g.
        /// 09:00 to 13:30 gives 16200 s / 3600 = 4.5; a full day uses ConversionToDay. Other units
        /// divide that value by ConversionToDay, so a full day counts as 1, and the result is 0
        /// when ConversionToDay is 0. Days come from WorkingDays between the planned dates,
        /// skipping the resource's non-working dates unless WeekendOn is set. The insert reads the
        /// planned dates that the first update wrote, and the final sum only touches rows whose
        /// UserAction is still empty.
        /// </summary>
        const string RefreshQuery = @"
UPDATE  [~ResourceDemandItems] 
    SET Item_PlannedStart = ra.ResourceAvailabilityDate,
        Item_PlannedFinish = ra.EndDate,
        UserAction = '',
        SystemAction = ''
FROM    [~ResourceDemandItems] di WITH (NOLOCK) 
INNER JOIN @Temp t ON di.Item_Name_Id = t.EntityId AND t.EntityType = 'CAL'
INNER JOIN ResourceAvailability ra WITH (NOLOCK) ON ra.AvailabilityId = di.Item_Name_Id;

DELETE  [~ResourceDemandItems]
FROM    [~ResourceDemandItems] d
INNER JOIN @Temp t ON t.EntityId = d.Item_Name_Id AND t.EntityType = 'CAL' 
WHERE   d.EntityType = 'CAL'
    AND NOT EXISTS(SELECT TOP 1 1 FROM ResourceAvailability ra WITH (NOLOCK) WHERE ra.AvailabilityId = t.EntityId);

INSERT INTO [~ResourceDemandDailyDistribution]
(EntityId,
 DemandDate,
 Effort
)
       SELECT c.Item_Name_ID,
              wd.WorkingDate,
              CASE @PNDUnit
                  WHEN 'H'
                  THEN CASE
                           WHEN ra.FullDay = 0
                           THEN(CAST(ISNULL(DATEDIFF(ss, ra.StartTime, ra.endTime), 0) AS DECIMAL) / 3600)
                           ELSE c.ConversionToDay
                       END
                  ELSE CASE
                           WHEN c.ConversionToDay = 0
                           THEN 0
                           ELSE CASE
                                    WHEN ra.FullDay = 0
                                    THEN(CAST(ISNULL(DATEDIFF(ss, ra.StartTime, ra.endTime), 0) AS DECIMAL) / 3600)
                                    ELSE c.ConversionToDay
                                END / c.ConversionToDay
                       END
              END
       FROM [~ResourceDemandItems] c WITH (NOLOCK)
            INNER JOIN @Temp t ON c.Item_Name_Id = t.EntityId
                                  AND t.EntityType = 'CAL'
            INNER JOIN ResourceAvailability ra WITH (NOLOCK) ON c.Item_Name_ID = ra.AvailabilityId
            INNER JOIN WorkingDays wd WITH (NOLOCK) ON wd.WorkingDate BETWEEN c.Item_PlannedStart AND c.Item_PlannedFinish
                                                       AND (ra.WeekendOn = 0x1
                                                            OR NOT EXISTS
                                                           (
                                                               SELECT TOP 1 1
                                                               FROM ResourceNonWorkingDays nwd WITH (NOLOCK)
                                                               WHERE nwd.ResourceId = ra.ResourceId
                                                                     AND wd.WorkingDate = nwd.NonWorkingDate
                                                           ));

UPDATE [~ResourceDemandItems]
  SET
      Item_PlannedHours = tt.TotalEffort
FROM 
(
    SELECT SUM(d.Effort) TotalEffort, d.EntityId
    FROM [~ResourceDemandDailyDistribution] d WITH (NOLOCK)
    INNER JOIN @Temp t ON d.EntityId = t.EntityId AND t.EntityType = 'CAL' 
    GROUP BY d.EntityId
) tt
INNER JOIN [~ResourceDemandItems] c WITH (NOLOCK) ON tt.EntityId = c.Item_Name_ID
WHERE c.UserAction = '';
";
        public string GetRefreshQuery()
        {
            return RefreshQuery;
        }
    }
}
