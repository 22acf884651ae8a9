using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Albezo.BusinessServices.WebEntities.Expenses;
using Albezo.CommonServices.Framework;
using Dapper;

namespace Albezo.BusinessServices.Repositories.Expenses
{
    /// <summary>
    /// Gets fixed fee tasks from the DB,
    /// </summary>
    public class ExpenseFixedFeesRepository : IExpenseFixedFeesRepository
    {
        /// <summary>
        /// The query to get information about Fixed Fee tasks.
        /// </summary>
        private const string ExpenseFixedFees = @"
                SELECT  ffs.EngagementID,
                        ffs.FixedFeeId,
                        ffs.Deliverable,
                        ffs.BillingDate,
                        ffs.BillingAmount
                FROM    FixedFeeSchedule ffs WITH (NOLOCK)
                        INNER JOIN Project p WITH (NOLOCK) ON p.EngagementId = ffs.EngagementID
                        INNER JOIN dbo.FT_ExpenseableProjects(@ResourceId) ft ON p.ProjectId = ft.ProjectId AND p.Deleted = 0x0
                WHERE   ffs.Deleted = 0x0 AND ffs.AllowTaskLink = 0x1
                ORDER BY ffs.EngagementID, ffs.BillingDate, ffs.Deliverable,  ffs.BillingAmount ";

        /// <summary>
        /// Gets the Expense fixed fees for a particular resource.
        /// </summary>
        /// <param name="resourceId">The resource ID.</param>
        /// <returns>A list of ExpenseFixedFeeDTO objects.</returns>
        public IEnumerable<ExpenseFixedFeeDTO> Get(Guid resourceId)
        {
            // Only fixed-fee rows that are not deleted, allow task linking and belong to a
            // non-deleted project returned by FT_ExpenseableProjects for this resource are listed.
            var fixedFeeList = new List<ExpenseFixedFeeDTO>();
            using (IDbConnection connection = ConnectionFactory.GetConnection())
            {
                var param = new
                {
                    ResourceId = resourceId
                };
                // QueryMultiple is used here though the text holds a single SELECT, so only the
                // first grid is read.
                using (var gridReader = connection.QueryMultiple(ExpenseFixedFees, param, commandType: CommandType.Text))
                {
                    gridReader.Read<ExpenseFixedFeeDTO>(buffered: true).ToList().ForEach(x => fixedFeeList.Add(x));
                }
            }

            // The list is empty, never null, when the resource has no eligible fixed fees.
            return fixedFeeList;
        }
    }
}
