/*
 * Holds the fiscal-period rows of one fixed-fee budget entry as a CSLA child list, together with
 * the criteria objects that describe worksheet loads and inserts. Rows arrive in one of two ways.
 * GetList passes a data reader to the child data portal, which runs Child_Fetch, and each row
 * becomes one item. NewItem instead builds a single item from the parent's identifiers plus a
 * fiscal period and an exchange rate. Both paths turn list-change notifications off while adding
 * and back on afterwards. InsertTmpFixedFeeForGrid sends an insert criteria object through the
 * data portal's create operation and returns nothing.
 */
using System;
using System.Data;
using System.Linq;
using Csla;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.BusinessServices.Budget
{
    /// <summary>
    /// Items are FixedFeeFiscalPeriodEntity objects, and the list's Parent must be a FixedFeeEntity
    /// whenever NewItem is called.
    /// </summary>
    [Serializable]
    public class FixedFeeFiscalPeriodEntityList : CPBusinessListBase<FixedFeeFiscalPeriodEntityList, FixedFeeFiscalPeriodEntity>
    {
        #region GetItem
        /// <summary>
        /// This method returns a new child item (after adding it to the parent list).
        /// </summary>
        public FixedFeeFiscalPeriodEntity NewItem(Guid newFiscalPeriodId, decimal exchangeRate)
        {
            // Suppressed so that building and inserting the new item raises no ListChanged event
            // part way through.
            RaiseListChangedEvents = false;

            // The parent's BudgetFixedFeeId and BudgetId go into the creation criteria, so with
            // any other parent, or none, the as-cast yields null and reading its properties throws
            // NullReferenceException. Nothing here stops a second item for the same fiscal period
            // from being added.
            FixedFeeFiscalPeriodEntity newItem = DataPortal.CreateChild<FixedFeeFiscalPeriodEntity>
                (new FixedFeeFiscalPeriodEntity.CriteriaCreateFixedFeeFiscalPeriodEntity((this.Parent as FixedFeeEntity).BudgetFixedFeeId, (this.Parent as FixedFeeEntity).BudgetId, newFiscalPeriodId, exchangeRate));
            // The item is added while notifications are still off, so it is already in place when
            // the list can next report changes.
            this.Add(newItem);

            // Restored before returning so that later edits to the list raise ListChanged events
            // as usual.
            RaiseListChangedEvents = true;

            return newItem;
        }
        #endregion

        #region NewList
        /// <summary>
        /// This method returns a new list.
        /// </summary>
        public static FixedFeeFiscalPeriodEntityList NewList()
        {
            // Plain construction rather than a data portal call: the list starts empty and no
            // fetch or create operation runs.
            return new FixedFeeFiscalPeriodEntityList();
        }
        #endregion

        #region InsertTmpFixedFeeForGrid
        /// <summary>
        /// This method calls the "create" Data Portal operation on the current criteria.
        /// </summary>
        public static void InsertTmpFixedFeeForGrid(Guid budgetId, Guid fpBillingOfficeId, Guid resourceId, bool bFPChanged)
        {
            // The list produced by the create operation is discarded; callers get only its side
            // effects and any exception the data portal raises.
            DataPortal.Create<FixedFeeFiscalPeriodEntityList>(new CriteriaInsertFixedFeeWorksheet(budgetId, fpBillingOfficeId, resourceId, bFPChanged));
        }
        #endregion

        #region GetList
        /// <summary>
        /// This method returns an existing list using child-portal code.
        /// </summary>
        internal static FixedFeeFiscalPeriodEntityList GetList(CPSafeDataReader reader)
        {
            // The child data portal runs Child_Fetch on a new list with this reader, which must
            // sit before the first row meant for the list, because every remaining row is read.
            return DataPortal.FetchChild<FixedFeeFiscalPeriodEntityList>(reader);
        }
        #endregion

        #region Other Methods
        /// <summary>
        /// Find BudgetFixedFee
        /// </summary>
        public FixedFeeFiscalPeriodEntity FindFixedFeeFiscalPeriod(Guid budgetFixedFeeId, Guid fiscalPeriodId)
        {

            // Linear scan in list order. If several items share both identifiers the first one
            // wins, and if none match the result is null. For example, with items (A, P1) and (A,
            // P2), asking for (A, P2) returns the second item.
            return this.Where(s => s.BudgetFixedFeeId == budgetFixedFeeId && s.FiscalPeriodId == fiscalPeriodId).FirstOrDefault();
        }
        #endregion

        #region Child_Fetch
        /// <summary>
        /// This method runs all the "read" commands required to return a list.
        /// </summary>
        /// <remarks>The list is populated from the passed DataReader.</remarks>
        /// <param name="reader">Pretrieved data reader.</param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Turned off so that loading many rows does not raise one ListChanged event per row.
            RaiseListChangedEvents = false;
            // The loop ends when Read returns false, so an empty reader leaves the list empty;
            // GetItem receives the reader positioned on the current row.
            while (reader.Read())
                this.Add(FixedFeeFiscalPeriodEntity.GetItem(reader));
            // Re-enabled only after all rows are loaded, so the finished list reports changes
            // again.
            RaiseListChangedEvents = true;
        }
        #endregion

        #region CriteriaLoadFixedFeeWorksheet
        /// <summary>
        /// This class is used as the fetch criteria that defines
        /// the selection performed with the "fetch" data portal operation.
        /// </summary>
        [Serializable]
        protected internal class CriteriaLoadFixedFeeWorksheet : CPCriteriaBase<CriteriaLoadFixedFeeWorksheet>
        {
            /// <summary>
            /// Each property is registered once per type as a static PropertyInfo. ReadProperty and
            /// LoadProperty read and store the managed field without running authorization or
            /// validation rules.
            /// </summary>
            internal static PropertyInfo<System.Guid> BudgetIdProperty = RegisterProperty<System.Guid>(c => c.BudgetId);
            internal System.Guid BudgetId
            {
                get { return ReadProperty(BudgetIdProperty); }
                set { LoadProperty(BudgetIdProperty, value); }
            }

            internal static PropertyInfo<System.Guid> FPBillingOfficeIdProperty = RegisterProperty<System.Guid>(c => c.FPBillingOfficeId);
            internal System.Guid FPBillingOfficeId
            {
                get { return ReadProperty(FPBillingOfficeIdProperty); }
                set { LoadProperty(FPBillingOfficeIdProperty, value); }
            }

            internal static PropertyInfo<System.Guid> ResourceIdProperty = RegisterProperty<System.Guid>(c => c.ResourceId);
            internal System.Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            internal static PropertyInfo<int> StartPositionProperty = RegisterProperty<int>(c => c.StartPosition);
            internal int StartPosition
            {
                get { return ReadProperty(StartPositionProperty); }
                set { LoadProperty(StartPositionProperty, value); }
            }

            internal static PropertyInfo<int> EndPositionProperty = RegisterProperty<int>(c => c.EndPosition);
            internal int EndPosition
            {
                get { return ReadProperty(EndPositionProperty); }
                set { LoadProperty(EndPositionProperty, value); }
            }

            internal static PropertyInfo<bool> bBudgetTotalProperty = RegisterProperty<bool>(c => c.bBudgetTotal);
            internal bool bBudgetTotal
            {
                get { return ReadProperty(bBudgetTotalProperty); }
                set { LoadProperty(bBudgetTotalProperty, value); }
            }

            internal static PropertyInfo<bool> GetFiscalPeriodsProperty = RegisterProperty<bool>(c => c.GetFiscalPeriods);
            internal bool GetFiscalPeriods
            {
                get { return ReadProperty(GetFiscalPeriodsProperty); }
                set { LoadProperty(GetFiscalPeriodsProperty, value); }
            }

            /// <summary>
            /// Leaves every property at its default: empty Guids, zero positions and false flags.
            /// </summary>
            internal CriteriaLoadFixedFeeWorksheet()
            {; }

            /// <summary>
            /// The bOpportunityTotal argument is stored in bBudgetTotal. All values are kept as
            /// given, with no range check on StartPosition or EndPosition.
            /// </summary>
            internal CriteriaLoadFixedFeeWorksheet(Guid budgetId, Guid fpBillingOfficeId, Guid resourceId, int startPosition, int endPosition, bool bOpportunityTotal, bool bGetFiscalPeriods)
            {
                BudgetId = budgetId;
                FPBillingOfficeId = fpBillingOfficeId;
                ResourceId = resourceId;
                StartPosition = startPosition;
                EndPosition = endPosition;
                bBudgetTotal = bOpportunityTotal;
                GetFiscalPeriods = bGetFiscalPeriods;
            }
        }
        #endregion

        #region CriteriaInsertFixedFeeWorksheet
        /// <summary>
        /// This class is used as the fetch criteria that defines
        /// the selection performed with the "create" data portal operation.
        /// </summary>
        [Serializable]
        protected internal class CriteriaInsertFixedFeeWorksheet : CPCriteriaBase<CriteriaInsertFixedFeeWorksheet>
        {
            /// <summary>
            /// Same managed-property pattern as the load criteria, limited to the three identifiers
            /// and the bFPChanged flag.
            /// </summary>
            internal static PropertyInfo<System.Guid> BudgetIdProperty = RegisterProperty<System.Guid>(c => c.BudgetId);
            internal System.Guid BudgetId
            {
                get { return ReadProperty(BudgetIdProperty); }
                set { LoadProperty(BudgetIdProperty, value); }
            }

            internal static PropertyInfo<System.Guid> FPBillingOfficeIdProperty = RegisterProperty<System.Guid>(c => c.FPBillingOfficeId);
            internal System.Guid FPBillingOfficeId
            {
                get { return ReadProperty(FPBillingOfficeIdProperty); }
                set { LoadProperty(FPBillingOfficeIdProperty, value); }
            }

            internal static PropertyInfo<System.Guid> ResourceIdProperty = RegisterProperty<System.Guid>(c => c.ResourceId);
            internal System.Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            internal static PropertyInfo<bool> bFPChangedProperty = RegisterProperty<bool>(c => c.bFPChanged);
            internal bool bFPChanged
            {
                get { return ReadProperty(bFPChangedProperty); }
                set { LoadProperty(bFPChangedProperty, value); }
            }

            internal CriteriaInsertFixedFeeWorksheet()
            {; }

            internal CriteriaInsertFixedFeeWorksheet(Guid budgetId, Guid fpBillingOfficeId, Guid resourceId, bool bFPChanged)
            {
                BudgetId = budgetId;
                FPBillingOfficeId = fpBillingOfficeId;
                ResourceId = resourceId;
                // The this prefix is needed because the parameter has the same name as the
                // property; without it the parameter would be assigned to itself and the property
                // would stay false.
                this.bFPChanged = bFPChanged;
            }
        }
        #endregion
    }
}
