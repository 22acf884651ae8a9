using System;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.TempDb;
using Dapper;

namespace Albezo.BusinessServices.Project
{
    /// <summary>
    /// Prepares the project environment.
    /// </summary>
    public class ProjectEnvironmentPopulater : IPopulateEnvironment
    {
        #region DML Query

        /// <summary>
        /// The order matters. Settings are loaded first, keyed by project and resource. Tasks come
        /// next, then assignments, resource requests and daily distribution. The later procedures
        /// take no parameters, so they can only work from what the earlier steps have already put
        /// in the workspace.
        /// </summary>
        private const string InsertQuery = @"
            EXEC [~PPW_LoadPPWSettings] @ProjectId, @ResourceId
            EXEC [~PPW_LoadTasks] @ITD, @Lang
            EXEC [~PPW_LoadAssignments]
            EXEC [~PPW_LoadResourceRequests]
            EXEC [~PPW_LoadDailyDistribution]
            ";

        #endregion

        #region Fields

        private readonly Guid _entityId;
        private readonly bool _itd;
        private readonly string _lang;
        private readonly Guid _resourceId;

        #endregion

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectEnvironmentPopulater"/> class.
        /// </summary>
        /// <param name="language">The language of the temp DB.</param>
        /// <param name="itd">Whether we load in ITD mode.</param>
        /// <param name="resourceId">The id of the owning resource.</param>
        /// <param name="entityId">The id of the owning entity.</param>
        public ProjectEnvironmentPopulater(string language, bool itd, Guid resourceId, Guid entityId)
        {
            _itd = itd;
            _lang = language;
            _resourceId = resourceId;
            _entityId = entityId;
        }

        #endregion

        #region Methods

        /// <summary>
        /// Populates the environment.
        /// </summary>
        public void PopulateEnvironment()
        {
            using (var conn = ConnectionFactory.GetConnection())
            {
                // ParseQueryForTempDb rewrites the "~" object names for this resource and entity,
                // so the same batch always targets the scratch objects created by
                // PrepareEnvironment. The whole batch runs as one Execute call on a single
                // connection. PrepareEnvironment must have run first for the same two ids, or the
                // procedures will not exist.
                conn.Execute(InsertQuery.ParseQueryForTempDb(_resourceId, _entityId, true), new {ProjectId = _entityId, ResourceId = _resourceId, ITD = _itd, Lang = _lang});
            }
        }

        #endregion
    }
}
