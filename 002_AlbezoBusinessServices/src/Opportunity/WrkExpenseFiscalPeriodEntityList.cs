/*
 * Loads, creates and holds the fiscal-period expense rows of an expense worksheet as a CSLA
 * business list. The static InsertTmpExpensesForGrid goes through DataPortal.Create to run the
 * Opp_InsertTmpExpenses stored procedure, purely for its database effect. The static GetList with
 * ids and positions goes through DataPortal.Fetch to run Opp_LoadExpenseWorkSheet, turning each
 * result row into a WrkExpenseFiscalPeriodEntity. The reader overload of GetList instead fills a
 * child list from a reader its caller already holds. NewItem and AddNewCore add blank child
 * entities tied to the parent, which is cast to WrkExpenseEntity.
 */
using System;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data;
using System.Data.SqlClient;
using System.Data.Common;
using Csla;
using System.Linq;

namespace Albezo.BusinessServices.Opportunity
{
    /// <summary>
    /// WrkExpenseFiscalPeriodEntityList:  Business object for WrkExpenseFiscalPeriodEntity.
    /// </summary>
    [Serializable]
    public class WrkExpenseFiscalPeriodEntityList : CPBusinessListBase<WrkExpenseFiscalPeriodEntityList, WrkExpenseFiscalPeriodEntity>
    {

        #region Criteria

