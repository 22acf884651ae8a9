/*
 * Loads a resource's profile, caches it, and then layers per-resource preference values on top.
 * Each Get runs a batch whose first result set is the resource id, followed by the stored
 * procedure's result sets: profile row, feature strings and work-week row. GetResourceInformation
 * maps these and stores the result in the static cache region under CacheKeys.ResInfo plus the id.
 * GetResourcePreference then runs a second batch of cookie and payroll queries and reads the
 * result sets in the order the query strings were joined. IsResourceManager is a separate
 * one-value lookup.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

using Albezo.CommonServices.CPCache;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.ResourceScheduling;

using Dapper;

namespace Albezo.CommonServices.Shared
{
    /// <summary>
    /// Row type for ResPrefQuery; Dapper maps its two 0/1 columns onto these flags by name.
    /// </summary>
    internal class ResourcePreferenceDTO
    {
        public bool HideOvertime { get; set; }

        public bool HideTaskStatus { get; set; }
    }

    public class ResourceInformationRepository : IResourceInformationRepository
    {
        private const string GetResourceInfoById = @"SELECT @ResourceId ResourceId;
EXEC GetResourceInformation @ResourceId;";

        private const string RetrievalQuery = "GetResourceInformation";

        /// <summary>
        /// Takes the /root/hide node of the 'tbltimesheet' cookie as text and flags options by
        /// substring. For example, a node containing "Remain" gives HideTaskStatus 1, and one
        /// containing "Overtime" gives HideOvertime 1. With no cookie the text is NULL, CHARINDEX
        /// yields NULL, the CASE falls to 0, and one row still comes back.
        /// </summary>
        private const string ResPrefQuery =
            @"DECLARE @x XML, @nodeValue NVARCHAR(MAX);
   
SELECT	@x = XMLStr FROM Cookies WITH (NOLOCK)
WHERE	ObjId = 'tbltimesheet'
AND		Rid = @ResourceId;

SELECT @nodeValue = CAST(@x.query('/root/hide') AS NVARCHAR(MAX));

SELECT CASE WHEN CHARINDEX('Remain', @nodeValue ) > 0 THEN 1 ELSE 0 END 'HideTaskStatus',
CASE WHEN CHARINDEX('Overtime', @nodeValue ) > 0 THEN 1 ELSE 0 END 'HideOvertime';";

        /// <summary>
        /// The column alias matches the DTO property so the row can be read as
        /// ResourceInformationDTO. With no cookie the set is empty and the caller substitutes an
        /// empty string.
        /// </summary>
        private const string ProjectPlanningWorksheetSettingsQuery = @"SELECT XMLStr 'ProjectPlanningWorksheetSettings'
FROM Cookies WITH (NOLOCK)
WHERE ObjId = 'PPWSettings' AND Rid = @ResourceId;";

        private const string PpwProjectSettingsQuery = @"SELECT c.XMLStr 'ProjectPlanningWorksheetProjectSettings' 
FROM Cookies c WITH (NOLOCK) 
WHERE c.Rid = @ResourceId AND c.ObjId = 'PPWProjectSettings' AND c.ObjId2 = @ProjectId;";

        /// <summary>
        /// ISNULL covers a null balance, but a resource with no payroll row yields an empty set,
        /// which the caller maps to 0.
        /// </summary>
        private const string ResourceExpenseAdvanceBalanceQuery = @"SELECT ISNULL(AdvanceBalance, 0) 'AdvanceBalance' 
FROM ResourcePayroll WITH (NOLOCK) 
WHERE ResourceId = @ResourceId;";

        /// <summary>
        /// Casts the scheduling cookie to XML and pulls each root attribute into a typed column for
        /// WorksheetSettingsModel. A missing attribute gives NULL, and a missing cookie gives no
        /// row at all.
        /// </summary>
        private const string ResourceSchedulingWorksheetSettings = @"WITH CTE(Cookie)
     AS (
     SELECT CAST(XMLStr AS XML)
     FROM Cookies WITH (NOLOCK)
     WHERE ObjId = 'ResourceSchedulingWorksheetSettings'
           AND Rid = @ResourceId)
     SELECT c.Cookie.value('(/root/@ganttchartscale)[1]', 'varchar(50)') GanttChartScale,
            c.Cookie.value('(/root/@timescalemode)[1]', 'varchar(50)') TimescaleMode,
            c.Cookie.value('(/root/@gridwidth)[1]', 'int') GridWidth,
            c.Cookie.value('(/root/@overbookedthreshhold)[1]', 'int') OverbookedThreshhold,
            c.Cookie.value('(/root/@underbookedthreshhold)[1]', 'int') UnderbookedThreshhold,
            c.Cookie.value('(/root/@availabilitythresholdcalculationforgrid)[1]', 'bit') AvailabilityThresholdCalculationForGrid,
            c.Cookie.value('(/root/@showassignedresource)[1]', 'bit') ShowAssignedResource,
            c.Cookie.value('(/root/@sourcereassignoption)[1]', 'varchar(50)') SourceReassignOption,
            c.Cookie.value('(/root/@availabilityfiltertimeperiodoption)[1]', 'varchar(50)') AvailabilityFilterTimePeriodOption,
            c.Cookie.value('(/root/@availabilityfiltertimeperioddays)[1]', 'int') AvailabilityFilterTimePeriodDays,
            c.Cookie.value('(/root/@availabilityfiltervalueoption)[1]', 'varchar(50)') AvailabilityFilterValueOption,
            c.Cookie.value('(/root/@availabilityfiltereffort)[1]', 'int') AvailabilityFilterEffort,
            c.Cookie.value('(/root/@availabilityfiltereffortoperand)[1]', 'varchar(50)') AvailabilityFilterEffortOperand,
            c.Cookie.value('(/root/@availabilityfilterpercentage)[1]', 'int') AvailabilityFilterPercentage,
            c.Cookie.value('(/root/@availabilityfilterpercentageoperand)[1]', 'varchar(50)') AvailabilityFilterPercentageOperand,
            c.Cookie.value('(/root/@availabilityfilterbillablepercentage)[1]', 'int') AvailabilityFilterBillablePercentage,
            c.Cookie.value('(/root/@availabilityfilterbillablepercentageoperand)[1]', 'varchar(50)') AvailabilityFilterBillablePercentageOperand,
            c.Cookie.value('(/root/@billingofficeid)[1]', 'uniqueidentifier') BillingOfficeId,
            c.Cookie.value('(/root/@actualsdisplayoption)[1]', 'varchar(50)') ActualsDisplayOption,
            c.Cookie.value('(/root/@resourcematchfields)[1]', 'varchar(Max)') ResourceMatchFields
     FROM CTE c;";

        /// <summary>
        /// Yields 1 when the resource is listed as a workgroup resource manager, or when it holds
        /// any role that manages a workgroup; otherwise it yields 0. Both branches return exactly
        /// one row, which QuerySingle requires.
        /// </summary>
        private const string ResourceManager = @"IF EXISTS
(
    SELECT TOP 1 1
    FROM WorkgroupResourceManagers WITH(NOLOCK)
    WHERE ResourceId = @ResourceId
)
   OR EXISTS
(
    SELECT TOP 1 1
    FROM ResourceRole rr WITH(NOLOCK)
    WHERE rr.ResourceId = @resourceId
          AND EXISTS
    (
        SELECT TOP 1 1
        FROM WorkgroupRoleManagers wm WITH(NOLOCK)
        WHERE wm.RoleId = rr.RoleId
    )
)
    SELECT CAST(1 AS BIT);
    ELSE
    SELECT CAST(0 AS BIT);";

        private const string GetResourceIdByEmailAddress = @"DECLARE @ResourceId UNIQUEIDENTIFIER = '00000000-0000-0000-0000-000000000000';

SELECT @ResourceId = ResourceId
FROM ResourceAddress WITH (NOLOCK)
WHERE EmailAddress = @EmailAddress;";

        /// <summary>
        /// Core data comes from cache or database. Preferences are applied only when requested and
        /// only if a profile was found; passing false skips the second batch entirely.
        /// </summary>
        public ResourceInformationDTO Get(Guid resourceId, bool getResourcePreferences = true)
        {
            var resourceInformaton = GetResourceInformation(GetResourceInfoById, new { ResourceId = resourceId });
            if (getResourcePreferences)
            {
                return resourceInformaton == null ? null : GetResourcePreference(resourceId, resourceInformaton);
            }

            return resourceInformaton;
        }

        public ResourceInformationDTO Get(Guid resourceId) => Get(resourceId, true);

        /// <summary>
        /// The parameters carry no ResourceId property, so GetResourceInformation cannot check the
        /// cache first and always queries. The result is still cached under the id read back from
        /// the batch, and preferences are then loaded with that Id.
        /// </summary>
        public ResourceInformationDTO Get(string emailAddress)
        {
            emailAddress.ArgumentIsNotNullOrEmpty(nameof(emailAddress));

            var resourceInformation =
                GetResourceInformation(
                    $"{GetResourceIdByEmailAddress}{GetResourceInfoById}",
                    new { EmailAddress = emailAddress });
            if (resourceInformation == null)
            {
                return null;
            }

            resourceInformation = GetResourcePreference(resourceInformation.Id, resourceInformation);
            return resourceInformation;
        }

        /// <summary>
        /// Passing a project id adds the project-specific worksheet cookie to the preference batch.
        /// </summary>
        public ResourceInformationDTO Get(Guid resourceId, Guid projectId)
        {
            var resourceInformaton = GetResourceInformation(GetResourceInfoById, new { ResourceId = resourceId });
            return resourceInformaton == null ? null : GetResourcePreference(resourceId, resourceInformaton, projectId);
        }

        /// <summary>
        /// Opens its own connection and bypasses the cache, so each call hits the database.
        /// </summary>
        public bool IsResourceManager(Guid resourceId)
        {
            bool isResourceManager;

            using (IDbConnection conn = ConnectionFactory.GetConnection())
            {
                isResourceManager = conn.QuerySingle<bool>(ResourceManager, new { ResourceId = resourceId });
            }

            return isResourceManager;
        }

        /// <summary>
        /// Finds a "resourceid" property on the anonymous parameters by case-insensitive
        /// reflection. If none exists, as in the email lookup, FirstOrDefault gives the default
        /// Guid, and the cache read is skipped.
        /// </summary>
        private static ResourceInformationDTO GetResourceInformation(string query, object parameters)
        {
            ResourceInformationDTO resourceInformation = null;

            var resourceId = parameters.GetType()
                .GetProperties()
                .Where(x => x.Name.Equals("resourceid", System.StringComparison.OrdinalIgnoreCase))
                .Select(x => x.GetValue(parameters)).Cast<Guid>().FirstOrDefault();

            string cacheKey = null;
            if (resourceId != default(Guid))
            {
                cacheKey = $"{CacheKeys.ResInfo}{resourceId}";
                resourceInformation = MemCache<ResourceInformationDTO>.CacheGet(cacheKey, CacheRegion.Static);
            }

            if (resourceInformation != null)
            {
                return resourceInformation;
            }

            // Result sets must be read in batch order: id, profile row, features, work week. Each
            // Read(true) buffers one set before the next is read.
            using (var conn = ConnectionFactory.GetConnection())
            using (var res = conn.QueryMultiple(query, parameters))
            {
                // In the email case this is the id found by the lookup, so it is later used both
                // for Id and for the cache key.
                resourceId = res.Read<Guid>(true).SingleOrDefault();
                // With no profile row, null is returned and nothing is cached.
                resourceInformation = res.Read<ResourceInformationDTO>(true).SingleOrDefault();
                if (resourceInformation != null)
                {
                    resourceInformation.Id = resourceId;
                    res.Read<string>(true).ToList().ForEach(x => resourceInformation.Features.Add(x));
                    var workWeek = res.Read<ResourceWorkWeekDTO>(true).SingleOrDefault();
                    if (workWeek != null)
                    {
                        resourceInformation.WorkWeek[0] = workWeek.Monday;
                        resourceInformation.WorkWeek[1] = workWeek.Tuesday;
                        resourceInformation.WorkWeek[2] = workWeek.Wednesday;
                        resourceInformation.WorkWeek[3] = workWeek.Thursday;
                        resourceInformation.WorkWeek[4] = workWeek.Friday;
                        resourceInformation.WorkWeek[5] = workWeek.Saturday;
                        resourceInformation.WorkWeek[6] = workWeek.Sunday;
                    }

                    // The key is still null when the id was unknown before the query, so it is
                    // built from the id just read.
                    if (string.IsNullOrEmpty(cacheKey))
                    {
                        cacheKey = $"{CacheKeys.ResInfo}{resourceId}";
                    }

                    resourceInformation.CachePut(cacheKey, CacheRegion.Static);
                }
            }

            return resourceInformation;
        }

        /// <summary>
        /// The read order below must match the order of the joined queries. The project query is
        /// appended last, so it is read last. The passed DTO is updated and returned, not copied.
        /// </summary>
        private static ResourceInformationDTO GetResourcePreference(
            Guid resourceId,
            ResourceInformationDTO resourceInfo,
            Guid? projectId = null)
        {
            var queries = new List<string>
            {
                ResPrefQuery,
                ProjectPlanningWorksheetSettingsQuery,
                ResourceExpenseAdvanceBalanceQuery,
                ResourceSchedulingWorksheetSettings
            };

            if (projectId != null)
            {
                queries.Add(PpwProjectSettingsQuery);
            }

            using (var conn = ConnectionFactory.GetConnection())
            using (var res = conn.QueryMultiple(string.Join(Environment.NewLine, queries), new { ResourceId = resourceId, ProjectId = projectId?.ToString() }))
            {
                var resPref = res.Read<ResourcePreferenceDTO>(true).SingleOrDefault();
                if (resPref != null)
                {
                    resourceInfo.HideOvertime = resPref.HideOvertime;
                    resourceInfo.HideTaskStatus = resPref.HideTaskStatus;
                }

                // Reuses the DTO type to read the single XML column; no cookie row gives an empty
                // string.
                resourceInfo.ProjectPlanningWorksheetSettings = res.Read<ResourceInformationDTO>(true).SingleOrDefault()
                                                                    ?.ProjectPlanningWorksheetSettings ?? string.Empty;
                // No payroll row leaves the balance at 0.
                resourceInfo.AdvanceBalance = res.Read<ResourceInformationDTO>(true).SingleOrDefault()?.AdvanceBalance
                                              ?? 0M;
                // No scheduling cookie yields a fresh default model, so the property is never left
                // null.
                resourceInfo.ResourceSchedulingWorksheetSettings =
                    res.Read<WorksheetSettingsModel>(true).SingleOrDefault() ?? new WorksheetSettingsModel();
                if (projectId != null)
                {
                    // This set exists only when the project query was added, so reading it
                    // otherwise would go past the batch's result sets.
                    resourceInfo.ProjectPlanningWorksheetProjectSettings = res.Read<ResourceInformationDTO>(true)
                                                                              .SingleOrDefault()
                                                                              ?.ProjectPlanningWorksheetProjectSettings
                                                                           ?? string.Empty;
                }

                return resourceInfo;
            }
        }
    }
}
