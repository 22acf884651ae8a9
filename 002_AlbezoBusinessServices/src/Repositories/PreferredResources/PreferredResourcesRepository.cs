/*
 * Builds a preferred-resources entity for one resource id by running a single SQL batch and
 * mapping its result sets in order. The sets are the echoed id, the preferred resources with a
 * per-day conversion factor, personal groups, group membership and associated workgroups. Reads
 * work only by id, since Get and the add command throw NotSupportedException. Update and delete
 * each build one RepositoryDbCommand carrying @ResourceId and hand it to the personal group and
 * preferred resource sub-repositories, which share the "pr" named parameters for updates. An
 * update given no committed copy reloads it through the private GetById first.
 */
namespace Albezo.BusinessServices.Repositories.PreferredResources
{
    using Albezo.BusinessServices.WebEntities.PreferredResources;
    using Albezo.CommonServices.Framework;

    using Dapper;

    using System;
    using System.Collections.Generic;
    using System.Data.SqlClient;
    using System.Linq;
    using System.Transactions;

    /// <summary>
    /// Preferred resource repository respoinsible for CRUDing everything that has to do with preferred resources.
    /// </summary>
    public class PreferredResourcesRepository : WebEntityRepositoryBase<PreferredResourcesEntity, Guid, PreferredResourcesEntityFilter>
    {
        /// <summary>
        /// Defines the _namedParameters.
        /// </summary>
        private readonly NamedParameters _namedParameters = new NamedParameters("pr");

        /// <summary>
        /// Defines the _personalGroupRepository.
        /// </summary>
        private readonly PersonalGroupRepository _personalGroupRepository = new PersonalGroupRepository();

        /// <summary>
        /// Defines the _preferredResourceRepository.
        /// </summary>
        private readonly PreferredResourceRepository _preferredResourceRepository = new PreferredResourceRepository();

        /// <summary>
        /// Defines the RetrievalQuery.
        /// </summary>
        private const string RetrievalQuery = @"
        IF EXISTS (SELECT ResourceId FROM Resources r WITH (NOLOCK) WHERE r.ResourceId = @ResourceId AND r.Deleted = 0x0)
        BEGIN
		    SET NOCOUNT ON

            SELECT @ResourceId

		    DECLARE @ConversionToDay NUMERIC(5,3)=8

		    DECLARE @Resources TABLE
		    (
			    PResourceId				UNIQUEIDENTIFIER,
			    GlobalWorkgroupId		UNIQUEIDENTIFIER,
			    WorkgroupId				UNIQUEIDENTIFIER,
			    ConversionToDay			NUMERIC (5,3),
				Name					NVARCHAR(200),
				AlternateName			NVARCHAR(200),
				FullName				NVARCHAR(403)		

		    )

		    SELECT	@ConversionToDay=ConversionToDay
		    FROM	ServerSettings WITH (NOLOCK)
		    WHERE	ConversionToDay > 0


		    INSERT INTO @Resources(PResourceId, GlobalWorkgroupId, WorkgroupId, ConversionToDay, Name, AlternateName, FullName)
		    SELECT	distinct re.PResourceId, wm.GlobalWorkgroupId, wm.WorkgroupId,
				    CASE
					    WHEN rp.ConversionToDay > 0 THEN  rp.ConversionToDay
					    ELSE w.ConversionToDay
				    END,
					r.Name, r.AlternateName, r.FullName
		    FROM   PreferredResource  re WITH (NOLOCK)
				    INNER JOIN WorkgroupMember wm WITH (NOLOCK) ON wm.ResourceId =re.PResourceId AND wm.Historical=0x0  AND re.resourceid=@resourceid 
				    INNER JOIN Workgroup w ON w.WorkgroupId=wm.WorkgroupId
				    INNER JOIN ResourcePayroll rp WITH (NOLOCK) ON rp.ResourceId=re.PResourceId
				    INNER JOIN Resources r WITH (NOLOCK) ON re.PResourceId = r.ResourceId AND r.deleted = 0x0
            -- $$FEATUREFILTER$$
            

