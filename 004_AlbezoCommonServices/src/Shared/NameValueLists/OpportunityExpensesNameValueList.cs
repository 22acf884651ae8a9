/*
 * Loads the expenses recorded against one opportunity into a read-only name/value list, keyed by
 * each expense's id. GetList packs the opportunity id and a row limit into a criteria object and
 * passes it to the CSLA data portal, which calls DataPortal_Fetch. DataPortal_Fetch builds a SQL
 * query that joins each expense row to its category, type, opportunity and customer names, then
 * runs it. Each returned row becomes a Result that carries the ids, display names, flags and
 * amounts. During the fetch, change notifications are switched off and the list is writable; both
 * settings are restored after the last row is added.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Csla;
using Csla.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using System.Data.Common;
using System.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    ///  This is a name/value list of Opportunity Expenses.
    /// </summary>
    [Serializable()]
    public class OpportunityExpensesNameValueList : CPNameValueListBase<System.Guid, OpportunityExpensesNameValueList.Result>
    {
        #region Criteria

        /// <summary>
        /// This is the criteria class for getting the expenses
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetExpenses : CPCriteriaBase<CriteriaGetExpenses>
        {
            #region Properties

            /// <summary>
            /// Registered as a CSLA managed property, so the value lives in the criteria's field
            /// manager and travels with the criteria when the data portal serializes it.
            /// </summary>
            public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(c => c.OpportunityId);
            /// <summary>
            /// This is the opportunity (primary key) to get expenses from.
            /// </summary>
            internal System.Guid OpportunityId
            {
                // ReadProperty and LoadProperty skip CSLA authorization and business rules, so
                // setting these values never marks the criteria dirty or triggers validation.
                get { return ReadProperty(OpportunityIdProperty); }
                set { LoadProperty(OpportunityIdProperty, value); }
            }


            /// <summary>
            /// This is the maximum number of records to return, 0 returns unlimited.
            /// </summary>
            public static readonly PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);
            /// <summary>
            /// Any value of zero or below leaves out the TOP clause and returns every matching row,
            /// not only zero. The constructor takes a short, which widens into this int.
            /// </summary>
            internal int MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }

            #endregion

            #region Constructors & Destructors
            /// <summary>
            /// Constructor for CSLA
            /// </summary>
            internal CriteriaGetExpenses()
            { /* require use of factory methods */ }

            /// <summary>
            /// Default Constructor
            /// </summary>
            /// <param name="opportunityId">This is the opportunity id (primary key) to get expenses from</param>
            /// <param name="maxRecords">This is the maximum number of records to return, 0 returns unlimited</param>
            internal CriteriaGetExpenses(Guid opportunityId, short maxRecords)
            {
                // Only the data portal reads these values, inside DataPortal_Fetch.
                this.OpportunityId = opportunityId;
                this.MaxRecords = maxRecords;
            }

            #endregion
        }

        #endregion


        #region Factory Methods

        /// <summary>
        /// Gets a list of type OpportunityExpensesNameValueList.
        /// </summary>
        /// <param name="opportunityId">Id of opportunity to get expenses from</param>
        /// <param name="maxRecords">Maximum number of records to return, 0 returns unlimited</param>
        /// <returns>List of type OpportunityExpensesNameValueList</returns>
        public static OpportunityExpensesNameValueList GetList(Guid opportunityId, Int16 maxRecords)
        {
            // For example, GetList(id, 25) sets MaxRecords to 25, and the query then starts with
            // "SELECT top (@MaxRecords)" with @MaxRecords bound to 25.
            var criteria = new CriteriaGetExpenses(opportunityId, maxRecords);
            // The data portal creates the list and calls the DataPortal_Fetch overload whose
            // parameter type matches CriteriaGetExpenses. Depending on the data portal
            // configuration, this may run locally or on an application server.
            return DataPortal.Fetch<OpportunityExpensesNameValueList>(criteria);
        }

        #endregion


        #region Data Access

        /// <summary>
        ///  This function populates the list of expenses based on the opportunity id in the criteria.
        /// </summary>
        /// <param name="criteria">Criteria that contains information on how to retrieve the expenses from the database</param>
        protected void DataPortal_Fetch(CriteriaGetExpenses criteria)
        {
            //Suppress the list changed events
            this.RaiseListChangedEvents = false;

            // Temporarily allow modification
            this.IsReadOnly = false;

            SqlDatabase cpDatabase = CPUtilities.CreateDatabase();
            // The query is assembled in pieces so that the TOP clause can be included or left out
            // before the shared column list is appended.
            StringBuilder s = new StringBuilder();

            #region SQL STRING

            #region Select Opportunity Expenses

            // This test must agree with the one that adds @MaxRecords below; otherwise the SQL
            // text and the parameter list would not match.
            if (criteria.MaxRecords > 0)
            {
                // SQL Server requires parentheses when TOP takes a variable or parameter instead
                // of a literal.
                s.Append("SELECT top (@MaxRecords) OE.OpportunityExpensesId, ");
            }            
            else
            {
                s.Append("SELECT OE.OpportunityExpensesId, ");
            }

            // The aliases here (OpportunityName, CustomerName, CategoryName, ExpenseTypeName) are
            // the exact column names the reader looks up below. Renaming one side without the
            // other breaks the read.
            s.Append("OE.OpportunityId, O.FullName AS OpportunityName, OE.CustomerId, CU.FullName AS CustomerName, OE.CategoryId, C.Name AS CategoryName, ");
            s.Append("OE.ExpenseTypeId, T.Description AS ExpenseTypeName, OE.Comments, OE.ExpenseDate, OE.Billable, OE.Capital, ");
            s.Append("OE.Quantity, OE.UnitCost, OE.ExpenseMultiplier ");
            // NOLOCK reads without taking shared locks, so rows from uncommitted transactions can
            // appear in the result.
            s.Append("FROM OpportunityExpenses OE WITH (NOLOCK) ");
            // Because every join is an inner join, an expense with no matching category, type,
            // opportunity or customer row is left out of the list entirely.
            s.Append("INNER JOIN ExpenseCategory C WITH (NOLOCK) ON OE.CategoryId = C.Id ");
            s.Append("INNER JOIN ExpenseType T  WITH (NOLOCK) ON OE.ExpenseTypeId = T.ExpenseTypeId ");
            s.Append("INNER JOIN Opportunity O WITH (NOLOCK) ON OE.OpportunityId = O.OpportunityId ");
            // The customer name comes from the opportunity's CustomerId, while OE.CustomerId is
            // selected separately. The CustomerName returned therefore belongs to the
            // opportunity's customer, not necessarily to the CustomerId on the expense.
            s.Append("INNER JOIN Customer CU WITH (NOLOCK) ON O.CustomerId = CU.CustomerId ");
            // The ordering is applied before TOP picks rows, so with a limit of 10 the list holds
            // the first 10 expenses sorted by comment text.
            s.Append("WHERE OE.OpportunityId = @OpportunityId Order By OE.Comments");
           
            #endregion

            #endregion

            // The using block disposes the command after the reader finishes, even if reading
            // throws.
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(cpDatabase, s.ToString()))
            {
                // Parameters
                if (criteria.MaxRecords > 0)
                {
                    // The parameter is bound as Int32 to match the int MaxRecords property.
                    cpDatabase.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
                }

                cpDatabase.AddInParameter(cmd, "@OpportunityId", DbType.Guid, criteria.OpportunityId);                                           

                // The wrapped reader is disposed when the loop ends, before the list is switched
                // back to read-only.
                using (CPSafeDataReader reader = new CPSafeDataReader(cpDatabase.ExecuteReader(cmd)))
                {
                    // Each row yields exactly one list entry, added in the query's comment order.
                    while (reader.Read())
                    {
                        // The key and the Result's OpportunityExpensesId come from the same
                        // column, so a lookup by key returns the item whose id equals that key.
                        // ExpenseDate is read as a DateTime and becomes a SmartDate when the
                        // Result constructor assigns it.
                        this.Add(new NameValuePair(reader.GetGuid("OpportunityExpensesId"),
                                            new Result(reader.GetGuid("OpportunityExpensesId"),
                                                       reader.GetGuid("OpportunityId"),
                                                       reader.GetString("OpportunityName"),
                                                       reader.GetGuid("CustomerId"),
                                                       reader.GetString("CustomerName"),
                                                       reader.GetGuid("CategoryId"),
                                                       reader.GetString("CategoryName"),
                                                       reader.GetGuid("ExpenseTypeId"),
                                                       reader.GetString("ExpenseTypeName"),
                                                       reader.GetString("Comments"),
                                                       reader.GetDateTime("ExpenseDate"),
                                                       reader.GetBoolean("Billable"),
                                                       reader.GetBoolean("Capital"),
                                                       reader.GetDecimal("Quantity"),
                                                       reader.GetDecimal("UnitCost"),
                                                       reader.GetDecimal("ExpenseMultiplier"))));
                    }
                }
            }

            // Make this the equivalent of ReadOnly again
            this.IsReadOnly = true;

            //need to turn list changed events back on
            this.RaiseListChangedEvents = true;
        }

        #endregion

        #region Result
        /// <summary>
        /// Holds one expense row as a CSLA read-only object. The ids and names have private setters
        /// and are filled only through the sixteen-argument constructor, while the date, the flags
        /// and the amounts have public setters.
        /// </summary>
        [Serializable()]
        public class Result : CPReadOnlyBase<Result>
        {
            #region Properties
           
            /// <summary>
            /// Each Property field is tied to its public property by the lambda, not by the field's
            /// own name. For example, OpportunityProperty backs OpportunityId.
            /// </summary>
            public static readonly PropertyInfo<System.Guid> OpportunityExpensesIdProperty = RegisterProperty<System.Guid>(c => c.OpportunityExpensesId);
            public System.Guid OpportunityExpensesId
            {
                // GetProperty applies CSLA read authorization for the property; the date, flag and
                // amount properties further down use ReadProperty, which skips that check.
                get { return GetProperty(OpportunityExpensesIdProperty); }
                private set { LoadProperty(OpportunityExpensesIdProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid> OpportunityProperty = RegisterProperty<System.Guid>(c => c.OpportunityId);
            public System.Guid OpportunityId
            {
                get { return GetProperty(OpportunityProperty); }
                private set { LoadProperty(OpportunityProperty, value); }
            }

            public static readonly PropertyInfo<string> OpportunityNameProperty = RegisterProperty<string>(c => c.OpportunityName);
            public string OpportunityName
            {
                get { return GetProperty(OpportunityNameProperty); }
                private set { LoadProperty(OpportunityNameProperty, value); }
            }

            /// <summary>
            /// Filled from OE.CustomerId. Unlike CustomerName, this value is not looked up through
            /// the opportunity.
            /// </summary>
            public static readonly PropertyInfo<System.Guid> CustomerProperty = RegisterProperty<System.Guid>(c => c.CustomerId);
            public System.Guid CustomerId
            {
                get { return GetProperty(CustomerProperty); }
                private set { LoadProperty(CustomerProperty, value); }
            }

            public static readonly PropertyInfo<string> CustomerNameProperty = RegisterProperty<string>(c => c.CustomerName);
            public string CustomerName
            {
                get { return GetProperty(CustomerNameProperty); }
                private set { LoadProperty(CustomerNameProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid> CategoryProperty = RegisterProperty<System.Guid>(c => c.CategoryId);
            public System.Guid CategoryId
            {
                get { return GetProperty(CategoryProperty); }
                private set { LoadProperty(CategoryProperty, value); }
            }

            public static readonly PropertyInfo<string> CategoryNameProperty = RegisterProperty<string>(c => c.CategoryName);
            public string CategoryName
            {
                get { return GetProperty(CategoryNameProperty); }
                private set { LoadProperty(CategoryNameProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid> ExpenseTypeProperty = RegisterProperty<System.Guid>(c => c.ExpenseTypeId);
            public System.Guid ExpenseTypeId
            {
                get { return GetProperty(ExpenseTypeProperty); }
                private set { LoadProperty(ExpenseTypeProperty, value); }
            }

            public static readonly PropertyInfo<string> ExpenseTypeNameProperty = RegisterProperty<string>(c => c.ExpenseTypeName);
            public string ExpenseTypeName
            {
                get { return GetProperty(ExpenseTypeNameProperty); }
                private set { LoadProperty(ExpenseTypeNameProperty, value); }
            }

            public static readonly PropertyInfo<string> CommentsProperty = RegisterProperty<string>(c => c.Comments);
            public string Comments
            {
                get { return GetProperty(CommentsProperty); }
                private set { LoadProperty(CommentsProperty, value); }
            }

            /// <summary>
            /// SmartDate is CSLA's date wrapper, which can also represent an empty date. Rows from
            /// this query always supply a value.
            /// </summary>
            public static readonly PropertyInfo<SmartDate> ExpenseDateProperty = RegisterProperty<SmartDate>(c => c.ExpenseDate);
            /// <summary>
            /// Gets and sets the value of the ExpenseDate property. 
			/// </summary>
			public SmartDate ExpenseDate
            {
                // ReadProperty bypasses authorization, unlike the GetProperty getters on the id
                // and name properties above.
                get { return ReadProperty(ExpenseDateProperty); }
                // The public setter goes through LoadProperty, so assigning a value runs no rules
                // and sends no property-changed notification.
                set { LoadProperty(ExpenseDateProperty, value); }
            }
            public static readonly PropertyInfo<bool> BillableProperty = RegisterProperty<bool>(c => c.Billable);
            /// <summary>
            /// Gets and sets the value of the Billable property.
			/// </summary>
			public Boolean Billable
            {
                get { return ReadProperty(BillableProperty); }
                set { LoadProperty(BillableProperty, value); }
            }
            public static readonly PropertyInfo<bool> CapitalProperty = RegisterProperty<bool>(c => c.Capital);
            /// <summary>
            /// Gets and sets the value of the Capital property.
			/// </summary>
			public Boolean Capital
            {
                get { return ReadProperty(CapitalProperty); }
                set { LoadProperty(CapitalProperty, value); }
            }

            /// <summary>
            /// Quantity, UnitCost and ExpenseMultiplier are stored exactly as read; this class does
            /// not combine them into a total.
            /// </summary>
            public static readonly PropertyInfo<decimal> QuantityProperty = RegisterProperty<decimal>(c => c.Quantity);
            /// <summary>
            /// Gets and sets the value of the Quantity property.
            /// </summary>
            public Decimal Quantity
            {
                get { return ReadProperty(QuantityProperty); }
                set { LoadProperty(QuantityProperty, value); }
            }
            public static readonly PropertyInfo<decimal> UnitCostProperty = RegisterProperty<decimal>(c => c.UnitCost);
            /// <summary>
            /// Gets and sets the value of the UnitCost property.
            /// </summary>
            public Decimal UnitCost
            {
                get { return ReadProperty(UnitCostProperty); }
                set { LoadProperty(UnitCostProperty, value); }
            }
            public static readonly PropertyInfo<decimal> ExpenseMultiplierProperty = RegisterProperty<decimal>(c => c.ExpenseMultiplier);
            /// <summary>
            /// Gets and sets the value of the ExpenseMultiplier property.
            /// </summary>
            public Decimal ExpenseMultiplier
            {
                get { return ReadProperty(ExpenseMultiplierProperty); }
                set { LoadProperty(ExpenseMultiplierProperty, value); }
            }

            #endregion

            /// <summary>
            /// An instance built with this constructor holds default values for every property:
            /// empty Guids, null strings, false flags and zero amounts.
            /// </summary>
            public Result()
            { /* Call Require factory methods */ }

            /// <summary>
            /// Every property is set from its argument in one pass, which is the only way the
            /// private setters are reached.
            /// </summary>
            public Result(System.Guid opportunityExpensesId, System.Guid opportunityId, string opportunityName, System.Guid customerId, string customerName,
                          System.Guid categoryId, string categoryName, System.Guid expenseTypeId, string expenseTypeName, string comments, DateTime expenseDate, bool billable, bool capital,
                          decimal quantity, decimal unitCost, decimal expenseMultiplier)
            {
                this.OpportunityExpensesId = opportunityExpensesId;
                this.OpportunityId = opportunityId;
                this.OpportunityName = opportunityName;
                this.CustomerId = customerId;
                this.CustomerName = customerName;
                this.CategoryId = categoryId;
                this.CategoryName = categoryName;
                this.ExpenseTypeId = expenseTypeId;
                this.ExpenseTypeName = expenseTypeName;
                this.Comments = comments;
                // The DateTime argument is implicitly converted to SmartDate by this assignment.
                this.ExpenseDate = expenseDate;
                this.Billable = billable;
                this.Capital = capital;
                this.Quantity = quantity;
                this.UnitCost = unitCost;
                this.ExpenseMultiplier = expenseMultiplier;
            }
        }
        #endregion
    }
}
