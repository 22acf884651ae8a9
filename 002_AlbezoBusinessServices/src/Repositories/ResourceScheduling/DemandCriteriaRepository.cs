/*
 * Saves, reads, replaces and deletes demand criteria in SQL Server through Dapper. Each record is
 * one RMVFilter row plus child rows for demand types, functions, workgroup and resource members,
 * request statuses, locations, customers, projects and cost centers. Add and Update build their
 * batch through GetQuery, which fills nine placeholders in a base script with per-item INSERT
 * statements and adds status parameters to the shared DynamicParameters; the batch then runs as
 * one command. Both then reread the record through Get, which loads every row flagged IsRSWReady
 * in one multi-result query and filters by id in memory. Delete runs a fixed script and then
 * clears the DemandCriterias cache entry.
 */
namespace Albezo.BusinessServices.Repositories.ResourceScheduling
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Globalization;
    using System.Linq;
    using System.Transactions;
    using Albezo.BusinessServices.ResourceScheduling;
    using Albezo.CommonServices.Extensions;
    using Albezo.CommonServices.Framework;
    using Albezo.WebApi.Models;
    using Albezo.WebApi.Models.ResourceScheduling;
    using Dapper;

    /// <summary>The demand criteria repository.</summary>
    public class DemandCriteriaRepository : IDemandCriteriaRepository
    {
        #region Constants

        private const string AddCriteriaQuery = @"
SET NOCOUNT ON;

DECLARE @CreatedOn DATETIME = GETDATE();
DECLARE @RMVFilterWorkgroupResource  TABLE 
(
	FilterId		UNIQUEIDENTIFIER,
	MemberType		VARCHAR(3),
	MemberId		UNIQUEIDENTIFIER,
	Createdby		UNIQUEIDENTIFIER,
	CreatedOn		DATETIME, 
	Deleted			BIT DEFAULT 0x0
);

INSERT INTO [dbo].[RMVFilter]
([FilterId],
 [ResourceId],
 [Name],
 [Shared],
 [InclResourcePrimaryFunction],
 [CreatedOn],
 [CreatedBy],
 [UpdatedOn],
 [UpdatedBy],
 [StartDate],
 [FinishDate],
 [IsRSWReady],
 [DaysToDisplay],
 [AvailabilityLowerLimit],
 [AvailabilityUpperLimit],
 [AvailabilityType]

)
VALUES
(@FilterId,
 @ResourceId,
 @Name,
 @Shared,
 @InclResourcePrimaryFunction,
 @CreatedOn,
 @CreatedBy,
 @CreatedOn,
 @UpdatedBy,
 @StartDate,
 @FinishDate,
 0x01,
 @DaysToDisplay,
 @AvailabilityLowerLimit,
 @AvailabilityUpperLimit,
 @AvailabilityType
);

{0}{1}{2}{3}{4}{5}{6}{7}{8}

SET NOCOUNT OFF;";

        /// <summary>
        /// {0} is the DemandType name, written as a quoted literal. {1} and {2} are the bit
        /// literals 0x01 or 0x00 that GetQuery chooses from the Committed and NonCommitted flags.
        /// </summary>
        private const string AddDemandCriteriaQuery = @"
INSERT INTO [dbo].[RMVFilterEntity]([FilterId], [EntityType], [Committed], [NonCommitted], [Createdby], [CreatedOn])
VALUES (@FilterId, '{0}', {1} ,{2} , @CreatedBy, @CreatedOn);";

        /// <summary>
        /// One statement per selected function. The id is written into the script as a quoted
        /// literal, not as a parameter.
        /// </summary>
        private const string AddFunctionQuery = @"
INSERT INTO [dbo].[RMVFilterResourceFunction]([FilterId], [FunctionId], [Createdby], [CreatedOn])
VALUES (@FilterId, '{0}', @CreatedBy, @CreatedOn);";

        /// <summary>
        /// Goes into the table variable, not the real table, so that AddWorkgroupResource can prune
        /// the list before it is stored. MemberType is 'w' for a workgroup and 'r' for a resource.
        /// </summary>
        private const string AddMemberQuery = @"
INSERT INTO @RMVFilterWorkgroupResource([FilterId], [MemberType], [MemberId], [Createdby], [CreatedOn]) 
VALUES (@FilterId, '{0}', '{1}', @CreatedBy, @CreatedOn);";

        /// <summary>
        /// Marks redundant members as Deleted and copies only the rest into
        /// RMVFilterWorkgroupResource. A workgroup is dropped when its direct parent is also
        /// listed. A resource is dropped when it is a non-historical member of a listed workgroup.
        /// For example, if W1 is the parent of W2 and R1 belongs to W1, then from W1, W2 and R1
        /// only W1 is stored. GetCriteriaQuery later expands W1 back to its children and members.
        /// </summary>
        private const string AddWorkgroupResource = @"
UPDATE @RMVFilterWorkgroupResource
  SET 
      Deleted = 0x1
FROM @RMVFilterWorkgroupResource rw
     INNER JOIN WorkgroupRelation wr WITH(NOLOCK) ON rw.MemberType = 'w'
                                                     AND rw.MemberId = wr.ChildWorkgroupID
                                                     AND EXISTS
(
    SELECT TOP 1 1
    FROM @RMVFilterWorkgroupResource rw2
    WHERE rw2.MemberType = 'w'
          AND rw2.MemberId = wr.ParentWorkgroupID
);
UPDATE @RMVFilterWorkgroupResource
  SET 
      Deleted = 0x1
FROM @RMVFilterWorkgroupResource rw
     INNER JOIN WorkgroupMember wm WITH(NOLOCK) ON rw.MemberType = 'r'
                                                   AND wm.ResourceId = rw.MemberId
                                                   AND wm.Historical = 0x0
                                                   AND EXISTS
(
    SELECT TOP 1 1
    FROM @RMVFilterWorkgroupResource rw2
    WHERE rw2.MemberType = 'w'
          AND rw2.MemberId = wm.WorkgroupId
);
INSERT INTO [dbo].[RMVFilterWorkgroupResource]
([FilterId], 
 [MemberType], 
 [MemberId], 
 [Createdby], 
 [CreatedOn]
)
       SELECT [FilterId], 
              [MemberType], 
              [MemberId], 
              [Createdby], 
              [CreatedOn]
       FROM @RMVFilterWorkgroupResource
       WHERE Deleted = 0x0;";

        /// <summary>
        /// One row per location id, with the id inlined as a quoted literal.
        /// </summary>
        private const string AddResourceLocationQuery = @"
INSERT INTO [dbo].[RMVFilterResourceLocation]([FilterId], [ResourceLocationId], [CreatedBy], [CreatedOn])
VALUES (@FilterId, '{0}', @CreatedBy, @CreatedOn);";

        private const string AddResourceRequestStatusQuery = @"
INSERT INTO [dbo].[RMVFilterResourceRequestStatus]([FilterId], [Status], [CreatedBy], [CreatedOn])
VALUES (@FilterId, {0}, @CreatedBy, @CreatedOn);";

        /// <summary>
        /// One row per customer id, with the id inlined as a quoted literal.
        /// </summary>
        private const string AddCustomerQuery = @"
INSERT INTO [dbo].[RMVFilterCustomer]([FilterId], [CustomerId], [CreatedBy], [CreatedOn])
VALUES (@FilterId, '{0}', @CreatedBy, @CreatedOn);";

        /// <summary>
        /// One row per project id, with the id inlined as a quoted literal.
        /// </summary>
        private const string AddProjectQuery = @"
INSERT INTO [dbo].[RMVFilterProject]([FilterId], [ProjectId], [CreatedBy], [CreatedOn])
VALUES (@FilterId, '{0}', @CreatedBy, @CreatedOn);";

        /// <summary>
        /// One row per cost center id, with the id inlined as a quoted literal.
        /// </summary>
        private const string AddCostCenterQuery = @"
INSERT INTO [dbo].[RMVFilterCostCenter]([FilterId], [CostCenterId], [CreatedBy], [CreatedOn])
VALUES (@FilterId, '{0}', @CreatedBy, @CreatedOn);";

        /// <summary>The demand criteria cache region.</summary>
        private const CommonServices.CPCache.CacheRegion CacheRegion = CommonServices.CPCache.CacheRegion.Application;

        /// <summary>The demand criteria cache serializer.</summary>
        private const CommonServices.CPCache.CacheSerializer DefaultCacheSerializer = CommonServices.CPCache.CacheSerializer.Json;

        private const string DeleteCriteriaQuery = @"
SET NOCOUNT ON;

DECLARE @Id UNIQUEIDENTIFIER;

SELECT @Id = r.FilterId
FROM dbo.RMVFilter r WITH (NOLOCK)
WHERE r.FilterId = @FilterId AND r.IsRSWReady = 0x01      

IF @Id IS NOT NULL
BEGIN
    UPDATE RMVDefaults
    SET FilterId = '00000000-0000-0000-0000-000000000000'
    WHERE FilterId = @Id;

    DELETE RMVFilter
    WHERE FilterId = @Id;
    DELETE RMVFilterCriteria
    FROM dbo.RMVFilterCriteria rc WITH (NOLOCK)
         INNER JOIN dbo.RMVFilterExpression re WITH (NOLOCK) ON re.ExpressionId = rc.ExpressionId
                                                            AND re.FilterId = @Id;
    DELETE RMVFilterExpression
    WHERE FilterId = @Id;

    DELETE RMVFilterEntity
    WHERE FilterId = @Id;

    DELETE RMVFilterResourceFunction
    WHERE FilterId = @Id;

    DELETE RMVFilterWorkgroupResource
    WHERE FilterId = @Id;

    DELETE RMVFilterResourceRequestStatus
    WHERE FilterId = @Id;

    DELETE RMVFilterResourceLocation
    WHERE FilterId = @Id;

    DELETE RMVFilterCustomer
    WHERE FilterId = @FilterId;

    DELETE RMVFilterProject
    WHERE FilterId = @FilterId;

    DELETE RMVFilterCostCenter
    WHERE FilterId = @FilterId;
  
END

SET NOCOUNT OFF;";

        private const string GetCriteriaQuery = @"
SET NOCOUNT ON;

DECLARE @t TABLE(FilterId UNIQUEIDENTIFIER);
DECLARE  @W Table (FilterId UNIQUEIDENTIFIER, WorkgroupId  UNIQUEIDENTIFIER);

INSERT INTO @t
       SELECT r.FilterId
       FROM dbo.RMVFilter r WITH (NOLOCK)
       WHERE r.IsRSWReady = 0x01;

INSERT INTO @W (FilterId, WorkgroupId)
SELECT f.FilterId Id,
       w.WorkgroupId 
FROM dbo.RMVFilterWorkgroupResource f WITH (NOLOCK)
     INNER JOIN @t t ON f.FilterId = t.FilterId
     INNER JOIN dbo.Workgroup w WITH (NOLOCK) ON f.MemberId = w.WorkgroupId AND w.Deleted =0x0
WHERE f.MemberType = 'w';

INSERT INTO @W (FilterId, WorkgroupId)
 SELECT DISTINCT w1.FilterId, w.WorkgroupId
         FROM @W w1
              INNER JOIN WorkgroupRelation wr WITH (NOLOCK) ON w1.WorkgroupId = wr.ParentWorkgroupID
              INNER JOIN Workgroup w WITH (NOLOCK) ON wr.ChildWorkgroupId = w.WorkgroupId
                                                      AND w.Deleted = 0x00
		   WHERE  NOT EXISTS(SELECT  TOP 1 1 FROM  @w w2 WHERE  w2.FilterId =  w1.FilterId  AND w2.WorkgroupId = w.WorkgroupId);

SELECT f.FilterId Id,
       f.Name,
       f.Shared,       
       f.InclResourcePrimaryFunction IncludePrimaryFunctions,
       f.CreatedOn,
       f.CreatedBy CreatedById,
       c.FullName CreatedByName,
       f.UpdatedOn,
       f.UpdatedBy UpdatedById,
       u.FullName UpdatedByName,       
       f.StartDate,
       f.FinishDate,
       f.DaysToDisplay,
       f.AvailabilityLowerLimit,
       f.AvailabilityUpperLimit,
       f.AvailabilityType
FROM dbo.RMVFilter f WITH (NOLOCK)
     INNER JOIN @t t ON f.FilterId = t.FilterId
     INNER JOIN dbo.Resources c WITH (NOLOCK) ON f.CreatedBy = c.ResourceId
     LEFT OUTER JOIN dbo.Resources u WITH (NOLOCK) ON f.UpdatedBy = u.ResourceId;


SELECT f.FilterId Id,
       f.EntityType,
       f.[Committed],
       f.NonCommitted
FROM dbo.RMVFilterEntity f WITH (NOLOCK)
     INNER JOIN @t t ON f.FilterId = t.FilterId;

SELECT f.FilterId Id,
       f.Status,
       r.Description
FROM dbo.RMVFilterResourceRequestStatus f WITH (NOLOCK)
     INNER JOIN @t t ON f.FilterId = t.FilterId
     INNER JOIN dbo.ResourceRequestStatus r WITH (NOLOCK) ON f.Status = r.Code

SELECT l.FilterId Id, 
       rl.ResourceLocationId EntityId, 
       rl.Description Name
FROM dbo.RMVFilterResourceLocation l WITH(NOLOCK)
     INNER JOIN @t t ON l.FilterId = t.FilterId
     INNER JOIN ResourceLocation rl WITH(NOLOCK) ON l.ResourceLocationId = rl.ResourceLocationId AND rl.Deleted =0x0;

SELECT f.FilterId Id,
       fd.FunctionId EntityId,
       fd.Name
FROM dbo.RMVFilterResourceFunction f WITH (NOLOCK)
     INNER JOIN @t t ON f.FilterId = t.FilterId
     INNER JOIN dbo.FunctionDescription fd WITH (NOLOCK) ON f.FunctionId = fd.FunctionId;

SELECT w1.FilterId Id,
       w.WorkgroupId EntityId,
       w.FullName Name
FROM  @w w1
     INNER JOIN dbo.Workgroup w WITH (NOLOCK) ON w1.WorkgroupId = w.WorkgroupId

SELECT f.FilterId Id,
       r.ResourceId EntityId,
       r.FullName Name
FROM dbo.RMVFilterWorkgroupResource f WITH (NOLOCK)
     INNER JOIN @t t ON f.FilterId = t.FilterId
     INNER JOIN dbo.Resources r WITH (NOLOCK) ON f.MemberId = r.ResourceId AND r.Deleted =0x0
WHERE f.MemberType = 'r'
UNION  
SELECT w1.FilterId Id,
       r.ResourceId EntityId,
       r.FullName Name
     FROM  @w w1
	 INNER JOIN WorkgroupMember wm WITH (NOLOCK) ON  wm.WorkgroupId= w1.WorkgroupId AND wm.Historical=0x0
	 INNER JOIN  Resources r WITH (NOLOCK)  ON r.ResourceId= wm.resourceId  AND r.deleted =0x0;

SELECT cf.FilterId Id, 
       c.CustomerId EntityId, 
       c.Name
FROM dbo.RMVFilterCustomer cf WITH(NOLOCK)
     INNER JOIN @t t ON cf.FilterId = t.FilterId
     INNER JOIN dbo.Customer c WITH(NOLOCK) ON c.CustomerId = cf.CustomerId
                                               AND c.Deleted = 0x0;
                                             
 SELECT pf.FilterId Id, 
       p.ProjectId EntityId, 
       p.Name
FROM dbo.RMVFilterProject pf WITH(NOLOCK)
     INNER JOIN @t t ON pf.FilterId = t.FilterId
     INNER JOIN dbo.Project p WITH(NOLOCK) ON p.ProjectId = pf.ProjectId
                                              AND p.Deleted = 0x0
                                              AND p.ProjectStatus <> 'C'
                                              AND p.ProjectStatus IN(SELECT DISTINCT 
                                                                            StatusCode
                                                                     FROM ScenarioCommittedStatus WITH(NOLOCK)
                                                                     WHERE(Type = 'PRJ'
                                                                           OR TYPE = 'PRT')
                                                                          AND HistogramIncluded = 0x1);

SELECT rfc.FilterId Id, 
       cc.CostCenter EntityId, 
       cc.Name
FROM dbo.RMVFilterCostCenter rfc WITH(NOLOCK)
     INNER JOIN @t t ON rfc.FilterId = t.FilterId
     INNER JOIN dbo.CostCenters cc WITH(NOLOCK) ON cc.CostCenter = rfc.CostCenterId
                                                   AND cc.Deleted = 0x0;

SET NOCOUNT OFF;
";

        private const string UpdateCriteriaQuery = @"
SET NOCOUNT ON;

DECLARE @CreatedOn DATETIME = GETDATE();
DECLARE @UpdatedOn DATETIME = GETDATE();
DECLARE @RMVFilterWorkgroupResource  TABLE 
(
	FilterId		UNIQUEIDENTIFIER,
	MemberType		VARCHAR(3),
	MemberId		UNIQUEIDENTIFIER,
	Createdby		UNIQUEIDENTIFIER,
	CreatedOn		DATETIME, 
	Deleted			BIT DEFAULT 0x0
);


UPDATE [dbo].[RMVFilter]
  SET
      [Name] = @Name,
      [Shared] = @Shared,
      [InclResourcePrimaryFunction] = @InclResourcePrimaryFunction,
      [UpdatedOn] = @UpdatedOn,
      [UpdatedBy] = @UpdatedBy,
      [StartDate] = @StartDate,
      [FinishDate] = @FinishDate,
      [DaysToDisplay] = @DaysToDisplay,
      [AvailabilityLowerLimit] = @AvailabilityLowerLimit,
      [AvailabilityUpperLimit] = @AvailabilityUpperLimit,
      [AvailabilityType] = @AvailabilityType
      
WHERE FilterId = @FilterId AND IsRSWReady = 0x01;

IF @@ROWCOUNT = 1
BEGIN        
    DELETE RMVFilterEntity
    WHERE FilterId = @FilterId;

    DELETE RMVFilterResourceFunction
    WHERE FilterId = @FilterId;

    DELETE RMVFilterWorkgroupResource
    WHERE FilterId = @FilterId;

    DELETE RMVFilterResourceRequestStatus
    WHERE FilterId = @FilterId;

    DELETE RMVFilterResourceLocation
    WHERE FilterId = @FilterId;

    DELETE RMVFilterCustomer
    WHERE FilterId = @FilterId;

    DELETE RMVFilterProject
    WHERE FilterId = @FilterId;

    DELETE RMVFilterCostCenter
    WHERE FilterId = @FilterId;

    {0}{1}{2}{3}{4}{5}{6}{7}{8}
END

SET NOCOUNT OFF;
";

        #endregion Constants

        #region Fields

        /// <summary>
        /// Supplies the connection for every query and the transaction scope that Get uses.
        /// </summary>
        private readonly IConnectionProvider _connectionProvider;

        #endregion Fields

        #region Constructors

        /// <summary>Initializes a new instance of the <see cref="DemandCriteriaRepository"/> class.</summary>
        /// <param name="connectionProvider">The connection provider.</param>
        public DemandCriteriaRepository(IConnectionProvider connectionProvider)
        {
            // A null provider is rejected here, at construction, rather than at the first query.
            connectionProvider.ArgumentIsNotNull(nameof(connectionProvider));
            _connectionProvider = connectionProvider;
        }

        #endregion Constructors

        #region Methods

        /// <summary>The add.</summary>
        /// <param name="entity">The demand criteria</param>
        /// <returns>The added <see cref="DemandCriteriaModel" />.</returns>
        public DemandCriteriaModel Add(DemandCriteriaModel entity)
        {
            entity.ArgumentIsNotNull(nameof(entity));
            // An empty id gets a fresh GUID, so callers can pass a new model or one with a preset
            // id.
            var id = entity.Id == Guid.Empty ? Guid.NewGuid() : entity.Id;

            // Wrapped in DynamicParameters so GetQuery can add status parameters to the same bag.
            // ResourceId, CreatedBy and UpdatedBy all take the creator's id. CreatedBy and
            // FunctionCriteria are dereferenced here, so a model without them throws.
            var parameters = new DynamicParameters(new
            {
                FilterId = id,
                ResourceId = entity.CreatedBy.Id,
                Name = entity.Name,
                Shared = entity.Shared,
                InclResourcePrimaryFunction = entity.FunctionCriteria.IncludePrimaryFunctions,
                CreatedBy = entity.CreatedBy.Id,
                UpdatedBy = entity.CreatedBy.Id,
                StartDate = entity.StartDate,
                FinishDate = entity.FinishDate,
                DaysToDisplay = entity.DaysToDisplay,
                AvailabilityLowerLimit = entity.AvailabilityLowerLimit,
                AvailabilityUpperLimit = entity.AvailabilityUpperLimit,
                AvailabilityType = entity.AvailabilityType
            });

            // Must run before Execute, because it adds the @RequestStatusN parameters to the bag
            // that is passed there.
            var query = GetQuery(AddCriteriaQuery, entity, parameters);
            using (var connection = this._connectionProvider.GetConnection())
            {
                // The whole batch, parent insert plus every fragment, is sent as a single command
                // on one connection.
                connection.Execute(query, parameters);
            }

            // Rereads the record so the caller gets database values such as CreatedOn and creator
            // names. SingleOrDefault yields null when Get does not return it, for example when the
            // creator is missing from Resources. Get filters only by Id.
            return Get(new DemandCriteriaArgs { Id = id, ResourceId = entity.CreatedBy.Id }).SingleOrDefault();
        }

        /// <summary>The delete.</summary>
        /// <param name="args">The demand criteria request arguments.</param>
        public void Delete(DemandCriteriaArgs args)
        {
            // Parameter validation.
            args.ArgumentIsNotNull(nameof(args));
            // Both checks run against args itself.
            args.ArgumentIsNotNull(nameof(args.Id));

            // An empty id is a no-op: the database and the cache are not touched.
            if (args.Id == Guid.Empty)
            {
                return;
            }

            // The delete script reads only @FilterId.
            var parameters = new
            {
                args.ResourceId,
                FilterId = args.Id
            };

            // Query.
            using (var connection = this._connectionProvider.GetConnection())
            {
                // The DemandCriterias entry in the application cache region is removed afterwards,
                // and only when this statement did not throw.
                connection.Execute(DeleteCriteriaQuery, parameters);
            }

            // Cache.
            CommonServices.CPCache.MemCache.CacheRemove(
                CommonServices.CPCache.CacheKeys.DemandCriterias, 
                CacheRegion,
                true);
        }

        /// <summary>The get.</summary>
        /// <param name="args">The demand criteria request arguments.</param>
        /// <returns>A enumerable collection of <see cref="DemandCriteriaModel" />.</returns>
        public IEnumerable<DemandCriteriaModel> Get(DemandCriteriaArgs args)
        {
            // Parameter validation.
            args.ArgumentIsNotNull(nameof(args));

            // Query.
            ILookup<Guid, DemandTypeCriteriaModel> demandTypeCriteria;
            // Filled in result-set order, so index 0 is locations, then 1 functions, 2 workgroups,
            // 3 resources, 4 customers, 5 projects and 6 cost centers. The model mapping below
            // relies on these indexes.
            List<ILookup<Guid, IdentityModel<Guid>>> identityCriterias = new List<ILookup<Guid, IdentityModel<Guid>>>();
            ILookup<Guid, IdentityModel<string>> resourceRequestStatusCriteria;

            // Suppresses any ambient transaction, so these reads run outside the caller's
            // transaction scope.
            using (this._connectionProvider.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
            {
                List<dynamic> toReturn;

                using (var connection = this._connectionProvider.GetConnection())
                {
                    // Each Read consumes the next result set, so the reads must follow the SELECT
                    // order of GetCriteriaQuery.
                    using (var results = connection.QueryMultiple(GetCriteriaQuery))
                    {
                        // Parent rows are kept as dynamic rows and mapped once every child set has
                        // been read.
                        toReturn = results.Read().ToList();

                        // Demand types are keyed by filter id. Enum.Parse throws when EntityType
                        // is not a DemandType name.
                        demandTypeCriteria = results.Read().ToLookup(
                            x => (Guid)x.Id,
                            x => new DemandTypeCriteriaModel
                                 {
                                     Committed = x.Committed,
                                     NonCommitted = x.NonCommitted,
                                     DemandType = Enum.Parse(typeof(DemandType), x.EntityType)
                                 });

                        // Statuses are keyed by filter id. The code stays as text, and the
                        // description comes from the ResourceRequestStatus join.
                        resourceRequestStatusCriteria = results.Read().ToLookup(
                            x => (Guid)x.Id,
                            x => new IdentityModel<string>
                                 {
                                     Id = x.Status,
                                     Name = x.Description
                                 });

                        // The remaining seven sets share the Id/EntityId/Name shape, so one loop
                        // reads them all until the reader is consumed.
                        while (!results.IsConsumed)
                        {
                            // Each set becomes a lookup from filter id to id/name pairs. EntityId
                            // is cast to Guid, so each of these sets must return GUID ids.
                            identityCriterias.Add(
                             results.Read().ToLookup(
                                x => (Guid)x.Id,
                                x => new IdentityModel<Guid>
                                     {
                                         Id = (Guid)x.EntityId,
                                         Name = x.Name
                                     }));
                        }
                    }
                }

                // An ILookup returns an empty sequence for a missing key, so a record with no rows
                // in a child table gets an empty criteria list rather than null. ToList
                // materializes the models while the lookups are in scope.
                IEnumerable<DemandCriteriaModel> toReturn2 = toReturn.Select(
                        demandCriteria => new DemandCriteriaModel
                                          {
                                              AvailabilityLowerLimit = demandCriteria.AvailabilityLowerLimit,
                                              AvailabilityUpperLimit = demandCriteria.AvailabilityUpperLimit,
                                              AvailabilityType = demandCriteria.AvailabilityType,
                                              Name = demandCriteria.Name,
                                              Shared = demandCriteria.Shared, 
                                              Id = demandCriteria.Id,
                                              CreatedOn = demandCriteria.CreatedOn,
                                              CreatedBy =
                                                  new IdentityModel<Guid>
                                                  {
                                                      Id = demandCriteria.CreatedById,
                                                      Name = demandCriteria.CreatedByName
                                                  },
                                              UpdatedOn = demandCriteria.UpdatedOn,
                                              UpdatedBy =
                                                  new IdentityModel<Guid>
                                                  {
                                                      Id = demandCriteria.UpdatedById,
                                                      Name = demandCriteria.UpdatedByName
                                                  },
                                              WorkgroupCriteria =
                                                  new WorkgroupCriteriaModel(identityCriterias[2][demandCriteria.Id]),
                                              FunctionCriteria =
                                                  new FunctionCriteriaModel(identityCriterias[1][demandCriteria.Id])
                                                  {
                                                      IncludePrimaryFunctions = demandCriteria.IncludePrimaryFunctions
                                                  },
                                              ResourceCriteria =
                                                  new ResourceCriteriaModel(identityCriterias[3][demandCriteria.Id]),
                                              DemandTypeCriteria = new List<DemandTypeCriteriaModel>(demandTypeCriteria[demandCriteria.Id]),
                                              ResourceLocationCriteria =
                                                  new ResourceLocationCriteriaModel(identityCriterias[0][demandCriteria.Id]),
                                              CustomerCriteria =
                                                  new ItemCriteriaModel(identityCriterias[4][demandCriteria.Id]),
                                              ProjectCriteria =
                                                  new ItemCriteriaModel(identityCriterias[5][demandCriteria.Id]),
                                              CostCenterCriteria =
                                                  new ItemCriteriaModel(identityCriterias[6][demandCriteria.Id]),
                                              StartDate = demandCriteria.StartDate,
                                              FinishDate = demandCriteria.FinishDate,
                                              DaysToDisplay = demandCriteria.DaysToDisplay,
                                              ResourceRequestStatusCriteria =
                                                  new ResourceRequestStatusCriteriaModel(resourceRequestStatusCriteria[demandCriteria.Id])
                                          }).ToList();

                // A null Id returns every record; otherwise only the matching one is kept. Names
                // sort with culture-aware, case-insensitive comparison, so "alpha" precedes
                // "Beta". The source list is already materialized, so enumerating later makes no
                // database call.
                return toReturn2.Where(x => args.Id == null || x.Id == args.Id).OrderBy(
                    n => n.Name,
                    StringComparer.CurrentCultureIgnoreCase);
            }
        }

        /// <summary>
        /// Builds the nine fragments in the placeholder order of AddCriteriaQuery and
        /// UpdateCriteriaQuery; entries left empty when a list has no items. Union compares the
        /// anonymous pairs by value, so a duplicate (type, id) pair appears once. For example,
        /// workgroup A and resource B give one 'w' insert and one 'r' insert. The fixed pruning
        /// script always fills {1}, even with no members. Every criteria property must be non-null.
        /// </summary>
        private static string GetQuery(string baseQuery, DemandCriteriaModel entity, DynamicParameters parameters)
        {
            var members = entity.WorkgroupCriteria.Criterias
                       .Select(x => new { MemberType = 'w', MemberId = x.Id })
                       .Union(entity.ResourceCriteria.Criterias.Select(x => new { MemberType = 'r', MemberId = x.Id }));

            return string.Format(
                baseQuery,
                string.Join(
                    string.Empty,
                    members.Select(
                        x => string.Format(AddMemberQuery, x.MemberType, x.MemberId))),
                string.Join(string.Empty, AddWorkgroupResource),
                string.Join(
                    string.Empty,
                    entity.FunctionCriteria.Criterias.Select(
                        x => string.Format(AddFunctionQuery, x.Id))),
                string.Join(
                    string.Empty,
                    entity.DemandTypeCriteria.Select(
                        x => string.Format(AddDemandCriteriaQuery, x.DemandType.ToString(), x.Committed ? "0x01" : "0x00", x.NonCommitted ? "0x01" : "0x00"))),
                string.Join(
                    string.Empty,
                    entity.ResourceRequestStatusCriteria.Criterias.Select(
                        (x, index) =>
                        {
                            // The index keeps names unique within the batch: two statuses give
                            // @RequestStatus0 and @RequestStatus1.
                            var parameterName = "@RequestStatus" + index.ToString(CultureInfo.InvariantCulture);
                            // Each value is added as text to the shared bag. string.Format
                            // evaluates the joins eagerly, so every parameter exists before the
                            // caller executes the query.
                            parameters.Add(parameterName, x.Id.ToString());
                            return string.Format(AddResourceRequestStatusQuery, parameterName);
                        })),
                string.Join(
                    string.Empty,
                    entity.ResourceLocationCriteria.Criterias.Select(
                        x => string.Format(AddResourceLocationQuery, x.Id))),
                string.Join(
                    string.Empty,
                    entity.CustomerCriteria.Criterias.Select(
                         x => string.Format(AddCustomerQuery, x.Id))),
                string.Join(
                    string.Empty,
                    entity.ProjectCriteria.Criterias.Select(
                        x => string.Format(AddProjectQuery, x.Id))),
                string.Join(
                    string.Empty,
                    entity.CostCenterCriteria.Criterias.Select(
                        x => string.Format(AddCostCenterQuery, x.Id))));
        }

        /// <summary>The update.</summary>
        /// <param name="entity">The demand criteria.</param>
        /// <returns>The updated <see cref="DemandCriteriaModel" />.</returns>
        public DemandCriteriaModel Update(DemandCriteriaModel entity)
        {
            entity.ArgumentIsNotNull(nameof(entity));
            // An empty id becomes a new GUID. A new GUID matches no existing row, so the script
            // writes nothing and the Single call below throws.
            var id = entity.Id == Guid.Empty ? Guid.NewGuid() : entity.Id;

            // CreatedBy is passed because the child inserts stamp @CreatedBy. UpdatedBy must be
            // set on the model, since its Id is read here.
            var parameters = new DynamicParameters(new
            {
                FilterId = id,
                Name = entity.Name,
                Shared = entity.Shared,
                InclResourcePrimaryFunction = entity.FunctionCriteria.IncludePrimaryFunctions,
                CreatedBy = entity.CreatedBy.Id,
                UpdatedBy = entity.UpdatedBy.Id,
                StartDate = entity.StartDate,
                FinishDate = entity.FinishDate,
                DaysToDisplay = entity.DaysToDisplay,
                AvailabilityLowerLimit = entity.AvailabilityLowerLimit,
                AvailabilityUpperLimit = entity.AvailabilityUpperLimit,
                AvailabilityType = entity.AvailabilityType
            });

            using (var connection = this._connectionProvider.GetConnection())
            {
                // The query is built inline, so the status parameters join the bag before it is
                // executed.
                connection.Execute(GetQuery(UpdateCriteriaQuery, entity, parameters), parameters);
            }

            // Single throws when the record is not returned: when the id matched no IsRSWReady
            // row, or when its creator is missing from Resources.
            return Get(new DemandCriteriaArgs { Id = id, ResourceId = entity.CreatedBy.Id }).Single();
        }
        #endregion Methods
    }
}
