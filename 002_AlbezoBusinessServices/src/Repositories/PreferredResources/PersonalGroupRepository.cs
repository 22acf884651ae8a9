/*
 * Appends T-SQL to a shared RepositoryDbCommand so that one resource's personal groups and their
 * members match an edited entity. GetDeleteCommand appends one statement that clears every group
 * and member row for @ResourceId. GetUpdateCommand compares the uncommitted and committed entities
 * by GroupId. It inserts new groups, updates changed groups and adds or removes their members, and
 * deletes groups that are no longer present. Group ids and member ids are written into the SQL
 * text as quoted literals. Names and descriptions are sent as command parameters whose names come
 * from the shared NamedParameters. Nothing here adds @ResourceId, so the command has to supply
 * that parameter itself.
 */
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Albezo.BusinessServices.WebEntities.PreferredResources;
using Albezo.CommonServices.Framework;

namespace Albezo.BusinessServices.Repositories.PreferredResources
{
    /// <summary>
    /// Specific Commands for managing personal groups
    /// </summary>
    public class PersonalGroupRepository
    {
        /// <summary>
        /// Member rows are deleted before group rows so that no member row is left behind for a
        /// removed group.
        /// </summary>
        private const string DeleteAllPersonalGroupsAndMembersSql = @"DELETE FROM [dbo].[PersonalGroupMember] WHERE [ResourceId] = @ResourceId
 DELETE FROM [dbo].[PersonalGroup] WHERE [ResourceId] = @ResourceId
";

        /// <summary>
        /// {0} is the group id and {1} is the quoted, comma-separated list of member ids to drop
        /// from that group for this resource.
        /// </summary>
        private const string DeletePersonalGroupMemberSql = @"DELETE FROM [dbo].[PersonalGroupMember] WHERE [ResourceId] = @ResourceId AND [GroupId] = '{0}' AND [PResourceId] IN ({1})
";

        /// <summary>
        /// {0} is the quoted group id list, and it is used in both statements; member rows go
        /// first, as in the delete-all batch.
        /// </summary>
        private const string DeletePersonalGroupSql = @"DELETE FROM [dbo].[PersonalGroupMember] WHERE [GroupId] IN ({0})
DELETE FROM [dbo].[PersonalGroup] WHERE [GroupId] IN ({0})
";

        /// <summary>
        /// The MERGE inserts a member only when it is one of this resource's preferred resources,
        /// is not deleted and has a non-historical workgroup membership, and the group belongs to
        /// the resource. Ids that fail any of these tests are skipped without error, and pairs that
        /// already exist are left as they are.
        /// </summary>
        private const string InsertPersonalGroupMemberSql = @"
        MERGE INTO [dbo].[PersonalGroupMember] AS Target
        USING
        (
            SELECT pr.ResourceId, pg.GroupId, r.ResourceId PreferredResourceId
            FROM PreferredResource pr WITH (NOLOCK)
            INNER JOIN PersonalGroup pg WITH (NOLOCK) ON pr.ResourceId = pg.ResourceId
            INNER JOIN Resources r WITH (NOLOCK) ON pr.PResourceId = r.ResourceId
            INNER JOIN WorkgroupMember wm WITH (NOLOCK) ON r.ResourceId = wm.ResourceId AND wm.Historical = 0
            WHERE pr.ResourceId = @ResourceId AND pg.GroupId = '{0}' AND r.Deleted=0 AND r.ResourceId IN ({1})
        ) AS Source ON Target.ResourceId = Source.ResourceId AND Target.GroupId = Source.GroupId AND Target.PResourceId = Source.PreferredResourceId
        WHEN NOT MATCHED THEN INSERT (ResourceId, GroupId, PResourceId) VALUES (Source.ResourceId, Source.GroupId, Source.PreferredResourceId);

        ";

        /// <summary>
        /// The group row is created only if the owning resource is not deleted, has a current
        /// workgroup membership and does not already own this GroupId; {1} and {2} receive
        /// parameter names, not values.
        /// </summary>
        private const string InsertPersonalGroupSql = @"
        MERGE INTO [dbo].[PersonalGroup] AS Target
        USING
        (
            SELECT r.ResourceId, '{0}' GroupId
            From Resources r WITH (NOLOCK) INNER JOIN WorkgroupMember wm WITH (NOLOCK) ON r.ResourceId = wm.ResourceId AND wm.Historical = 0
            WHERE r.Deleted = 0 AND r.ResourceId = @ResourceId
        ) AS Source ON Target.ResourceId = Source.ResourceId AND Target.GroupId = Source.GroupId
        WHEN NOT MATCHED THEN INSERT (ResourceId, GroupId, Name, [Description]) VALUES (Source.ResourceId, Source.GroupId, {1}, {2});

        ";

        /// <summary>
        /// {0} and {1} are the "@"-prefixed parameter names for the new name and description; {2}
        /// is the group id.
        /// </summary>
        private const string UpdatePersonalGroupSql = @"UPDATE [dbo].[PersonalGroup] SET [Name] = {0},[Description] = {1} WHERE [GroupId] = '{2}'
";

        /// <summary>
        /// The entry points overwrite these fields on each call, and the private builders read
        /// them, so the builders only work after an entry point has set them.
        /// </summary>
        private RepositoryDbCommand _command;

        private PreferredResourcesEntity _committed;
        private NamedParameters _namedParameters;
        private PreferredResourcesEntity _uncommitted;