		    UPDATE  @Resources SET ConversionToDay=wgp.ConversionToDay
		    FROM	@Resources re
				    INNER JOIN Workgroup w WITH (NOLOCK) ON  re.WorkgroupId=w.WorkgroupId AND re.ConversionToDay=0
				    CROSS APPLY
				    (
					    SELECT TOP 1 ConversionToDay
					    FROM	Workgroup wgp WITH (NOLOCK) WHERE   wgp.ConversionToDay<>0
							    AND wgp.Deleted=0x0   AND (wgp.IncludeChildren=0x1 AND wgp.OBS =  LEFT(w.OBS,LEN(wgp.OBS)))
							    ORDER BY LEN(wgp.OBS)  DESC
				    )wgp

		    UPDATE  @Resources
		    SET		ConversionToDay=@ConversionToDay
		    WHERE	ConversionToDay=0

			--Preferred Resources
		    SELECT  r.PResourceId Id, r.Name Name, r.AlternateName AlternateName, r.FullName FullName, ConversionToDay
		    FROM	@Resources r
			ORDER BY r.FullName

		    --Personal Groups
		    SELECT GroupId, Name, Description 
			FROM PersonalGroup WITH (NOLOCK) 
			WHERE ResourceId = @ResourceId 
			ORDER BY Name

		    --Personal Group Membership
		    SELECT GroupId, pg.PResourceId FROM PersonalGroupMember pg WITH (NOLOCK)
				    INNER JOIN Resources r WITH (NOLOCK) ON r.ResourceId=pg.PResourceId
		    WHERE pg.ResourceId = @ResourceId
		    ORDER BY r.FullName

		    --Associated workgroups
		    SELECT DISTINCT WorkgroupId, 0 Refresh, 0 Remove FROM @Resources

		    SET NOCOUNT OFF
        END        		
		";

        /// <summary>
        /// Defines the featureFilter.
        /// </summary>
        private const string featureFilter = @"
			-- feature code filter
			WHERE re.PResourceId in (
				select f.resourceid
				from (
					SELECT f.ResourceId,f.featurecode
					FROM    ResourceFeature f WITH (NOLOCK) 
					WHERE f.ResourceId = re.PResourceId
					UNION
					SELECT	f.ResourceId,f.featurecode
					FROM	vResRoleFeat f (noexpand)
					WHERE f.ResourceId = re.PResourceId
				) as f 
				WHERE f.featurecode in ($$FEATURES$$)
			)
        ";

        /// <summary>
        /// Gets resources at the entity level. This method is not supported and instead
        /// combines all of the necessary information to build a preferred resource entity within the
        /// <see cref="GetById(Guid, PreferredResourcesEntityFilter)"/> method.
        /// </summary>
        /// <param name="filter"></param>
        /// <returns></returns>
        public override IEnumerable<PreferredResourcesEntity> Get(PreferredResourcesEntityFilter filter = null)
        {
            // Retrieval exists only per resource id, so callers must use GetById.
            throw new NotSupportedException();
        }

        /// <summary>
        /// The GetById.
        /// </summary>
        /// <param name="ids">The ids<see cref="Guid[]"/>.</param>
        /// <param name="filter">The filter<see cref="PreferredResourcesEntityFilter"/>.</param>
        /// <returns>The <see cref="IEnumerable{PreferredResourcesEntity}"/>.</returns>
        public override IEnumerable<PreferredResourcesEntity> GetById(Guid[] ids, PreferredResourcesEntityFilter filter = null)
        {
            // Each id runs its own batch, and ids whose resource is missing or deleted yield null
            // and are dropped, so the result can be shorter than ids. Select is lazy, so the
            // queries run only on enumeration and run again on every re-enumeration.
            return ids.Select(id => this.GetById(id, filter)).Where(x => x != null);
        }

        /// <summary>
        /// The GetAddCommand.
        /// </summary>
        /// <param name="entity">The entity<see cref="PreferredResourcesEntity"/>.</param>
        /// <returns>The <see cref="RepositoryDbCommand"/>.</returns>
        protected override RepositoryDbCommand GetAddCommand(PreferredResourcesEntity entity)
        {
            // Adding is not supported by this repository.
            throw new NotSupportedException();
        }

