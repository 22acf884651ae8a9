/*
 * Holds a CSLA child list of worksheet fiscal-period detail items whose parent is a
 * WrkDetailEntity. It has two data-portal paths. InsertTmpDetailsForGrid goes through
 * DataPortal_Create, which runs the stored procedure Opp_InsertTmpDetails and adds nothing to the
 * list. The criteria GetList goes through DataPortal_Fetch, which runs Opp_LoadDetailWorkSheet and
 * builds one item per row. GetList(reader) instead loads the list as a child from a reader the
 * caller already holds, and NewItem and AddNewCore create new child items bound to the parent.
 */
using System;
using System.Linq;
using Csla;
using Csla.Serialization;
using Csla.Rules;
using System.Linq.Expressions;
using Albezo.CommonServices.BO;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Csla.Data;
using Albezo.CommonServices.BO.Data;


namespace Albezo.BusinessServices.Opportunity
{
    #region Business Object

    /// <summary>
    /// Marked serializable so the list, its items and its nested criteria can be moved across the
    /// CSLA data portal.
    /// </summary>
    [Serializable()]
    public class WrkDetailFiscalPeriodEntityList : CPBusinessListBase<WrkDetailFiscalPeriodEntityList, WrkDetailFiscalPeriodEntity>
	{
		#region Authorization Rules 

		/* No Authorization Rules Defined */

		#endregion

		#region Rules - Validation, Business, Dependency etc

		/* No custom Rules Defined */

        #endregion 

		#region Static Methods

        public WrkDetailFiscalPeriodEntity NewItem()
        {
            // The parent is cast to WrkDetailEntity and wrapped as creation criteria, so the list
            // must sit under that parent type or the cast throws; the new child is then added to
            // this list before being returned.
            WrkDetailFiscalPeriodEntity item = DataPortal.CreateChild<WrkDetailFiscalPeriodEntity>(new SingleCriteria<WrkDetailFiscalPeriodEntity, WrkDetailEntity>((WrkDetailEntity)this.Parent));
            this.Add(item);
            return item;
        }

        /// <summary>
        /// Runs when data binding asks the list to add a new row, and repeats NewItem's steps so
        /// items added by the grid get the same parent criteria as items added in code.
        /// </summary>
        protected override WrkDetailFiscalPeriodEntity AddNewCore()
        {
            var item = DataPortal.CreateChild<WrkDetailFiscalPeriodEntity>(new SingleCriteria<WrkDetailFiscalPeriodEntity, WrkDetailEntity>((WrkDetailEntity)this.Parent));
            this.Add(item);
            return item;
        }

        /// <summary>
        /// Returns an empty list without touching the database; being internal, only code in this
        /// assembly can create one.
        /// </summary>
        internal static WrkDetailFiscalPeriodEntityList NewList()
        {
            return new WrkDetailFiscalPeriodEntityList();
        }

        /// <summary>
        /// Inserts the temporary worksheet detail rows for the given opportunity, billing office and resource.
        /// </summary>

        public static void InsertTmpDetailsForGrid(Guid opportunityId, Guid fpBillingOfficeId, Guid resourceId, bool bFPChanged)
        {

            // The object Create returns is discarded, because the call exists only to run
            // DataPortal_Create and its stored procedure; the bFPChanged flag reaches the
            // procedure as @PeriodsChanged.
            DataPortal.Create<WrkDetailFiscalPeriodEntityList>(new CriteriaInsertTmpDetailWorksheet(opportunityId, fpBillingOfficeId, resourceId, bFPChanged));
        }

        /// <summary>
        /// The caller owns the reader and its position; Child_Fetch reads it to the end, so the
        /// reader is used up when this returns.
        /// </summary>
        internal static WrkDetailFiscalPeriodEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<WrkDetailFiscalPeriodEntityList>(reader);
        }

 
        /// <summary>
        /// All arguments go to the stored procedure unchanged; startPosition and endPosition are
        /// not checked here, so any range rules are enforced by the database procedure alone.
        /// </summary>
        public static WrkDetailFiscalPeriodEntityList GetList(Guid Opportunityid, Guid fpBillingOfficeId, Guid resourceId, int startPosition, int endPosition, bool bOpportunityTotal, bool bGetFiscalPeriods)
        {
            var list = DataPortal.Fetch<WrkDetailFiscalPeriodEntityList>(
                new CriteriaLoadDetailWorksheet(Opportunityid, fpBillingOfficeId, resourceId, startPosition, endPosition, bOpportunityTotal, bGetFiscalPeriods));
            return list;
        }