        internal void GetDeleteCommand(PreferredResourcesEntity uncomitted, RepositoryDbCommand command)
        {
            _uncommitted = uncomitted;
            _command = command;

            DeleteAllPersonalGroupsAndMembers();
        }

        /// <summary>
        /// Statements are appended in a fixed order: inserts, then updates, then deletes. Example:
        /// committed groups {A,B} and uncommitted groups {B,C} give an insert for C, a comparison
        /// of B, then a delete for A.
        /// </summary>
        internal void GetUpdateCommand(PreferredResourcesEntity uncommitted, PreferredResourcesEntity committed, RepositoryDbCommand command, NamedParameters namedParameters)
        {
            _uncommitted = uncommitted;
            _committed = committed;
            _command = command;
            _namedParameters = namedParameters;

            AddPersonalGroups();

            UpdatePersonalGroups();

            DeletePersonalGroups();
        }

        private void AddPersonalGroups()
        {
            var sb = new StringBuilder();
            // Except returns each new GroupId once. The inner loop then finds every uncommitted
            // group with that id, so duplicates in the uncommitted list each append an insert.
            foreach (var id in _uncommitted.Groups.Select(x => x.GroupId).Except(_committed.Groups.Select(x => x.GroupId)))
            {
                foreach (var newGroup in _uncommitted.Groups.Where(x => x.GroupId == id))
                {
                    // Each group gets two fresh names so that parameters do not collide within the
                    // batch.
                    var parameterNames = _namedParameters.Create(2);

                    _command.Parameters.Add(parameterNames[0], newGroup.Name);
                    // A null description is stored as an empty string when a group is inserted;
                    // the update path at the name/description change passes it through unchanged.
                    _command.Parameters.Add(parameterNames[1], newGroup.Description ?? string.Empty);

                    sb.AppendFormat(InsertPersonalGroupSql, newGroup.GroupId, "@" + parameterNames[0], "@" + parameterNames[1]);

                    var resourceIds = newGroup.Resources.Select(x => x.Id.ToString()).ToList();
                    // The member insert is skipped for an empty group, since an empty IN () list
                    // is not valid SQL.
                    if (resourceIds.Count > 0)
                    {
                        sb.AppendFormat(InsertPersonalGroupMemberSql, newGroup.GroupId, string.Join(",", resourceIds.Select(x => $"'{x}'")));
                    }
                }
            }

            _command.Sql += sb;
        }

        /// <summary>
        /// Nothing is appended for an empty list. Otherwise each value is single-quoted and joined,
        /// so ["a","b"] fills {0} with 'a','b'.
        /// </summary>
        private void CreateCommandSql(string queryStatement, IReadOnlyCollection<string> parameters)
        {
            if (parameters.Count > 0)
            {
                _command.Sql += string.Format(queryStatement, string.Join(",", parameters.Select(x => $"'{x}'")));
            }
        }

        private void DeleteAllPersonalGroupsAndMembers()
        {
            _command.Sql += DeleteAllPersonalGroupsAndMembersSql;
        }

        private void DeletePersonalGroups()
        {
            // These are groups present in committed but absent from uncommitted.
            var values = _committed.Groups.Select(x => x.GroupId).Except(_uncommitted.Groups.Select(x => x.GroupId)).Select(x => x.ToString()).ToList();

            CreateCommandSql(DeletePersonalGroupSql, values);
        }

        private void UpdatePersonalGroups()
        {
            var sb = new StringBuilder();
            // The join pairs each group that appears in both entities by GroupId; a duplicated id
            // on either side yields one pair per match.
            foreach (var personalGroups in _uncommitted.Groups.Join(_committed.Groups, uncomitted => uncomitted.GroupId, committed => committed.GroupId, (uncommitted, committed) => new {UncommittedGroup = uncommitted, CommittedGroup = committed}))
            {
                // The name and description are rewritten only when one of them differs; the
                // membership diff below runs for every pair.
                if (personalGroups.CommittedGroup.Name != personalGroups.UncommittedGroup.Name || personalGroups.CommittedGroup.Description != personalGroups.UncommittedGroup.Description)
                {
                    var parameterNames = _namedParameters.Create(2);

                    _command.Parameters.Add(parameterNames[0], personalGroups.UncommittedGroup.Name);
                    _command.Parameters.Add(parameterNames[1], personalGroups.UncommittedGroup.Description);

                    sb.AppendFormat(UpdatePersonalGroupSql, "@" + parameterNames[0], "@" + parameterNames[1], personalGroups.UncommittedGroup.GroupId);
                }

                // Example: committed members {1,2} and uncommitted members {2,3} give addToPg =
                // {3} and deleteFromPg = {1}.
                var addToPg = personalGroups.UncommittedGroup.Resources.Select(x => x.Id).Except(personalGroups.CommittedGroup.Resources.Select(x => x.Id)).Select(x => x.ToString()).ToList();

                if (addToPg.Count > 0)
                {
                    sb.AppendFormat(InsertPersonalGroupMemberSql, personalGroups.UncommittedGroup.GroupId, string.Join(",", addToPg.Select(x => $"'{x}'")));
                }

                var deleteFromPg = personalGroups.CommittedGroup.Resources.Select(x => x.Id).Except(personalGroups.UncommittedGroup.Resources.Select(x => x.Id)).Select(x => x.ToString()).ToList();

                if (deleteFromPg.Count > 0)
                {
                    sb.AppendFormat(DeletePersonalGroupMemberSql, personalGroups.UncommittedGroup.GroupId, string.Join(",", deleteFromPg.Select(x => $"'{x}'")));
                }
            }

            _command.Sql += sb;
        }
    }
}