        /// <summary>
        /// The GetDeleteCommand.
        /// </summary>
        /// <param name="entity">The entity<see cref="PreferredResourcesEntity"/>.</param>
        /// <returns>The <see cref="RepositoryDbCommand"/>.</returns>
        protected override RepositoryDbCommand GetDeleteCommand(PreferredResourcesEntity entity)
        {
            var command = new RepositoryDbCommand();
            // @ResourceId is set once here, and the same command object is then passed to both
            // sub-repositories.
            command.Parameters.Add("@ResourceId", entity.Id);

            // Personal groups are handed the command before preferred resources, the opposite of
            // the order used in GetUpdateCommand.
            this._personalGroupRepository.GetDeleteCommand(entity, command);
            this._preferredResourceRepository.GetDeleteCommand(entity, command);

            return command;
        }

        /// <summary>
        /// The GetUpdateCommand.
        /// </summary>
        /// <param name="uncommitted">The uncommitted<see cref="PreferredResourcesEntity"/>.</param>
        /// <param name="committed">The committed<see cref="PreferredResourcesEntity"/>.</param>
        /// <returns>The <see cref="RepositoryDbCommand"/>.</returns>
        protected override RepositoryDbCommand GetUpdateCommand(PreferredResourcesEntity uncommitted, PreferredResourcesEntity committed = null)
        {
            var command = new RepositoryDbCommand();

            // With no committed snapshot supplied, the current state is reloaded with no feature
            // filter. If the resource is missing or deleted, committed stays null and is passed on
            // as null.
            committed = committed ?? this.GetById(uncommitted.Id);

            command.Parameters.Add("@ResourceId", uncommitted.Id);

            // Both sub-repositories receive the same _namedParameters instance, which lives as
            // long as this repository.
            this._preferredResourceRepository.GetUpdateCommand(uncommitted, committed, command, this._namedParameters);
            this._personalGroupRepository.GetUpdateCommand(uncommitted, committed, command, this._namedParameters);

            return command;
        }

        /// <summary>
        /// The CreateAssociatedWorkgroups.
        /// </summary>
        /// <param name="multi">The multi<see cref="SqlMapper.GridReader"/>.</param>
        /// <param name="preferredResourcesEntity">The preferredResourcesEntity<see cref="PreferredResourcesEntity"/>.</param>
        private static void CreateAssociatedWorkgroups(SqlMapper.GridReader multi, PreferredResourcesEntity preferredResourcesEntity)
        {
            // Reads the last result set, the distinct workgroup ids of the preferred resources,
            // each with Refresh and Remove set to 0.
            preferredResourcesEntity.AssociatedWorkgroups = multi.Read<AssociatedWorkgroup>(true).ToList();
        }

        /// <summary>
        /// The CreateEntity.
        /// </summary>
        /// <param name="multi">The multi<see cref="SqlMapper.GridReader"/>.</param>
        /// <param name="preferredResourcesEntity">The preferredResourcesEntity<see cref="PreferredResourcesEntity"/>.</param>
        /// <returns>The <see cref="PreferredResourcesEntity"/>.</returns>
        private static PreferredResourcesEntity CreateEntity(SqlMapper.GridReader multi, PreferredResourcesEntity preferredResourcesEntity)
        {
            // The calls follow the batch's result-set order because GridReader reads sets one
            // after another; reordering them would map the wrong rows. Resources must also be
            // loaded first, because CreatePersonalGroups joins membership against them.
            CreatePreferredResources(multi, preferredResourcesEntity);

            CreatePersonalGroups(multi, preferredResourcesEntity);
            CreateAssociatedWorkgroups(multi, preferredResourcesEntity);

            return preferredResourcesEntity;
        }

        /// <summary>
        /// The CreatePersonalGroups.
        /// </summary>
        /// <param name="multi">The multi<see cref="SqlMapper.GridReader"/>.</param>
        /// <param name="preferredResourcesEntity">The preferredResourcesEntity<see cref="PreferredResourcesEntity"/>.</param>
        private static void CreatePersonalGroups(SqlMapper.GridReader multi, PreferredResourcesEntity preferredResourcesEntity)
        {
            // Groups come from the third result set, ordered by Name, and belong to the requesting
            // resource.
            preferredResourcesEntity.Groups = multi.Read<PersonalGroup>(true).ToList();

            // Membership rows pair a GroupId with a PResourceId and are used only to link groups
            // to resources below.
            var personalGroupMembers = multi.Read<PersonalGroupMember>(true).ToList();

            // Two inner joins link each group to its member rows by GroupId, then each member row
            // to a preferred resource by PResourceId. Members absent from Resources are skipped,
            // for example those removed by the feature filter or with no current workgroup
            // membership. Example: if group G lists A and B but Resources holds only A,
            // G.Resources receives just A.
            foreach (var item in preferredResourcesEntity.Groups
                .Join(personalGroupMembers, personalGroup => personalGroup.GroupId, personalGroupMember => personalGroupMember.GroupId, (pg, pgm) => new { PersonalGroup = pg, PersonalGroupMember = pgm })
                .Join(preferredResourcesEntity.Resources, r => r.PersonalGroupMember.PResourceId, pr => pr.Id, (pg, pr) => new { PersonalGroupMembers = pg.PersonalGroup.Resources, PreferredResource = pr }))
            {
                item.PersonalGroupMembers.Add(item.PreferredResource);
            }
        }

