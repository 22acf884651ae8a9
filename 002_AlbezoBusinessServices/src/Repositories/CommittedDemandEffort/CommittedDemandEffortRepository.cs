/*
 * Fetches committed demand effort rows for a project and resource filter by calling a stored
 * procedure through Dapper. Optional resource ids are packed into one XML string, so the whole
 * list travels as a single parameter alongside the project and resource ids.
 */
namespace Albezo.BusinessServices.Repositories.CommittedDemandEffort
{
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;
    using System.Xml.Linq;
    using Albezo.BusinessServices.WebEntities.DemandEffort;
    using Albezo.CommonServices;
    using Albezo.CommonServices.Extensions;
    using Albezo.CommonServices.Framework;
    using Dapper;

    /// <summary>
    /// Provides persistence methods for committed demand effort.
    /// </summary>
    public class CommittedDemandEffortRepository : ICommittedDemandEffortRepository
    {
        /// <summary>
        /// Gets committed demand effort time records based on a filter.
        /// </summary>
        /// <param name="filter">Filter parameters.</param>
        /// <returns>A list of committed demand effort time records.</returns>
        public IEnumerable<CommittedDemandEffortDTO> Get(CommittedDemandEffortFilterDTO filter)
        {
            filter.ArgumentIsNotNull(nameof(filter));

            // Two ids give <root><e id="A"/><e id="B"/></root> once written without formatting; a
            // null list leaves just "<root />".
            var list = new XElement("root");
            if (filter.ResourcesIds != null)
            {
                foreach (var id in filter.ResourcesIds)
                {
                    list.Add(new XElement("e", new XAttribute("id", id)));
                }
            }

            var parameter = new
            {
                filter.ProjectId,
                filter.ResourceId,
                XmlResources = list.ToString(SaveOptions.DisableFormatting),
            };

            using (var connection = ConnectionFactory.GetConnection())
            {
                // TempDbUtility builds the procedure text from the filter's resource and project
                // ids; a command timeout of 0 lets the call wait without limit.
                var result = connection.Query<CommittedDemandEffortDTO>(
                    sql: TempDbUtility.ParseQueryForTempDb("[~PPW_GetCommittedDemandEffort]", filter.ResourceId, filter.ProjectId, true),
                    param: parameter,
                    commandTimeout: 0,
                    commandType: CommandType.StoredProcedure);

                // ToList materialises the rows before the connection is disposed.
                return result.ToList();
            }
        }
    }
}