        #endregion

        #region Data Access
        /// <summary>
        /// Carries the fetch arguments through the data portal; its values are registered CSLA
        /// properties so they serialize with the criteria, and LoadProperty sets them without
        /// running rules.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaLoadDetailWorksheet : CPCriteriaBase<CriteriaLoadDetailWorksheet>
        {
            public static readonly PropertyInfo<Guid> OpportunityIdProperty =
                RegisterProperty<Guid>(c => c.OpportunityId);
            internal Guid OpportunityId
            {
                get { return ReadProperty<Guid>(OpportunityIdProperty); }
                set { LoadProperty<Guid>(OpportunityIdProperty, value); }
            }
            public static readonly PropertyInfo<Guid> FPBillingOfficeIdProperty =  
                RegisterProperty<Guid>(c => c.FPBillingOfficeId);
            internal Guid FPBillingOfficeId
            {
                get { return ReadProperty<Guid>(FPBillingOfficeIdProperty); }
                set { LoadProperty<Guid>(FPBillingOfficeIdProperty, value); }
            }
            public static readonly PropertyInfo<Guid> ResourceIdProperty =
                RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty<Guid>(ResourceIdProperty); }
                set { LoadProperty<Guid>(ResourceIdProperty, value); }
            }
            public static readonly PropertyInfo<int> StartPositionProperty =
                RegisterProperty<int>(c => c.StartPosition);
            internal int StartPosition
            {
                get { return ReadProperty<int>(StartPositionProperty); }
                set { LoadProperty<int>(StartPositionProperty, value); }
            }
            public static readonly PropertyInfo<int> EndPositionProperty =
                RegisterProperty<int>(c => c.EndPosition);
            internal int EndPosition
            {
                get { return ReadProperty<int>(EndPositionProperty); }
                set { LoadProperty<int>(EndPositionProperty, value); }
            }
            public static readonly PropertyInfo<bool> bOpportunityTotalProperty =
                RegisterProperty<bool>(c => c.bOpportunityTotal);
            internal bool bOpportunityTotal
            {
                get { return ReadProperty<bool>(bOpportunityTotalProperty); }
                set { LoadProperty<bool>(bOpportunityTotalProperty, value); }
            }

            public static readonly PropertyInfo<bool> GetFiscalPeriodsProperty =
                RegisterProperty<bool>(c => c.GetFiscalPeriods);
            internal bool GetFiscalPeriods
            {
                get { return ReadProperty<bool>(GetFiscalPeriodsProperty); }
                set { LoadProperty<bool>(GetFiscalPeriodsProperty, value); }
            }

            internal CriteriaLoadDetailWorksheet() { }
            internal CriteriaLoadDetailWorksheet(Guid opportunityId, Guid fpBillingOfficeId, Guid resourceId, int startPosition, int endPosition, bool bOpportunityTotal, bool bGetFiscalPeriods)
            {
                OpportunityId = opportunityId;
                FPBillingOfficeId = fpBillingOfficeId;
                ResourceId = resourceId;
                StartPosition = startPosition;
                EndPosition = endPosition;
                // The this qualifier is needed because the constructor parameter has the same name
                // as the property.
                this.bOpportunityTotal = bOpportunityTotal;
                GetFiscalPeriods = bGetFiscalPeriods;
            }

        }
        /// <summary>
        /// Carries the insert arguments through the data portal to DataPortal_Create, registered
        /// the same way as the load criteria.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaInsertTmpDetailWorksheet : CPCriteriaBase<CriteriaInsertTmpDetailWorksheet>
        {
            public static readonly PropertyInfo<Guid> OpportunityIdProperty =
                RegisterProperty<Guid>(c => c.OpportunityId);
            internal Guid OpportunityId
            {
                get { return ReadProperty<Guid>(OpportunityIdProperty); }
                set { LoadProperty<Guid>(OpportunityIdProperty, value); }
            }
            public static readonly PropertyInfo<Guid> FPBillingOfficeIdProperty =
                RegisterProperty<Guid>(c => c.FPBillingOfficeId);
            internal Guid FPBillingOfficeId
            {
                get { return ReadProperty<Guid>(FPBillingOfficeIdProperty); }
                set { LoadProperty<Guid>(FPBillingOfficeIdProperty, value); }
            }
            public static readonly PropertyInfo<Guid> ResourceIdProperty =
                RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty<Guid>(ResourceIdProperty); }
                set { LoadProperty<Guid>(ResourceIdProperty, value); }
            }
            public static readonly PropertyInfo<bool> bFPChangedProperty =
                RegisterProperty<bool>(c => c.bFPChanged);
            internal bool bFPChanged
            {
                get { return ReadProperty<bool>(bFPChangedProperty); }
                set { LoadProperty<bool>(bFPChangedProperty, value); }
            }
            internal CriteriaInsertTmpDetailWorksheet() { }
            internal CriteriaInsertTmpDetailWorksheet(Guid opportunityId, Guid fpBillingOfficeId, Guid resourceId, bool bFPChanged)
            {
                OpportunityId = opportunityId;
                FPBillingOfficeId = fpBillingOfficeId;
                ResourceId = resourceId;
                // The this qualifier again separates the property from the same-named parameter.
                this.bFPChanged = bFPChanged;
            }

        }
        /// <summary>
        /// Opens its own connection, attaches it to the stored procedure command, and runs it with
        /// ExecuteNonQuery. No rows are read back, so the list produced by this Create stays empty.
        /// The using blocks close the connection and dispose the command even when the procedure
        /// throws, and the exception still reaches the caller.
        /// </summary>
        protected void DataPortal_Create(CriteriaInsertTmpDetailWorksheet criteria)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            using (SqlConnection conn = (SqlConnection)db.CreateConnection())
            {
                conn.Open();
                using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "Opp_InsertTmpDetails"))
                {
                    cmd.Connection = conn;
                    db.AddInParameter(cmd, "@OpportunityId", DbType.Guid, criteria.OpportunityId);
                    db.AddInParameter(cmd, "@FPBillingOfficeId", DbType.Guid, criteria.FPBillingOfficeId);
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
                    db.AddInParameter(cmd, "@PeriodsChanged", DbType.Boolean, criteria.bFPChanged);
                    cmd.ExecuteNonQuery();
                }
            }
        }

        #region Child_Fetch
        /// <summary>
        /// List-changed events are turned off while rows are added so bound controls are not
        /// notified once per row, and turned back on after the last row.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            RaiseListChangedEvents = false;
            while (reader.Read())
            {
                Add(WrkDetailFiscalPeriodEntity.GetItem(reader));
            }
            RaiseListChangedEvents = true;
        }
        #endregion

        /// <summary>
        /// Unlike DataPortal_Create, no connection is opened here; db.ExecuteReader supplies one
        /// for the command. The reader is wrapped in CPSafeDataReader before items are built from
        /// it.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaLoadDetailWorksheet criteria)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "Opp_LoadDetailWorkSheet"))
            {
                db.AddInParameter(cmd, "@OpportunityId", DbType.Guid, criteria.OpportunityId);
                db.AddInParameter(cmd, "@FPBillingOfficeId", DbType.Guid, criteria.FPBillingOfficeId);
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
                db.AddInParameter(cmd, "@StartPosition", DbType.Int32, criteria.StartPosition);
                db.AddInParameter(cmd, "@EndPosition", DbType.Int32, criteria.EndPosition);
                db.AddInParameter(cmd, "@bOpportunityTotal", DbType.Boolean, criteria.bOpportunityTotal);
                db.AddInParameter(cmd, "@bGetFiscalPeriods", DbType.Boolean, criteria.GetFiscalPeriods);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    // Notifications are suppressed during the bulk load and restored after the
                    // loop, as in Child_Fetch.
                    RaiseListChangedEvents = false;
                    while (reader.Read())
                    {
                        WrkDetailFiscalPeriodEntity item = WrkDetailFiscalPeriodEntity.GetItem(reader);
                        // The criteria's opportunity and billing office ids are written onto each
                        // item after GetItem, so every fetched item carries the ids that were
                        // requested.
                        item.OpportunityId = criteria.OpportunityId;
                        item.FPBillingOfficeId = criteria.FPBillingOfficeId;
                        Add(item);
                    }
                    RaiseListChangedEvents = true;
                }
            }
        }
        /// <summary>
        /// Searches the list in order and returns the first item whose OpportunityDetailId equals
        /// id, or null when none matches; if several items share an id, only the first one is
        /// returned.
        /// </summary>
        public WrkDetailFiscalPeriodEntity FindWrkDetailFiscalPeriod(Guid id)
        {
            return this.Where(s => s.OpportunityDetailId == id).FirstOrDefault();
        }
        #endregion
    }
    #endregion
}
