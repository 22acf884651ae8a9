/*
 * Appends T-SQL to a shared RepositoryDbCommand so that one resource's preferred-resource list
 * matches an edited entity. GetDeleteCommand clears every preferred row for @ResourceId.
 * GetUpdateCommand adds ids that exist only in the uncommitted list and removes ids that exist
 * only in the committed list, together with their personal group member rows. It then handles
 * associated workgroups: those flagged Refresh have their current members merged in, and those
 * flagged Remove have their current members deleted. With IncludeChildren, a second statement also
 * covers child workgroups found through WorkgroupRelation. The @ResourceId parameter is referenced
 * but never added here.
 */
using System.Collections.Generic;
using System.Linq;
using Albezo.BusinessServices.WebEntities.PreferredResources;
using Albezo.CommonServices.Framework;

namespace Albezo.BusinessServices.Repositories.PreferredResources
{
    /// <summary>
    /// Specific Commands for managing preferred resources
    /// </summary>
    public class PreferredResourceRepository
    {
        private const string DeleteAllPreferredResourcesSql = @"DELETE FROM [dbo].[PreferredResource] WHERE [ResourceId] = @ResourceId
";

        /// <summary>
        /// {0} is the quoted list of removed ids; member rows are removed first so that personal
        /// groups do not keep a resource that is no longer preferred.
        /// </summary>
        private const string DeletePreferredResourcesSql = @"
        DELETE FROM [dbo].[PersonalGroupMember] WHERE [ResourceId] = @ResourceId AND [PResourceId] IN ({0})
        DELETE FROM [dbo].[PreferredResource] WHERE [ResourceId] = @ResourceId AND [PResourceId] IN ({0})

        ";

        /// <summary>
        /// The removal is based on current (non-historical) workgroup membership, so a resource
        /// whose membership is historical is not removed by this statement.
        /// </summary>
        private const string DeletePreferredResourcesByWorkgroupSql = @"
        DELETE p FROM [dbo].[PersonalGroupMember] p INNER JOIN [dbo].[WorkgroupMember] wm WITH (NOLOCK) ON p.PResourceId = wm.ResourceId and wm.Historical = 0x0 WHERE p.[ResourceId] = @ResourceId AND wm.WorkgroupId IN ({0})
        DELETE p FROM [dbo].[PreferredResource] p INNER JOIN [dbo].[WorkgroupMember] wm WITH (NOLOCK) ON p.PResourceId = wm.ResourceId and wm.Historical = 0x0 WHERE p.[ResourceId] = @ResourceId AND wm.WorkgroupId IN ({0})

        ";

        /// <summary>
        /// This covers only the children of the listed parents. The parents' own members come from
        /// the plain statement, because every id sent here also passes the Remove filter used for
        /// that statement.
        /// </summary>
        private const string DeletePreferredResourcesByWorkgroupSqlIncludeChildren = @"
        DELETE p FROM [dbo].[PersonalGroupMember] p INNER JOIN [dbo].[WorkgroupMember] wm WITH (NOLOCK) ON p.PResourceId = wm.ResourceId and wm.Historical = 0x0 WHERE p.[ResourceId] = @ResourceId AND wm.WorkgroupId IN (SELECT ChildWorkgroupID FROM WorkgroupRelation WITH (NOLOCK) WHERE ParentWorkgroupID IN ({0}))
        DELETE p FROM [dbo].[PreferredResource] p INNER JOIN [dbo].[WorkgroupMember] wm WITH (NOLOCK) ON p.PResourceId = wm.ResourceId and wm.Historical = 0x0 WHERE p.[ResourceId] = @ResourceId AND wm.WorkgroupId IN (SELECT ChildWorkgroupID FROM WorkgroupRelation WITH (NOLOCK) WHERE ParentWorkgroupID IN ({0}))

        ";

        private const string InsertPreferredResourcesSql = @"
        MERGE INTO [dbo].[PreferredResource] AS Target
        USING
        (
            SELECT @ResourceId ResourceId, r.ResourceId PreferredResourceId
            FROM Resources r WITH (NOLOCK) INNER JOIN WorkgroupMember wm WITH (NOLOCK) ON r.ResourceId = wm.ResourceId AND wm.Historical = 0
            WHERE r.Deleted=0 AND r.ResourceId IN ({0})
        ) AS Source ON Target.ResourceId = Source.ResourceId AND Target.PResourceId = Source.PreferredResourceId
        WHEN NOT MATCHED THEN INSERT (ResourceId, PResourceId) VALUES (Source.ResourceId, Source.PreferredResourceId);

        ";

        private const string InsertPreferredResourcesByWorkgroupSql = @"
        MERGE INTO [dbo].[PreferredResource] AS Target
        USING
        (
            SELECT @ResourceId ResourceId, r.ResourceId PreferredResourceId
            FROM Resources r WITH (NOLOCK) INNER JOIN WorkgroupMember wm WITH (NOLOCK) ON r.ResourceId = wm.ResourceId AND wm.Historical = 0
            WHERE r.Deleted=0 AND wm.WorkgroupId IN ({0})
        ) AS Source ON Target.ResourceId = Source.ResourceId AND Target.PResourceId = Source.PreferredResourceId
        WHEN NOT MATCHED THEN INSERT (ResourceId, PResourceId) VALUES (Source.ResourceId, Source.PreferredResourceId);

