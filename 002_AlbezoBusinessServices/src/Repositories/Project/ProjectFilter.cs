/*
 * Builds optional WHERE fragments for project queries from named filter values, and supplies a
 * join limited to the logged-in user's managed projects. GetFilterSql reads each value from
 * Filters, passes it with its fragment to the inherited GetFilter and joins the results into one
 * string. The fragments use the aliases p, c, e and co and the parameters @project, @customer,
 * @contract, @projectContact, @Status and @AlternateNameSeparator, so the enclosing query must
 * supply them.
 */
using Albezo.BusinessServices.Repositories.EntityFilter;
using Albezo.CommonServices.Extensions;

namespace Albezo.BusinessServices.Repositories.Project
{
    public class ProjectFilter : EntityFilter.EntityFilter, IProjectFilter
    {
        private const string ContractNameFilter = @" AND e.Name LIKE @contract ESCAPE '|'";

        private const string CustomerNameFilter = @" AND c.Name LIKE @customer ESCAPE '|'";

        private const string ProjectContactFilter = @" AND co.Name LIKE @projectContact ESCAPE '|'";

        private const string ProjectNameFilter = @" AND p.Name LIKE @project ESCAPE '|'";

        /// <summary>
        /// Matching the name, separator and alternate name as one string lets a single pattern hit
        /// either part, and ISNULL keeps a null alternate name from turning the whole string null.
        /// </summary>
        private const string ProjectNameAndAlternateNameFilter =
            @" AND p.Name + @AlternateNameSeparator + ISNULL(p.AlternateName, '') LIKE @project ESCAPE '|'";

        private const string ProjectStatusFilter = @" AND p.ProjectStatus IN @Status ";

        private const string MyProjectsJoin = @"
INNER JOIN ManageMember mm WITH (NOLOCK)
        ON mm.ProjectId = p.ProjectId
            AND mm.ResourceId = @LoggedInUserId
";

        /// <inheritdoc />
        public override string GetFilterSql()
        {
            var status = Filters.Get<string[]>("Status");
            var projectName = Filters.Get<string>("Project");
            var customerName = Filters.Get<string>("Customer");
            var contractName = Filters.Get<string>("Engagement");
            var projectContactName = Filters.Get<string>("ProjectContact");

            var sql = $@"
                {GetFilter(status, ProjectStatusFilter)}
                {GetFilter(projectName, IncludeAlternateName ? ProjectNameAndAlternateNameFilter : ProjectNameFilter)}
                {GetFilter(customerName, CustomerNameFilter)}
                {GetFilter(contractName, ContractNameFilter)}
                {GetFilter(projectContactName, ProjectContactFilter)}              
            ";
            return sql;
        }

        /// <summary>
        /// Intersect My Projects
        /// </summary>
        public bool IntersectMyProjects { get; set; }

        /// <summary>
        /// Gets my projects join
        /// </summary>
        /// <returns></returns>
        public string GetMyProjectsJoin()
        {
            return MyProjectsJoin;
        }
    }
}
