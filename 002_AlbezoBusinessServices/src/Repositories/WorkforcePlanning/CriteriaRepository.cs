/*
 * Stores and reads a resource manager's workforce planning criteria in SQL Server through Dapper:
 * one Criteria row keyed by the manager's id, plus child rows for workgroup and resource members
 * and an ordered list of priority codes. AddAsync and UpdateAsync both pass the model through
 * GetQuery, which splices one insert per member and per priority into a base batch. They send the
 * result in a single ExecuteAsync call and then return Get, which rebuilds the model from four
 * result sets. DeleteAsync clears all three tables for a manager, and GetPriority lists the
 * priority codes for a language.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using System.Transactions;
using Albezo.BusinessServices.WebEntities.WorkforcePlanning;
using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models;
using Albezo.WebApi.Models.WorkforcePlanning;
using Dapper;

namespace Albezo.BusinessServices.Repositories.WorkforcePlanning
{
    public class CriteriaRepository : ICriteriaRepository
    {
        private const string AddSettingsQuery = @"
SET NOCOUNT ON

DECLARE @CreatedOn DATETIME= GETDATE()

INSERT INTO [WorkforcePlanning].[Criteria]
(
 ResourceManagerId,
 Active,
 IncludeSysNonWorkingDays,
 DaysFromToday,
 CommitDemandCalendar,
 CommitDemandTaskAssignment,
 OverbookedThreshold,
 WorkgroupIncludeChildren,
 CreatedBy,
 CreatedOn
)
VALUES
(
 @ResourceManagerId,
 @Active,
 @IncludeSysNonWorkingDays,
 @DaysFromToday,
 @CommitDemandCalendar,
 @CommitDemandTaskAssignment,
 @OverbookedThreshold,
 @WorkgroupIncludeChildren,
 @CreatedBy,
 @CreatedOn
)
{0}
{1}
SET NOCOUNT OFF";

        /// <summary>
        /// Template for one priority row: {0} gets the 1-based position in the model's list and {1}
        /// the priority code inside a quoted literal, while the @ parameters come from the
        /// surrounding batch.
        /// </summary>
        private const string AddPriorityThresholdSettingsQuery = @"
INSERT INTO [WorkforcePlanning].[CriteriaPriority]
(ResourceManagerId,
 PriorityOrder,
 Code,
 Createdby,
 CreatedOn
)
VALUES
(@ResourceManagerId,
 {0},
 '{1}',
 @CreatedBy,
 @CreatedOn
);
";

        /// <summary>
        /// Template for one member row: {0} is 'w' for a workgroup or 'r' for a resource, matching
        /// the MemberType filters in GetSettingsQuery, and {1} is the member id.
        /// </summary>
        private const string AddResourceSettingsQuery = @"
INSERT INTO [WorkforcePlanning].[CriteriaMembers]
(ResourceManagerId,
 MemberType,
 MemberId,
 CreatedOn,
 CreatedBy
)
VALUES
(@ResourceManagerId,
 '{0}',
 '{1}',
 @CreatedOn,
 @CreatedBy
)
";

        /// <summary>
        /// Removes the member, criteria and priority rows for one manager in a single batch; a
        /// table with no matching rows is simply left as it is.
        /// </summary>
        private const string DeleteSettingsQuery = @"
DELETE [WorkforcePlanning].[CriteriaMembers]
WHERE ResourceManagerId = @ResourceManagerId;

DELETE [WorkforcePlanning].[Criteria]
WHERE ResourceManagerId = @ResourceManagerId;

DELETE [WorkforcePlanning].[CriteriaPriority]
WHERE ResourceManagerId = @ResourceManagerId
";

        /// <summary>
        /// Returns four result sets whose order Get relies on: the criteria row with manager,
        /// creator and optional updater names, then the priorities in the requested language sorted
        /// by PriorityOrder, then workgroup members, then resource members. The inner joins drop a
        /// criteria row whose creator is not in Resources, and drop members whose workgroup or
        /// resource is not found.
        /// </summary>
        private const string GetSettingsQuery = @"
SELECT wps.ResourceManagerId Id,
       wps.Active,
       wps.IncludeSysNonWorkingDays,
       m.FullName ManagerName,
       wps.DaysFromToday,
       wps.CommitDemandCalendar,
       wps.CommitDemandTaskAssignment,
       wps.OverbookedThreshold,
       wps.WorkgroupIncludeChildren,
       wps.CreatedBy,
	   c.FullName CreatedByName,
       wps.CreatedOn,
       wps.UpdatedBy,
	   u.FullName UpdatedByName,
       wps.UpdatedOn
FROM [WorkforcePlanning].[Criteria] wps WITH (NOLOCK)
INNER JOIN Resources m WITH (NOLOCK) ON m.resourceId = wps.ResourceManagerId
INNER JOIN Resources c WITH (NOLOCK) ON c.ResourceId = wps.Createdby
LEFT OUTER JOIN Resources u WITH (NOLOCK) ON u.ResourceId = wps.UpdatedBy
WHERE wps.ResourceManagerId = @ResourceManagerId;

SELECT wptp.Code,
       p.ContentShort Description,
       wptp.PriorityOrder
FROM [WorkforcePlanning].[CriteriaPriority] wptp WITH (NOLOCK)
     INNER JOIN [WorkforcePlanning].Priority wpp WITH (NOLOCK) ON wpp.Code = wptp.Code
     INNER JOIN Pagecontent p WITH (NOLOCK) ON p.PageContentId = wpp.PageContentId
WHERE wptp.ResourceManagerId = @ResourceManagerId
      AND p.Language = @LangId
ORDER BY wptp.PriorityOrder ASC;

SELECT cm.ResourceManagerId Id,
       w.WorkgroupId EntityId,
       cm.CreatedBy,
       w.FullName Name
FROM [WorkforcePlanning].[CriteriaMembers] cm WITH (NOLOCK)
     INNER JOIN dbo.Workgroup w WITH (NOLOCK) ON cm.MemberId = w.WorkgroupId
WHERE cm.ResourceManagerId = @ResourceManagerId
      AND cm.MemberType = 'w';

SELECT cm.ResourceManagerId Id,
       r.ResourceId EntityId,
       cm.CreatedBy,
       r.FullName Name
FROM [WorkforcePlanning].[CriteriaMembers] cm WITH (NOLOCK)
     INNER JOIN dbo.Resources r WITH (NOLOCK) ON cm.MemberId = r.ResourceId
WHERE cm.ResourceManagerId = @ResourceManagerId
      AND cm.MemberType = 'r';
";

        /// <summary>
        /// Lists the priority codes with their description in the requested language, sorted by
        /// default position; codes without content in that language are left out.
        /// </summary>
        private const string GetPriorityListLookup = @"
SELECT wpp.Code,
       p.ContentShort Description,
       wpp.DefaultPriorityOrder
FROM [WorkforcePlanning].Priority wpp WITH (NOLOCK)
     INNER JOIN PageContent p WITH (NOLOCK) ON p.PageContentId = wpp.PageContentId
WHERE p.Language = @LangId
ORDER BY wpp.DefaultPriorityOrder ASC;
";

        private const string UpdateSettingsQuery = @"
SET NOCOUNT ON

DECLARE @CreatedOn DATETIME= GETDATE()

DECLARE @UpdatedOn DATETIME= @CreatedOn

UPDATE [WorkforcePlanning].[Criteria]
  SET
      Active = @Active,
      IncludeSysNonWorkingDays = @IncludeSysNonWorkingDays,
      DaysFromToday = @DaysFromToday,
      CommitDemandCalendar = @CommitDemandCalendar,
      CommitDemandTaskAssignment = @CommitDemandTaskAssignment,
      OverbookedThreshold = @OverbookedThreshold,
      WorkgroupIncludeChildren = @WorkgroupIncludeChildren,
      UpdatedBy = @UpdatedBy,
      UpdatedOn = @UpdatedOn
  WHERE
      ResourceManagerId = @ResourceManagerId

IF @@ROWCOUNT = 1
    BEGIN
        DELETE [WorkforcePlanning].[CriteriaMembers]
        WHERE ResourceManagerId = @ResourceManagerId

        DELETE [WorkforcePlanning].[CriteriaPriority]
        WHERE ResourceManagerId = @ResourceManagerId
        {0}
        {1}
    END
";

        private readonly IConnectionProvider _connectionProvider;

        public CriteriaRepository(IConnectionProvider connectionProvider)
        {
            // A null provider fails here, so the other methods can use the field without checking
            // it.
            this._connectionProvider = connectionProvider ?? throw new ArgumentNullException(nameof(connectionProvider));
        }

        public async Task<CriteriaModel> AddAsync(
            CriteriaModel criteriaModel,
            IExecutionContext executionContext)
        {
            if (criteriaModel == null)
            {
                throw new ArgumentNullException(nameof(criteriaModel));
            }

            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }

            // ResourceManager, WorkgroupCriteria, CreatedBy and UpdatedBy must all be non-null, or
            // building this object throws. CreatedBy stamps the criteria row and every spliced
            // child insert, and ResourceManagerId links the children to that row.
            var @params = new
            {
                ResourceManagerId = criteriaModel.ResourceManager.Id,
                criteriaModel.Active,
                criteriaModel.IncludeSysNonWorkingDays,
                criteriaModel.DaysFromToday,
                criteriaModel.CommitDemandCalendar,
                criteriaModel.CommitDemandTaskAssignment,
                criteriaModel.OverbookedThreshold,
                WorkgroupIncludeChildren = criteriaModel.WorkgroupCriteria.IncludeDescendantWorkgroups,
                CreatedBy = criteriaModel.CreatedBy.Id,
                UpdatedBy = criteriaModel.UpdatedBy.Id
            };

            // The criteria row and all of its member and priority rows go to the server as one
            // batch.
            var query = GetQuery(AddSettingsQuery, criteriaModel);

            using (var db = this._connectionProvider.GetConnection())
            {
                await db.ExecuteAsync(query, @params);
            }

            // Re-reads by executionContext.ResourceId rather than by
            // criteriaModel.ResourceManager.Id, so the result is null when the context's resource
            // has no criteria row.
            return this.Get(executionContext);
        }

        public async System.Threading.Tasks.Task DeleteAsync(Guid resourceManagerId)
        {
            // An empty Guid returns at once, without opening a connection.
            if (resourceManagerId == default(Guid))
            {
                return;
            }

            var @params = new
            {
                ResourceManagerId = resourceManagerId
            };

            using (var db = this._connectionProvider.GetConnection())
            {
                await db.ExecuteAsync(DeleteSettingsQuery, @params);
            }
        }

        public CriteriaModel Get(IExecutionContext executionContext)
        {
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }

            var @params = new
            {
                ResourceManagerId = executionContext.ResourceId,
                LangId = executionContext.Language
            };

            // The scope uses the Suppress options, so this read does not join a transaction the
            // caller may have open.
            using (var ts = this._connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
            {
                // Holds one lookup per remaining result set, keyed by manager id. Index 0 holds
                // workgroup members and index 1 resource members, following the SELECT order in
                // GetSettingsQuery.
                var identityCriterias = new List<ILookup<Guid, IdentityModel<Guid>>>();

                using (var db = this._connectionProvider.GetConnection())
                {
                    using (var multi = db.QueryMultiple(GetSettingsQuery, @params))
                    {
                        // Result sets have to be read in order. The criteria rows come first and
                        // are buffered into a list so that the later sets can be read.
                        var settings = multi.Read().ToList();

                        // Priorities are grouped by code here and flattened again below. With
                        // distinct codes this keeps the PriorityOrder sort from the query; a
                        // repeated code would be moved next to its first occurrence.
                        var priorityReplacement = multi.Read().ToLookup(
                            (dynamic x) => (string) x.Code,
                            x =>
                                new PriorityReplacementModel
                                {
                                    PriorityReplacement = new IdentityModel<string>
                                    {
                                        Id = x.Code, Name = x.Description
                                    },
                                    PriorityOrder = (int) x.PriorityOrder
                                });

                        var priorityReplacementList = new List<PriorityReplacementModel>();
                        priorityReplacementList.AddRange(priorityReplacement.Select(x => x).SelectMany(y => y));

                        // Reads every remaining set, so with GetSettingsQuery the list ends with
                        // exactly two lookups.
                        while (!multi.IsConsumed)
                        {
                            identityCriterias.Add(multi.Read()
                                .ToLookup(x => (Guid) x.Id, x => new IdentityModel<Guid>
                                {
                                    Id = x.EntityId, Name = x.Name
                                }));
                        }

                        // SingleOrDefault gives null when the manager has no criteria row and
                        // throws if the joins return more than one. A lookup indexed by an id it
                        // lacks yields an empty sequence, so a manager without members gets empty
                        // workgroup and resource criteria rather than an exception.
                        return settings.Select(
                            (dynamic setting) => new CriteriaModel
                            {
                                ResourceManager = new IdentityModel<Guid>
                                {
                                    Id = setting.Id, Name = setting.ManagerName
                                },
                                Active = setting.Active,
                                IncludeSysNonWorkingDays = setting.IncludeSysNonWorkingDays,
                                DaysFromToday = setting.DaysFromToday,
                                CommitDemandCalendar = setting.CommitDemandCalendar,
                                CommitDemandTaskAssignment = setting.CommitDemandTaskAssignment,
                                OverbookedThreshold = setting.OverbookedThreshold,
                                CreatedBy = new IdentityModel<Guid>
                                {
                                    Id = setting.CreatedBy, Name = setting.CreatedByName
                                },
                                CreatedOn = setting.CreatedOn,
                                UpdatedBy = new IdentityModel<Guid?>
                                {
                                    Id = setting.UpdatedBy, Name = setting.UpdatedByName
                                },
                                UpdatedOn = setting.UpdatedOn,
                                WorkgroupCriteria = new WorkgroupCriteriaModel(identityCriterias[0][setting.Id])
                                {
                                    IncludeDescendantWorkgroups = setting.WorkgroupIncludeChildren
                                },
                                ResourceCriteria = new ResourceCriteriaModel(identityCriterias[1][setting.Id]),
                                PriorityReplacements = priorityReplacementList
                            }).SingleOrDefault();
                    }
                }
            }
        }

        public IEnumerable<CriteriaPriority> GetPriority(IExecutionContext executionContext)
        {
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }

            var @params = new
            {
                LangId = executionContext.Language
            };

            using (var db = this._connectionProvider.GetConnection())
            {
                // Dapper buffers rows by default, so every row has been read before the connection
                // is disposed.
                return db.Query<CriteriaPriority>(GetPriorityListLookup, @params);
            }
        }

        public async Task<CriteriaModel> UpdateAsync(
            CriteriaModel criteriaModel,
            IExecutionContext executionContext)
        {
            if (criteriaModel == null)
            {
                throw new ArgumentNullException(nameof(criteriaModel));
            }

            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }

            var @params = new
            {
                ResourceManagerId = criteriaModel.ResourceManager.Id,
                criteriaModel.Active,
                criteriaModel.IncludeSysNonWorkingDays,
                criteriaModel.DaysFromToday,
                criteriaModel.CommitDemandCalendar,
                criteriaModel.CommitDemandTaskAssignment,
                criteriaModel.OverbookedThreshold,
                WorkgroupIncludeChildren = criteriaModel.WorkgroupCriteria.IncludeDescendantWorkgroups,
                CreatedBy = criteriaModel.CreatedBy.Id,
                UpdatedBy = criteriaModel.UpdatedBy.Id
            };

            // Same splicing as AddAsync, but the update batch only rewrites members and priorities
            // when the UPDATE matched exactly one row.
            var query = GetQuery(UpdateSettingsQuery, criteriaModel);

            using (var db = this._connectionProvider.GetConnection())
            {
                await db.ExecuteAsync(query, @params);
            }

            // Returns null when the context's resource has no criteria row, for example when the
            // UPDATE matched nothing.
            return this.Get(executionContext);
        }

        /// <summary>
        /// Fills a base batch's {0} with member inserts and {1} with priority inserts. Example:
        /// workgroups [W1], resources [R1, R2] and priorities [A, B] give member inserts ('w', W1),
        /// ('r', R1), ('r', R2) and priority inserts A with order 1 and B with order 2. Empty lists
        /// leave both slots blank, so for an update the existing children are still deleted.
        /// </summary>
        private static string GetQuery(string baseQuery, CriteriaModel entity)
        {
            var priorityThreshold = new System.Text.StringBuilder(500);
            // A priority's stored order is its 1-based position in PriorityReplacements; any
            // PriorityOrder value on the entry is ignored.
            var count = 1;

            foreach (var priority in entity.PriorityReplacements)
            {
                // A null code stays null and is formatted as an empty string.
                priorityThreshold.AppendFormat(
                    BusinessServices.Repositories.WorkforcePlanning.CriteriaRepository.AddPriorityThresholdSettingsQuery,
                    count++,
                    priority.PriorityReplacement.Id?.Replace("'", "''"));
            }

            // Union compares the anonymous objects by value, so a member listed twice with the
            // same type and id produces a single insert. A workgroup and a resource sharing an id
            // stay separate because MemberType differs. string.Format turns the StringBuilder into
            // text for {1}.
            return string.Format(
                baseQuery,
                string.Join(
                    string.Empty,
                    entity.WorkgroupCriteria.Criterias
                        .Select(x => new
                        {
                            MemberType = 'w',
                            MemberId = x.Id
                        })
                        .Union(entity.ResourceCriteria.Criterias
                            .Select(x => new
                            {
                                MemberType = 'r',
                                MemberId = x.Id
                            }))
                        .Select(x =>
                            string.Format(BusinessServices.Repositories.WorkforcePlanning.CriteriaRepository.AddResourceSettingsQuery, x.MemberType, x.MemberId))),
                priorityThreshold);
        }
    }
}