        ";

        private const string InsertPreferredResourcesByWorkgroupSqlIncludeChildren = @"
        MERGE INTO [dbo].[PreferredResource] AS Target
        USING
        (
            SELECT @ResourceId ResourceId, r.ResourceId PreferredResourceId
            FROM Resources r WITH (NOLOCK) INNER JOIN WorkgroupMember wm WITH (NOLOCK) ON r.ResourceId = wm.ResourceId AND wm.Historical = 0
            WHERE r.Deleted=0 AND wm.WorkgroupId IN (SELECT ChildWorkgroupID FROM WorkgroupRelation WITH (NOLOCK) WHERE ParentWorkgroupID IN ({0}))
        ) AS Source ON Target.ResourceId = Source.ResourceId AND Target.PResourceId = Source.PreferredResourceId
        WHEN NOT MATCHED THEN INSERT (ResourceId, PResourceId) VALUES (Source.ResourceId, Source.PreferredResourceId);

        ";
        private RepositoryDbCommand _command;

        private PreferredResourcesEntity _committed;
        private PreferredResourcesEntity _uncommitted;

        internal void GetDeleteCommand(PreferredResourcesEntity uncomitted, RepositoryDbCommand command)
        {
            _uncommitted = uncomitted;
            _command = command;

            DeleteAllPreferredResources();
        }

        /// <summary>
        /// The SQL runs in the order it is appended. A resource added individually but also
        /// belonging to a workgroup marked Remove is therefore deleted again by the last step.
        /// </summary>
        internal void GetUpdateCommand(PreferredResourcesEntity uncomitted, PreferredResourcesEntity comitted, RepositoryDbCommand command, NamedParameters namedParameters)
        {
            _uncommitted = uncomitted;
            _committed = comitted;
            _command = command;

            AddPreferredResources();

            DeletePreferredResources();

            AddPreferredResourcesByWorkgroup();

            DeletePreferredResourcesByWorkgroup();
        }

        private void AddPreferredResources()
        {
            var values = _uncommitted.Resources.Select(x => x.Id).Except(_committed.Resources.Select(x => x.Id)).Select(x => x.ToString()).ToList();

            CreateCommandSql(InsertPreferredResourcesSql, values);
        }

        private void AddPreferredResourcesByWorkgroup()
        {
            // Every Refresh workgroup goes through the plain statement; those that also have
            // IncludeChildren are passed a second time to add their children's members.
            var values = _uncommitted.AssociatedWorkgroups.Where(x => x.Refresh).Select(x => x.WorkgroupId.ToString()).ToList();

            CreateCommandSql(InsertPreferredResourcesByWorkgroupSql, values);

            values = _uncommitted.AssociatedWorkgroups.Where(x => x.Refresh && x.IncludeChildren).Select(x => x.WorkgroupId.ToString()).ToList();

            CreateCommandSql(InsertPreferredResourcesByWorkgroupSqlIncludeChildren, values);
        }

        /// <summary>
        /// An empty list appends nothing, so no empty IN () is produced; otherwise values are
        /// quoted and comma-joined into {0}.
        /// </summary>
        private void CreateCommandSql(string queryStatement, IReadOnlyCollection<string> parameters)
        {
            if (parameters.Count > 0)
            {
                _command.Sql += string.Format(queryStatement, string.Join(",", parameters.Select(x => $"'{x}'")));
            }
        }

        private void DeleteAllPreferredResources()
        {
            _command.Sql += DeleteAllPreferredResourcesSql;
        }

        private void DeletePreferredResources()
        {
            // These are ids present in committed but missing from uncommitted; their personal
            // group member rows are removed with them.
            var values = _committed.Resources.Select(x => x.Id).Except(_uncommitted.Resources.Select(x => x.Id)).Select(x => x.ToString()).ToList();

            CreateCommandSql(DeletePreferredResourcesSql, values);
        }

        private void DeletePreferredResourcesByWorkgroup()
        {
            // This mirrors the Refresh handling: Remove workgroups use the plain delete, and those
            // that also have IncludeChildren additionally use the child-workgroup delete.
            var values = _uncommitted.AssociatedWorkgroups.Where(x => x.Remove).Select(x => x.WorkgroupId.ToString()).ToList();

            CreateCommandSql(DeletePreferredResourcesByWorkgroupSql, values);

            values = _uncommitted.AssociatedWorkgroups.Where(x => x.Remove && x.IncludeChildren).Select(x => x.WorkgroupId.ToString()).ToList();

            CreateCommandSql(DeletePreferredResourcesByWorkgroupSqlIncludeChildren, values);
        }
    }
}
