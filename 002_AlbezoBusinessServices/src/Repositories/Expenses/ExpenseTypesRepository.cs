/*
 * Reads all undeleted expense types in one query, with the name and Reimbursable flag of each
 * type's category, ordered by category name and then type description. The inner join drops any
 * type whose CategoryId matches no category row. Each row carries the type's quantity and unit
 * cost with their fixed flags, currency, recoverable tax, limit with its warn and reject actions,
 * and attachment threshold and requirement, so an expense can be checked against its type.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Albezo.BusinessServices.WebEntities.Expenses;
using Albezo.CommonServices.Framework;
using Dapper;

namespace Albezo.BusinessServices.Repositories.Expenses
{
    /// <summary>
    /// Gets all Expense Categories from the DB.
    /// </summary>
    public class ExpenseTypesRepository : IExpenseTypesRepository
    {
        /// <summary>
        /// The query to get information about Expense Categories.
        /// </summary>
        private const string RetrievalQuery = @"SELECT   et.CategoryId,
                                                                    ec.Name 'CategoryName',
                                                                    et.ExpenseTypeId 'TypeId',
                                                                    et.Description,
                                                                    et.Quantity,
                                                                    et.UnitCost,
                                                                    et.FixedQuantity,
                                                                    et.FixedUnitCost,
                                                                    et.EnableCurrency,
                                                                    et.RecoverableTaxId,
                                                                    ec.Reimbursable,
                                                                    et.DefaultCurrencyCode,
                                                                    et.ExpenseLimitCode,
                                                                    et.ActionWarn,
                                                                    et.ActionReject,
                                                                    et.MaxLimit,
                                                                    et.AttachmentThreshold,
                                                                    et.AttachmentRequired,
                                                                    et.AttachThresholdCurrency
                                                                    FROM     ExpenseType et WITH (NOLOCK)
                                                                             INNER JOIN ExpenseCategory ec WITH (NOLOCK)
                                                                               ON et.CategoryId = ec.Id
                                                                    WHERE    et.deleted = 0x0

                                                                    ORDER BY ec.Name,
                                                                             et.Description";

        /// <summary>
        /// Gets the Expense Types.
        /// </summary>
        /// <returns>A list of ExpenseTypeDTO objects.</returns>
        public IEnumerable<ExpenseTypeDTO> Get()
        {
            using (IDbConnection connection = ConnectionFactory.GetConnection())
            {
                // The CategoryName and TypeId aliases map Name and ExpenseTypeId onto the DTO, and
                // ToList buffers the rows before the connection is disposed. No caller input
                // filters the query, and an empty table gives an empty list.
                return connection.Query<ExpenseTypeDTO>(RetrievalQuery, commandType: CommandType.Text).ToList();
            }
        }
    }
}
