/*
 * Loads read-only lists of one resource's expenses. Each list is keyed by the expense id as a
 * string, and each value is a Result holding the id, a converted total, the description, the
 * reason, the creation date and the type name. Each public factory passes its own criteria object
 * to DataPortal.Fetch, and CSLA runs the DataPortal_Fetch overload whose parameter type matches
 * that criteria. Both fetches follow one pattern: unlock the list and silence change events, run a
 * parameterised SQL text query, add one pair per expense, then lock the list and restore events.
 * They differ only in the WHERE filter and in whether the Reason column is read.
 */
namespace Albezo.CommonServices.Shared.NameValueLists
{
    using System;
    using System.Data;
    using System.Data.Common;
    using System.Text;
    using Csla;
    using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
    using Albezo.CommonServices.BO;
    using Albezo.CommonServices.BO.Data;

    /// <summary>
    /// Keys are ExpenseId.ToString() and values are Result objects; the list is filled only inside
    /// the nested DataPortal_Fetch overloads.
    /// </summary>
    [Serializable()]
    public class ExpenseRejectionNameValueList : CPNameValueListBase<string, ExpenseRejectionNameValueList.Result>
    {
        #region Factory Methods

        #region GetListUnSubmittedExpense

        /// <summary>
        /// Returns the expenses of the given resource that are not submitted for approval, not
        /// attached to an expense report and still editable; Reason is an empty string on every
        /// item.
        /// </summary>
        public static ExpenseRejectionNameValueList GetListUnSubmittedExpense(Guid resourceId)
        {
            return DataPortal.Fetch<ExpenseRejectionNameValueList>(new CriteriaGetListUnSubmittedExpense(resourceId));
        }

        #endregion

        #region GetListRejectedExpenses


        /// <summary>
        /// Returns every expense of the given resource flagged as rejected, whatever its submission
        /// or report state, with the stored Reason on each item.
        /// </summary>
        public static ExpenseRejectionNameValueList GetListRejectedExpenses(Guid resourceId)
        {
            return DataPortal.Fetch<ExpenseRejectionNameValueList>(new CriteriaGetListRejectedExpense(resourceId));
        }

        #endregion

        #endregion

        #region Data Access

        #region Dataportal Fetch

        #region DataPortal_Fetch (CriteriaGetListUnSubmittedExpense)
        /// <summary>
        /// Carries only the resource id; the type of this object, not its content, sends
        /// DataPortal.Fetch to the unsubmitted-expense overload below.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetListUnSubmittedExpense
        {
            internal Guid ResourceId;

            internal CriteriaGetListUnSubmittedExpense(Guid resourceId)
            {
                this.ResourceId = resourceId;
            }
        }

