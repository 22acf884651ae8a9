/*
 * Read-only list of ExpenseReportAccountInfo items filled from a reader the caller has already
 * opened. GetList hands the reader to the data portal, which calls Child_Fetch to turn each
 * remaining row into one item.
 */
using System;
using System.Linq;
using Csla;
using Albezo.CommonServices.BO;
using System.Data.SqlClient;
using Albezo.CommonServices.BO.Data;

namespace Albezo.BusinessServices.Expense
{
    /// <summary>
    /// ReadOnly list collection containing ExpenseReportAccountInfo entities. Inherits from CPReadOnlyListBase.
    /// </summary>
    [Serializable()]
    public class ExpenseReportAccountInfoList : CPReadOnlyListBase<ExpenseReportAccountInfoList, ExpenseReportAccountInfo>
    {
        #region factory methods
        internal static ExpenseReportAccountInfoList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<ExpenseReportAccountInfoList>(reader);
        }

        #endregion

        #region SQL
        /// <summary>
        /// Load ExpenseReportAccountInfoList Collection from database.
        /// </summary>
        /// <param name="reader">Safe DataReader</param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            this.RaiseListChangedEvents = false;
            // A read-only list rejects Add, so IsReadOnly is lifted only while filling and
            // restored afterwards so callers cannot change the list.
            IsReadOnly = false;

            
            // Reads until the reader is exhausted; an empty result gives an empty list.
            while (reader.Read())
            {
                this.Add(ExpenseReportAccountInfo.GetItem(reader));
            }
            IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        #endregion
    }
}