        /// <summary>
        /// The CreatePreferredResources.
        /// </summary>
        /// <param name="multi">The multi<see cref="SqlMapper.GridReader"/>.</param>
        /// <param name="preferredResourcesEntity">The preferredResourcesEntity<see cref="PreferredResourcesEntity"/>.</param>
        private static void CreatePreferredResources(SqlMapper.GridReader multi, PreferredResourcesEntity preferredResourcesEntity)
        {
            // Rows arrive ordered by FullName with ConversionToDay already resolved in SQL. The
            // query uses the payroll value if above 0, else the workgroup's own value. A remaining
            // 0 takes the nearest OBS-prefix ancestor workgroup with IncludeChildren set, then the
            // positive ServerSettings value, then 8.
            preferredResourcesEntity.Resources = multi.Read<PreferredResource>(true).ToList();
        }

        /// <summary>
        /// The GetById.
        /// </summary>
        /// <param name="id">The id<see cref="Guid"/>.</param>
        /// <param name="filter">The filter<see cref="PreferredResourcesEntityFilter"/>.</param>
        /// <returns>The <see cref="PreferredResourcesEntity"/>.</returns>
        private PreferredResourcesEntity GetById(Guid id, PreferredResourcesEntityFilter filter = null)
        {
            // The anonymous object binds the id as @ResourceId for the batch.
            var parameters = new DynamicParameters(new { ResourceId = id });
            var query = PreferredResourcesRepository.RetrievalQuery;

            // Without a filter, the $$FEATUREFILTER$$ marker stays inside a SQL comment line, so
            // no feature restriction applies.
            if (filter != null)
            {
                var features = new List<string>();
                var index = 0;
                // Each feature becomes its own parameter, and only parameter names are joined into
                // the SQL text. Example: features "X" and "Y" become @Feature0 and @Feature1, and
                // $$FEATURES$$ becomes "@Feature0,@Feature1".
                foreach (string feature in filter.Features)
                {
                    var parameterName = $"@Feature{index++}";
                    parameters.Add(parameterName, feature);
                    features.Add(parameterName);
                }

                // The marker sits after "--", but featureFilter begins with a line break. The SQL
                // comment therefore ends at the marker's line, and the WHERE clause on the
                // following lines takes effect.
                query = query.Replace("$$FEATUREFILTER$$", featureFilter.Replace("$$FEATURES$$", string.Join(",", features)));
            }

            // The entity is created before the query and is returned only if the resource is
            // found.
            var preferredResourcesEntity = new PreferredResourcesEntity(null);

            // The option passed suppresses any ambient transaction for this read.
            using (ConnectionFactory.CreateTransactionScope(TransactionScopeOption.Suppress, TransactionScopeAsyncFlowOption.Suppress))
            using (var connection = ConnectionFactory.GetConnection())
            using (var multi = connection.QueryMultiple(query, parameters))
            {
                // The first result set echoes @ResourceId only when the resource exists with
                // Deleted equal to 0. FirstOrDefault yields Guid.Empty when that set has no row.
                var firstId = multi.Read<Guid>(true).FirstOrDefault();

                // Short circuit, there is no preferred resources entity for the id supplied.
                if (firstId == Guid.Empty)
                {
                    return null;
                }

                // The echoed value equals the requested id and becomes the entity's Id.
                preferredResourcesEntity.Id = firstId;

                // The remaining sets must be read here, inside the using blocks, while the
                // connection and reader are still open. Passing true to Read buffers each set into
                // a list.
                return CreateEntity(multi, preferredResourcesEntity);
            }
        }
    }
}
