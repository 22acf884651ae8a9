/*
 * Loads a read-only list for one budget that maps each revision's Guid to its revision number,
 * stored as text, with the highest number first. GetRevisionNumbers wraps the budget id in a
 * criteria object and passes it to the CSLA data portal, which calls the DataPortal_Fetch overload
 * taking that criteria type. The fetch opens the list for writing, runs one parameterized query,
 * adds one pair per row and then locks the list again. A budget with no revisions yields an empty
 * list.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Data.SqlClient;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;

namespace Albezo.CommonServices.Shared.NameValueLists {
    /// <summary>
    /// Name value list of the revision numbers of a budget
    /// </summary>
    [Serializable]
    public class BudgetRevisionNumNameValueList : CPNameValueListBase<Guid, String> {

        /// <summary>
        /// Retrieves budget revision numbers
        /// </summary>
        /// <param name="budgetId">Budget's id</param>
        /// <returns>Budget Revision Num List</returns>
        public static BudgetRevisionNumNameValueList GetRevisionNumbers(Guid budgetId) {
            return Csla.DataPortal.Fetch<BudgetRevisionNumNameValueList>(new CriteriaGetRevisionNumbers(budgetId));
        }

        /// <summary>Retrieves revision numbers</summary>
        /// <param name="criteria"></param>
        protected void DataPortal_Fetch(CriteriaGetRevisionNumbers criteria) {
            RaiseListChangedEvents = false;
            // The list is made writable only for the duration of the load; the matching lines at
            // the end lock it again and turn change events back on.
            IsReadOnly = false;
            var db = CPUtilities.CreateDatabase();
            var sb = new StringBuilder();
            sb.Append("SELECT  RevisionId, RevisionNum  ");
            sb.Append("FROM    RevisionHistory  WITH (NOLOCK) ");
            sb.Append("WHERE   BudgetId=@BudgetId ");
            // The descending order fixes the list order, so revision numbers 1, 2 and 3 come back
            // as 3, 2, 1.
            sb.Append("ORDER BY RevisionNum DESC ");

            using (var dbcmd = CPUtilities.GetSqlStringCommand(db, sb.ToString())) {
                db.AddInParameter(dbcmd, "@BudgetId", System.Data.DbType.Guid, criteria.BudgetId);

                using (var dr = new CPSafeDataReader(db.ExecuteReader(dbcmd))) {
                    while (dr.Read()) {
                        // The value is read by ordinal 1, which is RevisionNum in the SELECT list,
                        // and converted to a string. Changing the order of the selected columns
                        // would change what ends up as the display value.
                        Add(new NameValuePair(dr.GetGuid("RevisionId"), dr.GetValue(1).ToString()));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Internal criteria class
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetRevisionNumbers : CPCriteriaBase<CriteriaGetRevisionNumbers> {

            internal Guid BudgetId {
                get { return ReadProperty<Guid>(BudgetIdProperty); }
                set { LoadProperty(BudgetIdProperty, value); }
            }

            internal CriteriaGetRevisionNumbers() { }

            internal CriteriaGetRevisionNumbers(Guid budgetId) {
                BudgetId = budgetId;
            }

            /// <summary>
            /// Registering BudgetId lets CSLA keep the value in the criteria's managed fields, so
            /// it travels with the criteria through the data portal.
            /// </summary>
            internal static readonly PropertyInfo<Guid> BudgetIdProperty = RegisterProperty<Guid>(c => c.BudgetId);

        }

    }
}
