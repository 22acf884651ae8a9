using System;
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
    public class ExpenseTreeRepository : IExpenseTreeRepository
    {
        /// <summary>
        /// The sproc to get information about Expense Categories.
        /// </summary>
        private const string RetrievalQuery = @"GetExpenseTreeForResource";

        /// <summary>
        /// Gets the Expense Categories/Types for a particular resource.
        /// </summary>
        /// <param name="resourceId">The resource ID.</param>
        /// <returns>An ExpenseTreeEntity.</returns>
        public ExpenseTreeEntity Get(Guid resourceId)
        {
            // The tree comes from the stored procedure's first result set only; any further result
            // sets it returns are not read.
            var expenseTree = new ExpenseTreeEntity();
            using (IDbConnection connection = ConnectionFactory.GetConnection())
            {
                var param = new
                {
                    ResourceId = resourceId
                };
                using (var gridReader = connection.QueryMultiple(RetrievalQuery, param, commandType: CommandType.StoredProcedure))
                {
                    // Rows are appended to the entity's existing ExpenseTree collection in the
                    // order the procedure returns them.
                    gridReader.Read<ExpenseTreeDTO>(buffered: true).ToList().ForEach(x => expenseTree.ExpenseTree.Add(x));
                }
            }

            // With no rows the entity is returned with an empty tree rather than null.
            return expenseTree;
        }
    }
}
