/*
 * Loads a read-only list of request id and description pairs linked to one budget item, choosing
 * the link table from the item type letter S, E, P or F, compared without regard to case. The
 * factory packs the budget id, item id and type into a criteria object for the data portal, which
 * calls DataPortal_Fetch. That method builds the query, runs it through
 * TempDbUtility.ParseQueryForTempDb with the logged-in user and the budget id, binds the item id
 * as @Id and adds one pair per row in request number order. The global context must hold
 * "LoggedInUser" as text that parses to a guid.
 */
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using System.Data.Common;
using Microsoft.Practices.EnterpriseLibrary.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    [System.Serializable]
    public class BudgetRequestAssociationNameValueList : CPNameValueListBase<System.Guid, string>
    {
        #region " Enums "

        #endregion

        #region " Properties "

        #endregion

        #region " Factory Methods "

        /// <summary>
        /// Criteria travel through the data portal, which routes them to the matching
        /// DataPortal_Fetch overload.
        /// </summary>
        public static BudgetRequestAssociationNameValueList GetBudgetRequestAssociation(System.Guid budgetId, System.Guid budgetItemId, string budgetItemType)
        {
            return DataPortal.Fetch<BudgetRequestAssociationNameValueList>(new CriteriaGetBudgetRequestAssociation(budgetId, budgetItemId, budgetItemType));
        }
        #endregion

        #region " Data Access "

        [System.Serializable]
        protected internal class CriteriaGetBudgetRequestAssociation : CPCriteriaBase<CriteriaGetBudgetRequestAssociation>
        {
            internal CriteriaGetBudgetRequestAssociation()
            {
            }

            /// <summary>
            /// A null budgetItemType is stored as is and makes the ToUpper call in the fetch throw.
            /// </summary>
            internal CriteriaGetBudgetRequestAssociation(System.Guid budgetId, System.Guid budgetItemId, string budgetItemType)
            {
                this.budgetId = budgetId;
                this.budgetItemId = budgetItemId;
                this.budgetItemType = budgetItemType;
            }

            /// <summary>
            /// Managed CSLA properties; LoadProperty sets them without running authorization or
            /// business rules.
            /// </summary>
            internal static PropertyInfo<System.Guid> budgetIdProperty = RegisterProperty<System.Guid>(c => c.budgetId);
            internal System.Guid budgetId
            {
                get { return ReadProperty(budgetIdProperty); }
                set { LoadProperty(budgetIdProperty, value); }
            }

            internal static PropertyInfo<System.Guid> budgetItemIdProperty = RegisterProperty<System.Guid>(c => c.budgetItemId);
            internal System.Guid budgetItemId
            {
                get { return ReadProperty(budgetItemIdProperty); }
                set { LoadProperty(budgetItemIdProperty, value); }
            }

            internal static PropertyInfo<string> budgetItemTypeProperty = RegisterProperty<string>(c => c.budgetItemType);
            internal string budgetItemType
            {
                get { return ReadProperty(budgetItemTypeProperty); }
                set { LoadProperty(budgetItemTypeProperty, value); }
            }
        }


        protected void DataPortal_Fetch(BudgetRequestAssociationNameValueList.CriteriaGetBudgetRequestAssociation criteria)
        {
            // Notifications off and list unlocked for the load; both are restored after the last
            // row is added.
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase myDB = CPUtilities.CreateDatabase();
            System.Text.StringBuilder myQueryStr = new System.Text.StringBuilder();

            // ToUpper lets "s" and "S" select the same branch; a letter outside these four appends
            // nothing to the query.
            switch (criteria.budgetItemType.ToUpper())
            {
                case "S":
                    // ISNULL keeps a null number or description from turning the whole SQL
                    // concatenation null; SubString takes the first 25 characters, so number
                    // "R-12" and description "Replace laptop batteries and chargers" give
                    // "R-12(Replace laptop batteries )".
                    myQueryStr.Append("select r.RequestId, ISNULL(R.RequestNum,'') + '(' + SubString(ISNULL(R.Description,''),1,25) + ')' As Description ");
                    // The bracketed work table name is written as is here; the whole query passes
                    // through ParseQueryForTempDb before it runs.
                    myQueryStr.Append("FROM  [~BudgetWrkServicesRequest] b  ");
                    myQueryStr.Append("INNER JOIN Request r  WITH (NOLOCK) ON b.RequestID = r.RequestID ");
                    // Each branch compares its own id column to the same @Id, so one parameter
                    // binding serves every type; rows with status 'D' are skipped, and a null
                    // status counts as not 'D'.
                    myQueryStr.Append("Where b.BudgetServicesId =@Id AND ISNULL(b.Status,'')<>'D' ");
                    myQueryStr.Append("ORDER BY r.RequestNum ");
                    break;
                case "E":
                    myQueryStr.Append("select r.RequestId, ISNULL(R.RequestNum,'') + '(' + SubString(ISNULL(R.Description,''),1,25) + ')' As Description ");
                    myQueryStr.Append("FROM  [~BudgetWrkExpenseRequest] b   ");
                    myQueryStr.Append("INNER JOIN Request r  WITH (NOLOCK)  ON b.RequestID = r.RequestID ");
                    myQueryStr.Append("Where b.BudgetExpenseId =@Id AND ISNULL(b.Status,'')<>'D' ");
                    myQueryStr.Append("ORDER BY r.RequestNum ");
                    break;
                case "P":
                    myQueryStr.Append("select r.RequestId, ISNULL(R.RequestNum,'') + '(' + SubString(ISNULL(R.Description,''),1,25) + ')' As Description  ");
                    myQueryStr.Append("FROM  [~BudgetWrkProductRequest] b   ");
                    myQueryStr.Append("INNER JOIN Request r  WITH (NOLOCK)  ON b.RequestID = r.RequestID ");
                    myQueryStr.Append("Where b.BudgetProductId =@Id AND ISNULL(b.Status,'')<>'D' ");
                    myQueryStr.Append("ORDER BY r.RequestNum ");
                    break;
                case "F":
                    myQueryStr.Append("select r.RequestId, ISNULL(R.RequestNum,'') + '(' + SubString(ISNULL(R.Description,''),1,25) + ')' As Description  ");
                    myQueryStr.Append("from [~BudgetWrkFixedFeeRequest] b ");
                    myQueryStr.Append("INNER JOIN Request r  WITH (NOLOCK)  ON b.RequestID = r.RequestID  ");
                    myQueryStr.Append("Where b.BudgetFixedFeeId =@Id AND ISNULL(b.Status,'')<>'D' ");
                    myQueryStr.Append("ORDER BY r.RequestNum ");
                    break;
            }

            // The Guid constructor throws if "LoggedInUser" is missing or not in guid form; the
            // query is rewritten with the user and budget ids before the command is built.
            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(myDB, Albezo.CommonServices.Extensions.TempDbUtility.ParseQueryForTempDb(myQueryStr.ToString(), new System.Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()), criteria.budgetId, true)))
            {
                myDB.AddInParameter(dbCommand, "@Id", System.Data.DbType.Guid, criteria.budgetItemId);
                using (CPSafeDataReader dr = new CPSafeDataReader(myDB.ExecuteReader(dbCommand)))
                {
                    while (dr.Read())
                    {
                        // Each row becomes one pair keyed by RequestId, in the order the query
                        // sorted them.
                        this.Add(new NameValueListBase<System.Guid, string>.NameValuePair(dr.GetGuid("RequestId"), dr.GetString("Description")));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
        #endregion
    }
}
