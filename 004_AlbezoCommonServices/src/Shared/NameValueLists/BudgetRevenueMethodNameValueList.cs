/*
 * Loads revenue methods into read-only lists that map the integer RevenueMethod key to its
 * Description, sorted by description. The parameterless factory returns every row. The string
 * factory returns one of two fixed subsets of method numbers, chosen by whether the type is "F".
 * Both factories go through the CSLA DataPortal, which calls the DataPortal_Fetch overload
 * matching the argument given.
 */
using System;
using System.Text;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using System.Data;
using System.Data.Common;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    [Serializable]
    public class BudgetRevenueMethodNameValueList : CPNameValueListBase<int, string>
    {
        /// <summary>
        /// get List by Type (F=Fees)
        /// </summary>
        /// <param name="sType"></param>
        /// <returns></returns>
        public static BudgetRevenueMethodNameValueList GetList(string sType)
        {
            // The string argument selects DataPortal_Fetch(string).
            return DataPortal.Fetch<BudgetRevenueMethodNameValueList>(sType);
        }

        /// <summary>
        /// Get list of all revenue methods
        /// </summary>
        /// <returns></returns>
        public static BudgetRevenueMethodNameValueList GetList()
        {
            // With no argument, the DataPortal calls the parameterless DataPortal_Fetch().
            return DataPortal.Fetch<BudgetRevenueMethodNameValueList>();
        }

        protected void DataPortal_Fetch()
        {
            // The list is writable and silent only while rows are added, then made read-only again
            // with events back on.
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            Database db = CPUtilities.CreateDatabase();
            StringBuilder strSQL = new StringBuilder();
            strSQL.Append(" SELECT RevenueMethod, Description FROM RevenueMethod  WITH (NOLOCK) ORDER BY Description");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, strSQL.ToString()))
            {
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        this.Add(new NameValuePair(dr.GetInt32("RevenueMethod"), dr.GetString("Description")));
                    }
                }
            }
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Loads the subset of methods chosen by sType; the chosen method numbers are fixed in the
        /// SQL text and do not come from a parameter.
        /// </summary>
        protected void DataPortal_Fetch(string sType)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            Database db = CPUtilities.CreateDatabase();
            StringBuilder strSQL = new StringBuilder();
            strSQL.Append(" SELECT RevenueMethod, Description FROM RevenueMethod  WITH (NOLOCK)  ");
            // The comparison is exact and case-sensitive: "F" gets methods 1, 2, 3, 4 and 6, while
            // "f", null or any other value falls to the else branch and gets 2, 3 and 4.
            if (sType == "F")
            {
                strSQL.Append(" WHERE RevenueMethod IN (1, 2, 3, 4, 6) ORDER BY Description ");
            }
            else
            {
                strSQL.Append(" WHERE RevenueMethod IN (2, 3, 4) ORDER BY Description ");
            }

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, strSQL.ToString()))
            {
                // The SQL text built above contains no @Type placeholder, so the rows returned
                // depend only on the branch chosen above.
                db.AddInParameter(cmd, "@Type", DbType.String, sType);
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        this.Add(new NameValuePair(dr.GetInt32("RevenueMethod"), dr.GetString("Description")));
                    }
                }
            }
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
    }
}
