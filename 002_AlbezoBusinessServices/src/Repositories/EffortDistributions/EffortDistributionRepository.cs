/*
 * Reads daily effort distributions for task assignments through Dapper. Get calls a stored
 * procedure with the filter's values and an XML list of assignment ids, while GetActuals runs an
 * inline query that totals recorded time per assignment and day offset. Both pass their SQL
 * through ParseQueryForTempDb with the filter's resource and project ids, and both run the query
 * with ToList inside the using block, so results are fully read before the connection is disposed.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Xml.Linq;
using Albezo.BusinessServices.WebEntities.EffortDistributions;
using Albezo.CommonServices;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Dapper;

namespace Albezo.BusinessServices.Repositories.EffortDistributions
{
    public class EffortDistributionRepository : IEffortDistributionRepository
    {
        private const string ActualsQuery = @"
DEClARE @TimeControl VARCHAR(1) = ISNULL((SELECT Code FROM TimeControl WITH (NOLOCK) WHERE Selected = 0x01), 'C'),
        @OffsetDate DATE, 
        @PNDUnit CHAR;

SELECT @OffsetDate = OffsetDate, @PNDUnit = PNDUnit FROM [~PPWSettings] WITH (NOLOCK);

SELECT	@EntityType Entity,
		ta.TaskAssignmentId, 
        ta.TaskId,
		DATEDIFF(dd, @OffsetDate, t.TimeDate) OffsetDate, 
		CASE WHEN @PNDUnit = 'H' THEN SUM(t.RegularHours + t.OvertimeHours) 
			 ELSE SUM(t.RegularDay + t.OvertimeDay) 
		END Effort
FROM [~TaskAssignment] ta WITH (NOLOCK)
INNER JOIN [Time] t WITH (NOLOCK) ON ta.TaskId = t.TaskId AND ta.ResourceId = t.ResourceId
WHERE  (@TimeControl = 'A' AND ISNULL(t.ApprovalStatus, '') = 'A')
	OR (@TimeControl = 'S' AND t.SubmittedForApproval = 0x01)
	OR  @TimeControl = 'C'
GROUP BY ta.TaskAssignmentId, 
        ta.TaskId,
		DATEDIFF(dd, @OffsetDate, t.TimeDate)
ORDER BY ta.TaskAssignmentId, OffsetDate;";

        public IEnumerable<EffortDistributionDTO> Get(EffortDistributionFilterDTO filter)
        {
            var efXml = new XElement("root");

            // A null id list still yields an empty root element, so the procedure always receives
            // a well-formed XML argument.
            if (filter.TaskAssignmentIds != null)
            {
                foreach (var t in filter.TaskAssignmentIds)
                {
                    // Ids 5 and 7 produce <root><e id="5" /><e id="7" /></root>.
                    efXml.Add(new XElement("e", new XAttribute("id", t)));
                }
            }

            var args = new { EntityType = filter.EntityType, OffsetStart = filter.OffsetStart, OffsetEnd = filter.OffsetEnd, TaskAssignmentIds = efXml.ToString(SaveOptions.DisableFormatting) };

            using (var conn = ConnectionFactory.GetConnection())
            {
                return conn.Query<EffortDistributionDTO>("[~PPW_GetDailyDistribution]".ParseQueryForTempDb(filter.ResourceId, filter.ProjectId),
                    args, commandType: CommandType.StoredProcedure).ToList();
            }
        }

        public IEnumerable<EffortDistributionDTO> GetActuals(EffortDistributionFilterDTO filter)
        {
            // Only EntityType is passed, so the query returns actuals for every task assignment
            // regardless of the other filter fields.
            var args = new { EntityType = filter.EntityType };

            using (var conn = ConnectionFactory.GetConnection())
            {
                return conn.Query<EffortDistributionDTO>(ActualsQuery.ParseQueryForTempDb(filter.ResourceId, filter.ProjectId),
                    args).ToList();
            }
        }
    }
}
