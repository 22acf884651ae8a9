/*
 * Fills [~ServiceSchedulerResources] with the resources that @UserId may see, so this query must
 * run before the calendar and assignment queries that read that table. A restriction row for the
 * user decides between two branches. The restricted branch keeps managed workgroup members that
 * also appear in the user's restricted set. The unrestricted branch takes every current member of
 * the managed workgroups. In both branches deleted resources and historical memberships are
 * excluded.
 */
namespace Albezo.BusinessServices.WebEntities.ServiceScheduler.ServiceSchedulerCriteria.QueryProvider
{
    /// <inheritdoc />
    public class ResourcesQuery : IServiceSchedulerQuery
    {
        /// <summary>
        /// If the user has no ResourceManagerRestriction row, the SELECT assigns nothing, so both
        /// flags keep their 0 defaults and the unrestricted branch runs. Child workgroups are
        /// matched by an OBS that starts with the parent OBS plus a dot, and only when
        /// IncludeChildWorkgroup is 1. A missing ResourceExtension row gives an empty TimeZone, and
        /// calendar processing skips those resources.
        /// </summary>
        private const string InsertStatement = @"
DECLARE @RestrictResources BIT = 0x0,
		@IncludeChildWorkgroup BIT= 0x0;
SELECT	@RestrictResources = RestrictResources,
		@IncludeChildWorkgroup = IncludeChildWorkgroup
FROM ResourceManagerRestriction WITH (NOLOCK)
WHERE RMResourceId = @UserId;

IF @RestrictResources = 0x1
BEGIN
	;WITH managedResources(ResourceId)
	AS (SELECT  wm.ResourceId
		FROM dbo.FT_GetResManagersWorkGroups(@UserId) tt
		INNER JOIN WorkgroupMember wm WITH (NOLOCK) ON tt.WorkgroupId = wm.WorkgroupId 
			AND tt.GlobalWorkgroupId = wm.GlobalWorkgroupId
			AND wm.Historical = 0x00
	),
	restrictedResources(ResourceId)
	AS (SELECT  m.ResourceId
		FROM ResourceManagerResourceRestriction m WITH (NOLOCK) 
		INNER JOIN WorkgroupMember wm WITH (NOLOCK) ON m.ResourceId = wm.ResourceId
			AND wm.Historical = 0x00
		WHERE m.RMResourceId = @UserId
		UNION
		SELECT wm.ResourceId
		FROM ResourceManagerWorkgroupRestriction wr WITH (NOLOCK)
		INNER JOIN WorkgroupMember wm WITH (NOLOCK) ON wr.WorkgroupId = wm.WorkgroupId
			AND wm.Historical = 0x00
			AND wr.RMResourceId = @UserId
		UNION
		SELECT wm.ResourceId
		FROM ResourceManagerWorkgroupRestriction wr WITH (NOLOCK)
		INNER JOIN Workgroup wp WITH (NOLOCK) ON wp.WorkGroupId = wr.WorkgroupId
                                                AND wp.Deleted = 0x0
												AND wr.RMResourceId = @UserId
												AND @IncludeChildWorkgroup = 0x01
        INNER JOIN Workgroup wc WITH (NOLOCK) ON wc.Deleted = 0x0
                                                AND wc.OBS LIKE wp.OBS+'.%'
		INNER JOIN WorkgroupMember wm WITH (NOLOCK) ON wc.WorkgroupId = wm.WorkgroupId
			AND wm.Historical = 0x00
	)
    INSERT INTO [~ServiceSchedulerResources]
        (ResourceId, Name, TimeZone, WorkStartTime, WorkEndTime)
	SELECT  r.ResourceId, 
			r.FullName, 
		    ISNULL(re.TimeZone, ''), 
			re.DayStartTime, 
			re.DayEndTime
	FROM managedResources mr
	INNER JOIN restrictedResources rr WITH (NOLOCK) ON rr.ResourceId = mr.ResourceId 
	INNER JOIN Resources r WITH (NOLOCK) ON rr.ResourceId = r.ResourceId 
			AND r.Deleted = 0x00 
	LEFT OUTER JOIN ResourceExtension re  WITH (NOLOCK) ON r.ResourceId = re.ResourceId;
END
ELSE
BEGIN
    INSERT INTO [~ServiceSchedulerResources]
        (ResourceId, Name, TimeZone, WorkStartTime, WorkEndTime)
	SELECT  r.ResourceId, 
			r.FullName, 
		    ISNULL(re.TimeZone, ''), 
			re.DayStartTime, 
			re.DayEndTime
	FROM dbo.FT_GetResManagersWorkGroups(@UserId) tt
	INNER JOIN WorkgroupMember wm WITH (NOLOCK) ON tt.WorkgroupId = wm.WorkgroupId 
			AND tt.GlobalWorkgroupId = wm.GlobalWorkgroupId
			AND wm.Historical = 0x00
	INNER JOIN Resources r WITH (NOLOCK) ON wm.ResourceId = r.ResourceId 
			AND r.Deleted = 0x00 
	LEFT OUTER JOIN ResourceExtension re  WITH (NOLOCK) ON r.ResourceId = re.ResourceId;
END
";

        /// <inheritdoc />
        public string GetInsertQuery()
        {
            // Returns the constant batch unchanged, and the executer adds it ahead of the other
            // queries.
            return InsertStatement;
        }
    }
}
