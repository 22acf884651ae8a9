/*
 * Reads every active expense tax rule from exprectaxlink in one query. Each row ties a category
 * and type to a work location or location group, an effective date and tax flags. The tax schedule
 * is left-joined only when it is not deleted, so a rule whose schedule is missing or deleted still
 * comes back, without a schedule name. F_taxschedulepercent works out the tax percentage in SQL
 * for that schedule on the rule's effective date. Rows are ordered by category, type, location
 * group and location, and no caller input filters them.
 */
namespace Albezo.BusinessServices.Repositories.Expenses
{
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;
    using Albezo.BusinessServices.WebEntities.Expenses;
    using Albezo.CommonServices.Framework;
    using Dapper;

    /// <summary>
    /// Gets all Expense taxation settings from the DB.
    /// </summary>
    public class ExpenseTaxationRepository : IExpenseTaxationRepository
    {
        /// <summary>
        /// The query to get information about Taxation.
        /// </summary>
        private const string RetrievalQuery = @"SELECT   ertl.worklocationgroupid,
                                                                             ertl.worklocationid,
                                                                             ertl.expensecategoryid AS CategoryId,
                                                                             ertl.expensetypeid AS TypeId,
                                                                             ertl.effectivedate,
                                                                             isnull(ts.taxscheduleid, '00000000-0000-0000-0000-000000000000') AS taxscheduleid,
                                                                             ts.name AS taxschedulename,
                                                                             ertl.autocalculatetax AS autocalculatetax,
                                                                             ertl.enabletax AS enabletax,
                                                                             dbo.F_taxschedulepercent(ts.taxscheduleid,ertl.effectivedate) AS taxpercentage,
                                                                             ertl.appliestoalllocations,
                                                                             ertl.appliestoallexpenses
                                                                    FROM     exprectaxlink ertl WITH (NOLOCK)
                                                                             LEFT OUTER JOIN taxschedule ts WITH (NOLOCK)
                                                                               ON ts.taxscheduleid = ertl.taxscheduleid AND ts.deleted = 0x0
                                                                    WHERE     ertl.active = 0x1
                                                                    ORDER BY ertl.expensecategoryid,
                                                                             ertl.expensetypeid,
                                                                             ertl.worklocationgroupid,
                                                                             ertl.worklocationid";

        /// <summary>
        /// Gets the Expense Taxation settings.
        /// </summary>
        /// <returns>A list of ExpenseTaxationDTO objects.</returns>
        public IEnumerable<ExpenseTaxationDTO> Get()
        {
            using (IDbConnection connection = ConnectionFactory.GetConnection())
            {
                // ToList reads all rows while the connection is still open. The CategoryId and
                // TypeId aliases let Dapper fill DTO properties whose names differ from the table
                // columns. With no active rule, the result is an empty list.
                return connection.Query<ExpenseTaxationDTO>(RetrievalQuery, commandType: CommandType.Text).ToList();
            }
        }
    }
}
