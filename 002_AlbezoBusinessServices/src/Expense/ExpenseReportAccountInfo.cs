/*
 * Read-only holder for one row of expense-report account data: tax code and amount, GL account
 * code, billable and reimbursable flags, and a priority. Values are set only when the data portal
 * calls Child_Fetch with a reader positioned on a row. There are no setters, so the object stays
 * as loaded.
 */
using System;
using System.Linq;
using System.Text;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices;
using Albezo.CommonServices.BO.Data;

namespace Albezo.BusinessServices.Expense
{
    [Serializable()]
    public class ExpenseReportAccountInfo : CPReadOnlyBase<ExpenseReportAccountInfo>
    {
        public static readonly PropertyInfo<string> TaxCodeProperty = RegisterProperty<string>(p => p.TaxCode);
        public String TaxCode
        {
            get { return GetProperty(TaxCodeProperty); }
        }
        public static readonly PropertyInfo<decimal> TaxAmountProperty = RegisterProperty<decimal>(p => p.TaxAmount);
        public Decimal TaxAmount
        {
            get { return GetProperty(TaxAmountProperty); }
        }
        public static readonly PropertyInfo<bool> BillableProperty = RegisterProperty<bool>(p => p.Billable);
        public Boolean Billable
        {
            get { return GetProperty(BillableProperty); }
        }
        public static readonly PropertyInfo<string> GLACodeProperty = RegisterProperty<string>(p => p.GLACode);
        public String GLACode
        {
            get { return GetProperty(GLACodeProperty); }
        }
        public static readonly PropertyInfo<bool> ReimbursableExpenseProperty = RegisterProperty<bool>(p => p.ReimbursableExpense);
        public Boolean ReimbursableExpense
        {
            get { return GetProperty(ReimbursableExpenseProperty); }
        }
        
        /// <summary>
        /// Priority uses ReadProperty rather than GetProperty, so unlike the other getters it skips
        /// CSLA's per-property read authorization check.
        /// </summary>
        public static readonly PropertyInfo<int> PriorityProperty = RegisterProperty<int>(c => c.Priority);
        public int Priority
        {
            get
            {
                return ReadProperty(PriorityProperty);
            }
        }

      

        #region factory methods

        /// <summary>
        /// Loads one item from the reader's current row without calling Read, so the caller
        /// advances and disposes the reader.
        /// </summary>
        internal static ExpenseReportAccountInfo GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<ExpenseReportAccountInfo>(reader);
        }

        #endregion
        #region SQL
        /// <summary>
        /// Load ExpenseReportAccountInfo object from database.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            Fetch(reader);
        }
        /// <summary>
        /// LoadProperty sets each value directly, without running business rules or marking the
        /// object changed. Each column name must exist in the result set of the caller's query.
        /// </summary>
        private void Fetch(CPSafeDataReader reader)
        {
            // Load all of the Columns w/o private fields
            LoadProperty(PriorityProperty, reader.GetInt32("priority"));
            LoadProperty(TaxCodeProperty, reader.GetString("TaxCode"));
            LoadProperty(TaxAmountProperty, reader.GetDecimal("TaxAmount"));
            LoadProperty(BillableProperty, reader.GetBoolean("Billable"));
            LoadProperty(GLACodeProperty, reader.GetString("GLACode"));
            LoadProperty(ReimbursableExpenseProperty, reader.GetBoolean("ReimbursableExpense"));

            
        }
        #endregion
    }
}
