/*
 * Builds, for one resource, a lookup of that resource's expense reports that are in status 'PF'
 * and not deleted. Each entry is keyed by the report id as text and holds a Result with the report
 * number, engagement names, an engagement access flag and the expense total. GetList wraps the
 * resource id in a GetPendingFinance and passes it to DataPortal.Fetch, which runs
 * DataPortal_Fetch with it. That method runs one SQL query that totals each report's expense lines
 * and checks access through a database function. It then copies each row into a Result while the
 * list is unlocked.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Text;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;


namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// This is only for the Expense Report/Change History screen.  It is needed 
    /// for the "Change History" feature (not the Expense Report History) This returns the list of 
    /// Expense Reports in "Pending Finance" State.  It is used to convert the Id's in the change history datasets to be
    /// readable values.
    /// </summary>
    [Serializable]
    public class ExpensePendingFinanceNameValueList : CPNameValueListBase<string, ExpensePendingFinanceNameValueList.Result>
    {
        #region Nested Classes

        /// <summary>
        /// Read-only value for one report row; its properties are registered so CSLA can carry them
        /// when serializing, and the setters use LoadProperty, which stores the value without
        /// running authorization or rule checks.
        /// </summary>
        [Serializable]
        public class Result : CPReadOnlyBase<Result>
        {
            #region Properties

            public static readonly PropertyInfo<Guid> ExpenseReportIDProperty = RegisterProperty<Guid>(c => c.ExpenseReportID);
            public Guid ExpenseReportID
            {
                get { return ReadProperty(ExpenseReportIDProperty); }
                set { LoadProperty(ExpenseReportIDProperty, value); }
            }

            public static readonly PropertyInfo<Int32> ExpenseReportNumberProperty = RegisterProperty<Int32>(c => c.ExpenseReportNumber);
            public Int32 ExpenseReportNumber
            {
                get { return ReadProperty(ExpenseReportNumberProperty); }
                set { LoadProperty(ExpenseReportNumberProperty, value); }
            }

            /// <summary>
            /// True when the database availability function returned non-zero for the report's
            /// engagement and the requesting resource.
            /// </summary>
            public static readonly PropertyInfo<Boolean> HasEngagementAccessProperty = RegisterProperty<Boolean>(c => c.HasEngagementAccess);
            public Boolean HasEngagementAccess
            {
                get { return ReadProperty(HasEngagementAccessProperty); }
                set { LoadProperty(HasEngagementAccessProperty, value); }
            }

            public static readonly PropertyInfo<String> EngagementNameProperty = RegisterProperty<String>(c => c.EngagementName);
            public String EngagementName
            {
                get { return ReadProperty(EngagementNameProperty); }
                set { LoadProperty(EngagementNameProperty, value); }
            }

            public static readonly PropertyInfo<String> EngagementAlternateNameProperty = RegisterProperty<String>(c => c.EngagementAlternateName);
            public String EngagementAlternateName
            {
                get { return ReadProperty(EngagementAlternateNameProperty); }
                set { LoadProperty(EngagementAlternateNameProperty, value); }
            }

            /// <summary>
            /// Sum of Quantity × ExchangeRate × UnitPrice over the report's expense lines; 0 when
            /// the report has no lines.
            /// </summary>
            public static readonly PropertyInfo<Decimal> ExpenseTotalProperty = RegisterProperty<Decimal>(c => c.ExpenseTotal);
            public Decimal ExpenseTotal
            {
                get { return ReadProperty(ExpenseTotalProperty); }
                set { LoadProperty(ExpenseTotalProperty, value); }
            }

            public static readonly PropertyInfo<Guid> EngagementIDProperty = RegisterProperty<Guid>(c => c.EngagementID);
            public Guid EngagementID
            {
                get { return ReadProperty(EngagementIDProperty); }
                set { LoadProperty(EngagementIDProperty, value); }
            }

            #endregion Properties

            #region Constructors

            public Result()
            { }

            /// <summary>
            /// The parameter order matches the order in which DataPortal_Fetch reads the columns.
            /// </summary>
            public Result(Guid expenseReportID, Int32 expenseReportNumber, Boolean hasEngagementAccess, String engagementName, String engagementAlternateName, Decimal expenseTotal, Guid engagementId)
            {
                this.ExpenseReportID = expenseReportID;
                this.ExpenseReportNumber = expenseReportNumber;
                this.HasEngagementAccess = hasEngagementAccess;
                this.EngagementName = engagementName;
                this.EngagementAlternateName = engagementAlternateName;
                this.ExpenseTotal = expenseTotal;
                this.EngagementID = engagementId;
            }
            #endregion Constructors
        }

        /// <summary>
        /// Criteria object holding only the resource id; it is serializable so it can pass through
        /// the data portal.
        /// </summary>
        [Serializable]
        protected internal class GetPendingFinance
        {
            internal Guid ResourceId;

            internal GetPendingFinance(Guid resourceId)
            {
                this.ResourceId = resourceId;
            }
        }

        #endregion Nested Classes

        #region Factory Methods

        public static ExpensePendingFinanceNameValueList GetList(Guid resourceId)
        {
            return DataPortal.Fetch<ExpensePendingFinanceNameValueList>(new GetPendingFinance(resourceId));
        }

        #endregion Factory Methods 

        #region Data Access      

        protected void DataPortal_Fetch(GetPendingFinance criteria)
        {
            // Unlocks the list and silences change events for loading; both are reversed at the
            // end.
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            Database _db = CPUtilities.CreateDatabase();

            StringBuilder statement = new StringBuilder(1069);
            statement.Append("SELECT \ter.ExpenseReportId ");
            statement.Append("\t\t, er.ExpenseReportNumber ");
            // Folds the function's result into 0 or 1 so EngAccess acts as a flag, which the
            // reader then turns into a bool with > 0.
            statement.Append("\t\t, case when dbo.F_IsEngagementAvailable(er.EngagementId, @ResourceID ) = 0 then 0 else 1 end 'EngAccess' ");
            statement.Append("\t\t, e.Name 'EngagementName' ");
            statement.Append("\t\t, e.AlternateName 'EngagementAlternateName' ");
            statement.Append("\t\t, SUM(isNull(ReportTotal.ExpenseTotal, 0)) 'ExpenseTotal' ");
            statement.Append("\t\t, er.EngagementId ");
            statement.Append("FROM \tExpenseReport er WITH (NOLOCK) ");
            // Left joins keep a report even when its engagement row or its expense lines are
            // missing; the total then falls back to 0 through isNull.
            statement.Append("\t\tLEFT OUTER JOIN Engagement e WITH (NOLOCK) ON e.EngagementId = er.EngagementID ");
            statement.Append("\t\tLEFT OUTER JOIN");
            statement.Append("\t\t( ");
            statement.Append("\t\t\tSELECT\te.ExpenseReportId ");
            // The line amount is computed once per expense row, in the report's exchange rate
            // terms.
            statement.Append("\t\t\t\t\t, sum(e.Quantity * e.ExchangeRate * e.UnitPrice) 'ExpenseTotal' ");
            statement.Append("\t\t\tFROM\tExpense e WITH (NOLOCK) ");
            // The inner join drops expense lines whose ExpenseType has no matching ExpenseType
            // row.
            statement.Append("\t\t\t\t\tINNER JOIN ExpenseType ET WITH (NOLOCK) ON e.ExpenseType = et.ExpenseTypeId ");
            // Grouping by report and by the line amount itself puts equal amounts in one group
            // whose sum is their combined total. Example: lines of 10, 10 and 5 give groups of 20
            // and 5.
            statement.Append("\t\t\tGROUP BY e.ExpenseReportId, e.Quantity * e.ExchangeRate * e.UnitPrice ");
            statement.Append("\t\t) ReportTotal ON er.ExpenseReportId = ReportTotal.ExpenseReportID ");
            statement.Append("WHERE \ter.ResourceId = @ResourceID ");
            // Deleted is compared against a binary zero literal.
            statement.Append("\t\tAND er.Deleted = 0x0 ");
            statement.Append("\t\tAND er.ExpenseReportStatusId = 'PF' ");
            // Collapses the subquery rows to one per report, so the outer SUM adds the group
            // totals. In the example, 20 + 5 gives 25.
            statement.Append("GROUP BY er.ExpenseReportId, er.ExpenseReportNumber, er.EngagementId, e.Name, e.AlternateName ");                
            statement.Append("ORDER BY er.ExpenseReportNumber ");
            
            using (DbCommand command = CPUtilities.GetSqlStringCommand(_db, statement.ToString()))
            {
                // Binds the single resource id used both for the filter and for the access check.
                _db.AddInParameter(command, "@ResourceId", DbType.Guid, criteria.ResourceId);
                using (CPSafeDataReader dr = new CPSafeDataReader(_db.ExecuteReader(command)))
                {
                    while (dr.Read())
                    {
                        // The key is the report id rendered by Guid.ToString(), so lookups must
                        // use the id in that same hyphenated text form; the same id is also stored
                        // inside the Result.
                        this.Add(new NameValuePair(
                            dr.GetGuid("ExpenseReportId").ToString(),
                            new Result(
                                dr.GetGuid("ExpenseReportId"),
                                dr.GetInt32("ExpenseReportNumber"),
                                (dr.GetInt32("EngAccess") > 0),
                                dr.GetString("EngagementName"),
                                dr.GetString("EngagementAlternateName"),
                                dr.GetDecimal("ExpenseTotal"),
                                dr.GetGuid("EngagementId"))));
                    }
                }
            }

            // Locks the list again and restores notifications, so callers receive a read-only
            // list.
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        #endregion Data Access
    }
}