        /// <summary>
        /// Carries the filter and paging values that DataPortal_Fetch passes to
        /// Opp_LoadExpenseWorkSheet, one stored procedure parameter per property.
        /// </summary>
        [Serializable]
        protected internal class CriteriaLoadExpenseWorksheet : CPCriteriaBase<CriteriaLoadExpenseWorksheet>
        {
            /// <summary>
            /// LoadProperty writes the value directly, so setting these criteria fields runs no
            /// business or authorization rules.
            /// </summary>
            public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(c => c.OpportunityId);
            internal Guid OpportunityId
            {
                get { return ReadProperty<Guid>(OpportunityIdProperty); }
                set { LoadProperty(OpportunityIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> FPBillingOfficeIdProperty = RegisterProperty<Guid>(c => c.FPBillingOfficeId);
            internal Guid FPBillingOfficeId
            {
                get { return ReadProperty<Guid>(FPBillingOfficeIdProperty); }
                set { LoadProperty(FPBillingOfficeIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty<Guid>(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            public static readonly PropertyInfo<int> StartPositionProperty = RegisterProperty<int>(c => c.StartPosition);
            internal int StartPosition
            {
                get { return ReadProperty<int>(StartPositionProperty); }
                set { LoadProperty(StartPositionProperty, value); }
            }

            public static readonly PropertyInfo<int> EndPositionProperty = RegisterProperty<int>(c => c.EndPosition);
            internal int EndPosition
            {
                get { return ReadProperty<int>(EndPositionProperty); }
                set { LoadProperty(EndPositionProperty, value); }
            }

            public static readonly PropertyInfo<bool> bOpportunityTotalProperty = RegisterProperty<bool>(c => c.bOpportunityTotal);
            internal bool bOpportunityTotal
            {
                get { return ReadProperty<bool>(bOpportunityTotalProperty); }
                set { LoadProperty(bOpportunityTotalProperty, value); }
            }

            public static readonly PropertyInfo<bool> GetFiscalPeriodsProperty = RegisterProperty<bool>(c => c.GetFiscalPeriods);
            internal bool GetFiscalPeriods
            {
                get { return ReadProperty<bool>(GetFiscalPeriodsProperty); }
                set { LoadProperty(GetFiscalPeriodsProperty, value); }
            }


            /// <summary>
            /// Leaves every value at its default: Guid.Empty for the ids, 0 for the positions and
            /// false for the flags.
            /// </summary>
            internal CriteriaLoadExpenseWorksheet() { }

            /// <summary>
            /// The argument order matches the static GetList, and bGetFiscalPeriods is stored in
            /// GetFiscalPeriods. Swapping the two int or two bool arguments compiles but sends the
            /// wrong values to the procedure.
            /// </summary>
            internal CriteriaLoadExpenseWorksheet(Guid opportunityId, Guid fpBillingOfficeId, Guid resourceId, int startPosition, int endPosition, bool bOpportunityTotal, bool bGetFiscalPeriods)
            {
                OpportunityId = opportunityId;
                FPBillingOfficeId = fpBillingOfficeId;
                ResourceId = resourceId;
                StartPosition = startPosition;
                EndPosition = endPosition;
                this.bOpportunityTotal = bOpportunityTotal;
                GetFiscalPeriods = bGetFiscalPeriods;
            }

        }

        /// <summary>
        /// Carries the values that DataPortal_Create passes to Opp_InsertTmpExpenses.
        /// </summary>
        [Serializable]
        protected internal class CriteriaInsertTmpExpenseWorksheet : CPCriteriaBase<CriteriaInsertTmpExpenseWorksheet>
        {
            public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(c => c.OpportunityId);
            internal Guid OpportunityId
            {
                get { return ReadProperty<Guid>(OpportunityIdProperty); }
                set { LoadProperty(OpportunityIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> FPBillingOfficeIdProperty = RegisterProperty<Guid>(c => c.FPBillingOfficeId);
            internal Guid FPBillingOfficeId
            {
                get { return ReadProperty<Guid>(FPBillingOfficeIdProperty); }
                set { LoadProperty(FPBillingOfficeIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty<Guid>(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            public static readonly PropertyInfo<bool> bFPChangedProperty = RegisterProperty<bool>(c => c.bFPChanged);
            internal bool bFPChanged
            {
                get { return ReadProperty<bool>(bFPChangedProperty); }
                set { LoadProperty(bFPChangedProperty, value); }
            }

            internal CriteriaInsertTmpExpenseWorksheet() { }
            internal CriteriaInsertTmpExpenseWorksheet(Guid opportunityId, Guid fpBillingOfficeId, Guid resourceId, bool bFPChanged)
            {
                OpportunityId = opportunityId;
                FPBillingOfficeId = fpBillingOfficeId;
                ResourceId = resourceId;
                this.bFPChanged = bFPChanged;
            }
        }
        #endregion

        /// <summary>
        /// Parent is cast to WrkExpenseEntity. A null parent passes through as null, and a parent
        /// of any other type throws InvalidCastException before anything is added.
        /// </summary>
        public WrkExpenseFiscalPeriodEntity NewItem()
        {
            var result = DataPortal.CreateChild<WrkExpenseFiscalPeriodEntity>(new SingleCriteria<WrkExpenseFiscalPeriodEntity, WrkExpenseEntity>((WrkExpenseEntity)Parent));
            this.Add(result);
            return result;
        }
        /// <summary>
        /// Data-binding AddNew calls this. It repeats NewItem so that both paths create an entity
        /// tied to the same parent.
        /// </summary>
        protected override WrkExpenseFiscalPeriodEntity AddNewCore()
        {
            var result = DataPortal.CreateChild<WrkExpenseFiscalPeriodEntity>(new SingleCriteria<WrkExpenseFiscalPeriodEntity, WrkExpenseEntity>((WrkExpenseEntity)Parent));
            this.Add(result);
            return result;
        }
        
        /// <summary>
        /// Builds an empty list without calling the data portal or the database.
        /// </summary>
        internal static WrkExpenseFiscalPeriodEntityList NewList()
        {
            return new WrkExpenseFiscalPeriodEntityList();
        }
        
        /// <summary>
        /// Default Constructor
        /// </summary>
        public WrkExpenseFiscalPeriodEntityList()
        { }


        /// <summary>
        /// DataPortal.Create routes to the DataPortal_Create overload that takes this criteria
        /// type. The list it returns is discarded, so the call exists only for the rows the stored
        /// procedure writes.
        /// </summary>
        public static void InsertTmpExpensesForGrid(System.Guid opportunityId, Guid fpBillingOfficeId, Guid resourceId, bool bFPChanged)
        {
            DataPortal.Create<WrkExpenseFiscalPeriodEntityList>(new CriteriaInsertTmpExpenseWorksheet(opportunityId, fpBillingOfficeId, resourceId,bFPChanged));
        }

        /// <summary>
        /// FetchChild calls Child_Fetch. That method reads from the reader's current position to
        /// the end, and leaves opening and closing the reader to the caller.
        /// </summary>
        internal static WrkExpenseFiscalPeriodEntityList GetList( CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<WrkExpenseFiscalPeriodEntityList>(reader);
        }

        public static WrkExpenseFiscalPeriodEntityList GetList(Guid Opportunityid, Guid fpBillingOfficeId, Guid resourceId, int startPosition, int endPosition, bool bOpportunityTotal, bool bGetFiscalPeriods)
        {
            return DataPortal.Fetch<WrkExpenseFiscalPeriodEntityList>(new CriteriaLoadExpenseWorksheet(Opportunityid, fpBillingOfficeId, resourceId, startPosition, endPosition, bOpportunityTotal, bGetFiscalPeriods));
        }

        /// <summary>
        /// Scans the list in order and matches on OpportunityExpenseId. It returns null when
        /// nothing matches, and the earliest item when several match.
        /// </summary>
        public WrkExpenseFiscalPeriodEntity FindWrkExpenseFiscalPeriod(Guid id)
        {
            return this.Where(s => s.OpportunityExpenseId == id).FirstOrDefault();
        }
        

        #region Data Access - Create
        /// <summary>
        /// Supports creating a new WrkExpenseFiscalPeriodEntityList.
        /// </summary>
        protected void DataPortal_Create(CriteriaInsertTmpExpenseWorksheet criteria)
        {
            // Opens its own SqlConnection and assigns it to the command explicitly. Both are
            // disposed when their using blocks end, whether or not the call succeeds.
            var database = CPUtilities.CreateDatabase();
            using (var conn = (SqlConnection)database.CreateConnection())
            {
                conn.Open();
                using (var command = CPUtilities.GetStoredProcCommand(database, "Opp_InsertTmpExpenses"))
                {
                    command.Connection = conn;
                    database.AddInParameter(command, "@OpportunityId", DbType.Guid, criteria.OpportunityId);
                    database.AddInParameter(command, "@FPBillingOfficeId", DbType.Guid, criteria.FPBillingOfficeId);
                    database.AddInParameter(command, "@ResourceId", DbType.Guid, criteria.ResourceId);
                    database.AddInParameter(command, "@PeriodsChanged", DbType.Boolean, criteria.bFPChanged);
                    // The procedure is run only for its effect, and any affected-row count it
                    // returns is ignored.
                    command.ExecuteNonQuery();
                }
            }
        }

        #endregion Data Access

        #region Data Access - Fetch

        /// <summary>
        /// Supports fetching a WrkExpenseFiscalPeriodEntityList.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Turns off ListChanged notifications so that bound views are not refreshed once per
            // added row. The final line turns them back on after the last row.
            RaiseListChangedEvents = false;
            // Adds one entity per remaining row, so a reader with no rows leaves the list empty.
            while (reader.Read())
            {
                Add(WrkExpenseFiscalPeriodEntity.GetItem(reader));
            }
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Supports fetching a WrkExpenseFiscalPeriodEntityList.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaLoadExpenseWorksheet criteria)
        {
            var database = CPUtilities.CreateDatabase();
            // No connection is assigned here. The Enterprise Library database object supplies one
            // when ExecuteReader runs, and disposing the wrapped reader ends its use.
            using (var command = CPUtilities.GetStoredProcCommand(database, "Opp_LoadExpenseWorkSheet"))
            {
                
                database.AddInParameter(command, "@OpportunityId", DbType.Guid, criteria.OpportunityId);
                database.AddInParameter(command, "@FPBillingOfficeId", DbType.Guid, criteria.FPBillingOfficeId);
                database.AddInParameter(command, "@ResourceId", DbType.Guid, criteria.ResourceId);
                database.AddInParameter(command, "@StartPosition", DbType.Int32, criteria.StartPosition);
                database.AddInParameter(command, "@EndPosition", DbType.Int32, criteria.EndPosition);
                database.AddInParameter(command, "@bOpportunityTotal", DbType.Boolean, criteria.bOpportunityTotal);
                database.AddInParameter(command, "@bGetFiscalPeriods", DbType.Boolean, criteria.GetFiscalPeriods);

                using (var reader = new CPSafeDataReader(database.ExecuteReader(command)))
                {
                    RaiseListChangedEvents = false;
                    while (reader.Read())
                    {
                        // GetItem builds the entity from the current row. OpportunityId and
                        // FPBillingOfficeId are then overwritten with the criteria values, so
                        // every loaded item carries the requested ids whatever the row itself
                        // holds.
                        var WrkProjectExpense = WrkExpenseFiscalPeriodEntity.GetItem(reader);
                        WrkProjectExpense.OpportunityId = criteria.OpportunityId;
                        WrkProjectExpense.FPBillingOfficeId = criteria.FPBillingOfficeId;
                        Add(WrkProjectExpense);
                    }
                    // Restores change notifications once all rows are in, so listeners see the
                    // list in its loaded state.
                    RaiseListChangedEvents = true;
                }
            }
        }
        #endregion Data Access
    }
}