        /// <summary>
        /// Runs on the data portal side. IsReadOnly must be cleared before Add can succeed, and
        /// events stay off so bound controls do not refresh once per added row.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetListUnSubmittedExpense criteria)
        {
            //We need to disable list changed events while we load
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            SqlDatabase database = CPUtilities.CreateDatabase();

            StringBuilder
            commandText = new StringBuilder(1000);
            // ExpenseTotal converts Quantity * UnitPrice to the resource's base currency. The
            // factor is 1 when the expense is already in base currency. A stored rate that is
            // NULL, 0 or 1 is treated as unset and replaced by F_FindInvoiceExchangeRate, called
            // with the membership's billing office and workgroups, both currencies and the expense
            // date. Any other stored rate is used as is. Example: the currency differs,
            // ExchangeRate is 1.5, Quantity is 2 and UnitPrice is 10, so the total is 1.5 * 2 * 10
            // = 30.
            commandText.Append("SELECT	e.ExpenseId ");
            commandText.Append("        , case ");
            commandText.Append("			when e.CurrencyCode = r.BaseCurrency then 1 ");
            commandText.Append("			when isnull(e.ExchangeRate,1) = 0 or isnull(e.ExchangeRate,1) = 1 then ");
            commandText.Append("				dbo.F_FindInvoiceExchangeRate( ");
            commandText.Append("						w.DefaultBillingOfficeId ");
            commandText.Append("						, wm.GlobalWorkgroupId ");
            commandText.Append("						, wm.WorkgroupId ");
            commandText.Append("						, e.Currencycode ");
            commandText.Append("						, r.BaseCurrency ");
            commandText.Append("						, e.Expensedate) ");
            commandText.Append("			else ");
            commandText.Append("				isnull(e.ExchangeRate,1) ");
            commandText.Append("		end * e.Quantity * e.UnitPrice 'ExpenseTotal' ");
            commandText.Append("		, e.[Description] ");
            commandText.Append("		, e.CreatedOn ");
            commandText.Append("		, et.[Description] 'TypeName'");
            commandText.Append("FROM	Expense e WITH (NOLOCK)");
            commandText.Append("		INNER JOIN Expensetype et WITH (NOLOCK) ON e.Expensetype = et.Expensetypeid ");
            commandText.Append("		INNER JOIN Resources r WITH (NOLOCK) ON r.ResourceId = e.ResourceId ");
            // This join yields one row per active (Historical = 0) workgroup membership, so an
            // expense repeats once per workgroup of the resource, and each repeat may carry a
            // different looked-up rate.
            commandText.Append("		INNER JOIN WorkgroupMember wm WITH (NOLOCK) ON wm.ResourceId = e.ResourceId ");
            commandText.Append("		INNER JOIN Workgroup w WITH (NOLOCK) ON w.WorkgroupId = wm.WorkgroupId ");
            // Bit columns are compared with binary literals: the expense is not submitted, is in
            // no report, and is editable.
            commandText.Append("WHERE	e.Submittedforapproval = 0x0 ");
            commandText.Append("		AND e.Resourceid = @ResourceID ");
            commandText.Append("		AND e.Expensereportid IS NULL ");
            commandText.Append("		AND e.Editable = 0x1 ");
            commandText.Append("		AND wm.Historical = 0x0 ");
            // Ordering by WorkgroupId makes the first row of each expense, the one the loop keeps,
            // come from its lowest WorkgroupId membership; that choice decides which rate lookup
            // ends up in ExpenseTotal.
            commandText.Append("ORDER BY wm.WorkgroupId ");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
            {
                database.AddInParameter(command, "@ResourceId", DbType.Guid, criteria.ResourceId);

                using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                {
                    while (dr.Read())
                    {
                        // The same expense id serves as the key and as Result.ExpenseID.
                        // String.Empty fills the Reason slot because this query selects no Reason
                        // column. An expense repeated by several workgroup memberships is added
                        // only once, from its first row.
                        if (ContainsKey(dr.GetGuid("ExpenseId").ToString()))
                            continue;
                        // CreatedOn is read as a DateTime and converted to the SmartDate that the
                        // Result constructor takes.
                        this.Add(new NameValuePair(dr.GetGuid("ExpenseId").ToString(),
                                                    new Result(dr.GetGuid("ExpenseId"),
                                                                dr.GetDecimal("ExpenseTotal"),
                                                                dr.GetString("Description"),
                                                                                    string.Empty,
                                                                                    dr.GetDateTime("CreatedOn"),
                                                                                    dr.GetString("TypeName"))));
                    }
                }
            }

            //set the list back to raise events
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        #endregion

        #region DataPortal_Fetch (CriteriaGetListRejectedExpense)

        /// <summary>
        /// Same shape as the unsubmitted criteria but a distinct type, so DataPortal.Fetch routes
        /// it to the rejected-expense overload.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetListRejectedExpense
        {
            internal Guid ResourceId;

            internal CriteriaGetListRejectedExpense(Guid resourceId)
            {
                this.ResourceId = resourceId;
            }
        }

        /// <summary>
        /// Mirrors the unsubmitted fetch; only the WHERE clause and the Reason column differ, so a
        /// change to the total calculation must be made in both queries to keep the two lists
        /// consistent.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetListRejectedExpense criteria)
        {
            //We need to disable list changed events while we load
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            SqlDatabase database = CPUtilities.CreateDatabase();

            StringBuilder
                commandText = new StringBuilder(1000);
            commandText.Append("SELECT	e.ExpenseId ");
            commandText.Append("        , case ");
            commandText.Append("			when e.CurrencyCode = r.BaseCurrency then 1 ");
            commandText.Append("			when isnull(e.ExchangeRate,1) = 0 or isnull(e.ExchangeRate,1) = 1 then ");
            commandText.Append("				dbo.F_FindInvoiceExchangeRate( ");
            commandText.Append("						w.DefaultBillingOfficeId ");
            commandText.Append("						, wm.GlobalWorkgroupId ");
            commandText.Append("						, wm.WorkgroupId ");
            commandText.Append("						, e.Currencycode ");
            commandText.Append("						, r.BaseCurrency ");
            commandText.Append("						, e.Expensedate) ");
            commandText.Append("			else ");
            commandText.Append("				isnull(e.ExchangeRate,1) ");
            commandText.Append("		end *  e.Quantity * e.UnitPrice 'ExpenseTotal' ");
            commandText.Append("		, e.[Description] ");
            // Reason is selected here and passed into Result; the unsubmitted query has no such
            // column.
            commandText.Append("		, e.Reason ");
            commandText.Append("		, et.[Description] 'TypeName' ");
            commandText.Append("		, e.CreatedOn ");
            commandText.Append("FROM 	Expense e WITH (NOLOCK) ");
            commandText.Append("		INNER JOIN ExpenseType et ON E.ExpenseType=ET.ExpenseTypeId ");
            commandText.Append("		INNER JOIN Resources r WITH (NOLOCK) ON r.ResourceId = e.ResourceId ");
            commandText.Append("		INNER JOIN WorkgroupMember wm WITH (NOLOCK) ON wm.ResourceId = e.ResourceId ");
            commandText.Append("		INNER JOIN Workgroup w WITH (NOLOCK) ON w.WorkgroupId = wm.WorkgroupId ");
            // Only the resource, an active membership and Rejected = 1 filter the rows; submission
            // and report state are not checked, so a rejected expense that already belongs to a
            // report is still listed.
            commandText.Append("WHERE 	e.ResourceId = @ResourceID ");
            commandText.Append("		AND wm.Historical = 0x0 ");
            commandText.Append("		AND e.Rejected = 0x1 ");
            commandText.Append("ORDER BY wm.WorkgroupId ");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(database, commandText.ToString()))
            {
                database.AddInParameter(command, "@ResourceId", DbType.Guid, criteria.ResourceId);

                using (CPSafeDataReader dr = new CPSafeDataReader(database.ExecuteReader(command)))
                {
                    while (dr.Read())
                    {
                        // Same first-row-wins skip as the unsubmitted fetch, so under ORDER BY
                        // WorkgroupId the total from the lowest workgroup is the one kept.
                        if (ContainsKey(dr.GetGuid("ExpenseId").ToString()))
                            continue;
                        this.Add(new NameValuePair(dr.GetGuid("ExpenseId").ToString(),
                                                    new Result(dr.GetGuid("ExpenseId"),
                                                                dr.GetDecimal("ExpenseTotal"),
                                                                dr.GetString("Description"),
                                                                                    dr.GetString("Reason"),
                                                                                    dr.GetDateTime("CreatedOn"),
                                                                                    dr.GetString("TypeName"))));
                    }
                }
            }

            //set the list back to raise events
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        #endregion

        #endregion

        #endregion

        #region Nested Class

        /// <summary>
        /// Read-only item for one expense row; the fetches set all six fields through the value
        /// constructor.
        /// </summary>
        [Serializable()]
        public class Result : CPReadOnlyBase<Result>
        {

            #region Business Methods

            /// <summary>
            /// The setters use LoadProperty, which stores the value without CSLA authorization or
            /// rule checks, so they work even on this read-only type.
            /// </summary>
            public static readonly PropertyInfo<Guid> ExpenseIDProperty = RegisterProperty<Guid>(c => c.ExpenseID);
            public Guid ExpenseID
            {
                get
                {
                    return this.ReadProperty<Guid>(ExpenseIDProperty);
                }
                set
                {
                    this.LoadProperty<Guid>(ExpenseIDProperty, value);
                }
            }

            public static readonly PropertyInfo<decimal> ExpenseTotalProperty = RegisterProperty<decimal>(c => c.ExpenseTotal);
            public decimal ExpenseTotal
            {
                get
                {
                    return this.ReadProperty<decimal>(ExpenseTotalProperty);
                }
                set
                {
                    this.LoadProperty<decimal>(ExpenseTotalProperty, value);
                }
            }

            public static readonly PropertyInfo<string> DescriptionProperty = RegisterProperty<string>(c => c.Description);
            public string Description
            {
                get
                {
                    return this.ReadProperty<string>(DescriptionProperty);
                }
                set
                {
                    this.LoadProperty<string>(DescriptionProperty, value);
                }
            }

            public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(c => c.CreatedOn);
            public SmartDate CreatedOn
            {
                get
                {
                    return this.ReadProperty<SmartDate>(CreatedOnProperty);
                }
                set
                {
                    this.LoadProperty<SmartDate>(CreatedOnProperty, value);
                }
            }

            public static readonly PropertyInfo<String> TypeNameProperty = RegisterProperty<string>(c => c.TypeName);
            public String TypeName
            {
                get
                {
                    return this.ReadProperty<string>(TypeNameProperty);
                }
                set
                {
                    this.LoadProperty<string>(TypeNameProperty, value);
                }
            }

            public static readonly PropertyInfo<string> ReasonProperty = RegisterProperty<string>(c => c.Reason);
            public string Reason
            {
                get
                {
                    return this.ReadProperty<string>(ReasonProperty);
                }
                set
                {
                    this.LoadProperty<string>(ReasonProperty, value);
                }
            }

            #endregion

            #region Constructors

            #region Factory Constructor

            /// <summary>
            /// Leaves every property at its registered default value.
            /// </summary>
            public Result() { }

            #endregion

            #region Value Set Constructor

            /// <summary>
            /// Assigns through the public setters, so each value goes through LoadProperty; reason
            /// is String.Empty when the caller has no reason to show.
            /// </summary>
            public Result(
                Guid expenseID,
                decimal expenseTotal,
                string description,
                string reason,
                SmartDate createdOn,
                string typeName)
            {
                this.ExpenseID = expenseID;
                this.ExpenseTotal = expenseTotal;
                this.Description = description;
                this.Reason = reason;
                this.CreatedOn = createdOn;
                this.TypeName = typeName;
            }

            #endregion

            #endregion
        }

        #endregion
    }
}
