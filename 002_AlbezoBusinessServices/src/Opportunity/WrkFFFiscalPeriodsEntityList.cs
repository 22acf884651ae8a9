/*
 * Loads, creates and searches a CSLA list of fixed-fee worksheet fiscal period entities for an
 * opportunity, and writes grid changes to temporary tables. The public GetList takes seven values
 * and sends them through DataPortal.Fetch to DataPortal_Fetch, which runs a stored procedure and
 * builds one item per row. The internal GetList passes an already open reader through
 * DataPortal.FetchChild to Child_Fetch instead. InsertTmpFixedFeeFromGrid sends its values through
 * DataPortal.Create to DataPortal_Create, which only executes a stored procedure. The two nested
 * criteria classes carry these values across the data portal.
 */
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Csla.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Linq;

namespace Albezo.BusinessServices.Opportunity
{
    /// <summary>
    /// Each item is a WrkFFFiscalPeriodsEntity. The class is serializable so that the data portal
    /// can move the list, with its items, between client and server.
    /// </summary>
    [Serializable]
    public class WrkFFFiscalPeriodsEntityList : CPBusinessListBase<WrkFFFiscalPeriodsEntityList, WrkFFFiscalPeriodsEntity>
    {
        #region Factory Methods

        /// <summary>
        /// Adds a new item to the collection.
        /// </summary>
        public WrkFFFiscalPeriodsEntity NewItem()
        {
            // The child is created with criteria that wrap the list's Parent cast to
            // OpportunityEntity. A list whose parent is any other type throws an
            // InvalidCastException here, before anything is added.
            WrkFFFiscalPeriodsEntity newItem = DataPortal.CreateChild<WrkFFFiscalPeriodsEntity>(new SingleCriteria<WrkFFFiscalPeriodsEntity, OpportunityEntity>((OpportunityEntity)Parent));
            // The item joins the list before it is returned, so the caller edits an entry that is
            // already in the collection.
            Add(newItem);
            return newItem;
        }

        /// <summary>
        /// Builds an empty list with the constructor directly, without going through the data
        /// portal or the database.
        /// </summary>
        internal static WrkFFFiscalPeriodsEntityList NewList()
        {
            return new WrkFFFiscalPeriodsEntityList();
        }

        /// <summary>
        /// Called to insert fixed fee worksheet from grid to temp table 
        /// </summary>
        public static void InsertTmpFixedFeeFromGrid(Guid opportunityId, Guid fpBillingOfficeId, Guid resourceId, bool bFPChanged)
        {
            // The list that DataPortal.Create returns is discarded. The call is made only for the
            // stored procedure that DataPortal_Create runs, which loads no rows into a list.
            DataPortal.Create<WrkFFFiscalPeriodsEntityList>(new CriteriaInsertTmpfixedFeeWorksheet(opportunityId, fpBillingOfficeId, resourceId, bFPChanged));
        }


        /// <summary>
        /// Returns a fixed fee worksheet BO list
        /// </summary>
        internal static WrkFFFiscalPeriodsEntityList GetList(CPSafeDataReader reader)
        {
            // FetchChild hands the reader to Child_Fetch. The caller owns the reader and its
            // position, and Child_Fetch reads it to the end.
            return DataPortal.FetchChild<WrkFFFiscalPeriodsEntityList>(reader);
        }

        /// <summary>
        /// Retrieves a fixed fee worksheet BO list
        /// </summary>
        public static WrkFFFiscalPeriodsEntityList GetList(Guid Opportunityid, Guid fpBillingOfficeId, Guid resourceId, int startPosition, int endPosition, bool bOpportunityTotal, bool bGetFiscalPeriods)
        {
            // Fetch routes this criteria object to DataPortal_Fetch, whose items get the three ids
            // stamped onto them.
            return DataPortal.Fetch<WrkFFFiscalPeriodsEntityList>(new CriteriaLoadFixedFeeWorksheet(Opportunityid, fpBillingOfficeId, resourceId, startPosition, endPosition, bOpportunityTotal, bGetFiscalPeriods));
        }
        /// <summary>
        /// Find FF FiscalPeriod from the collection
        /// </summary>
        /// <param name="id">The ID to search for.</param>
        public WrkFFFiscalPeriodsEntity FindWrkFixedFeeFiscalPeriod(Guid id)
        {
            // Scans the list in order and returns the first item whose OpportunityFixedFeeId
            // matches. It returns null when nothing matches, and with duplicate ids only the
            // earliest one is found.
            return this.Where(s => s.OpportunityFixedFeeId == id).FirstOrDefault();
        }
        #endregion // Factory Methods
        #region Data Access


        #region insert data
        /// <summary>
        /// Insert the fixed fee data changes from grid to temp tables
        /// </summary>
        protected void DataPortal_Create(CriteriaInsertTmpfixedFeeWorksheet criteria)
        {

            SqlDatabase db = CPUtilities.CreateDatabase();
            // The connection is opened explicitly and attached to the command, because
            // ExecuteNonQuery is called on the command itself and not through db. The using block
            // closes the connection even if the procedure fails.
            using (SqlConnection conn = (SqlConnection)db.CreateConnection())
            {
                conn.Open();
                using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "Opp_InsertTmpFixedFees"))
                {
                    cmd.Connection = conn;
                    // The parameter names must match those the stored procedure declares.
                    // bFPChanged is sent under the name @PeriodsChanged.
                    db.AddInParameter(cmd, "@OpportunityId", DbType.Guid, criteria.OpportunityId);
                    db.AddInParameter(cmd, "@FPBillingOfficeId", DbType.Guid, criteria.FPBillingOfficeId);
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
                    db.AddInParameter(cmd, "@PeriodsChanged", DbType.Boolean, criteria.bFPChanged);
                    // Nothing is read back, so the list built by DataPortal.Create stays empty.
                    cmd.ExecuteNonQuery();
                }
            }
        }

        /// <summary>
        /// Loads a child WrkFFFiscalPeriodsEntityList collection object from the database.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            {
                // List-changed events are turned off while rows are added, so no event is raised
                // per row. They are turned back on once the reader is exhausted.
                RaiseListChangedEvents = false;
                while (reader.Read())
                {
                    // Each row becomes one item exactly as GetItem reads it. Unlike
                    // DataPortal_Fetch, no ids are overwritten here.
                    Add(WrkFFFiscalPeriodsEntity.GetItem(reader));
                }
                RaiseListChangedEvents = true;
            }
        }
        /// <summary>
        /// Called when retrieving fixed fee worksheet information from the database.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaLoadFixedFeeWorksheet criteria)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            // No connection is opened here. The command runs through db.ExecuteReader, and the
            // reader is disposed by the using block below.
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "Opp_LoadFixedFeeWorkSheet"))
            {
                db.AddInParameter(cmd, "@OpportunityId", DbType.Guid, criteria.OpportunityId);
                db.AddInParameter(cmd, "@FPBillingOfficeId", DbType.Guid, criteria.FPBillingOfficeId);
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
                // The start and end positions are passed through unchanged and unchecked. How the
                // range is applied is left to the stored procedure.
                db.AddInParameter(cmd, "@StartPosition", DbType.Int32, criteria.StartPosition);
                db.AddInParameter(cmd, "@EndPosition", DbType.Int32, criteria.EndPosition);
                db.AddInParameter(cmd, "@bOpportunityTotal", DbType.Boolean, criteria.bOpportunityTotal);
                db.AddInParameter(cmd, "@bGetFiscalPeriods", DbType.Boolean, criteria.GetFiscalPeriods);
                using (CPSafeDataReader data = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    RaiseListChangedEvents = false;
                    while (data.Read())
                    {
                        WrkFFFiscalPeriodsEntity rfp = WrkFFFiscalPeriodsEntity.GetItem(data);
                        // This overwrites whatever GetItem loaded for these three ids with the
                        // criteria values. Every item therefore carries the opportunity, billing
                        // office and resource it was fetched for. Example: fetching for resource R
                        // stamps R onto each returned row.
                        rfp.OpportunityId = criteria.OpportunityId;
                        rfp.FPBillingOfficeId = criteria.FPBillingOfficeId;
                        rfp.ResourceId = criteria.ResourceId;
                        Add(rfp);

                    }
                    RaiseListChangedEvents = true;
                }
            }
        }
        #endregion Insert data

        #endregion
        #region Constructors
        /// <summary>
        /// Creates an empty list. NewList builds through this constructor, and the data portal
        /// needs a public constructor to create the list.
        /// </summary>
        public WrkFFFiscalPeriodsEntityList() { /* This is intentional */ }
        #endregion //Constructors
        #region Nested Classes

        /// <summary>
        /// Carries the seven inputs of the public GetList to DataPortal_Fetch. Each input is stored
        /// as a registered CSLA property, so it serializes with the object.
        /// </summary>
        [Serializable]
        protected internal class CriteriaLoadFixedFeeWorksheet : CPCriteriaBase<CriteriaLoadFixedFeeWorksheet>
        {
            /// <summary>
            /// ReadProperty and LoadProperty read and write the field value directly, without the
            /// authorization and rule checks of GetProperty and SetProperty.
            /// </summary>
            public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(c => c.OpportunityId);
            internal Guid OpportunityId
            {
                get { return ReadProperty(OpportunityIdProperty); }
                set { LoadProperty(OpportunityIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> FPBillingOfficeIdProperty = RegisterProperty<Guid>(c => c.FPBillingOfficeId);
            internal Guid FPBillingOfficeId
            {
                get { return ReadProperty(FPBillingOfficeIdProperty); }
                set { LoadProperty(FPBillingOfficeIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            /// <summary>
            /// StartPosition and EndPosition are plain integers with no range check. Zero,
            /// negative, or start greater than end are all sent as given.
            /// </summary>
            public static readonly PropertyInfo<int> StartPositionProperty = RegisterProperty<int>(c => c.StartPosition);
            internal int StartPosition
            {
                get { return ReadProperty(StartPositionProperty); }
                set { LoadProperty(StartPositionProperty, value); }
            }

            public static readonly PropertyInfo<int> EndPositionProperty = RegisterProperty<int>(c => c.EndPosition);
            internal int EndPosition
            {
                get { return ReadProperty(EndPositionProperty); }
                set { LoadProperty(EndPositionProperty, value); }
            }

            public static readonly PropertyInfo<bool> bOpportunityTotalProperty = RegisterProperty<bool>(c => c.bOpportunityTotal);
            internal bool bOpportunityTotal
            {
                get { return ReadProperty(bOpportunityTotalProperty); }
                set { LoadProperty(bOpportunityTotalProperty, value); }
            }

            public static readonly PropertyInfo<bool> GetFiscalPeriodsProperty = RegisterProperty<bool>(c => c.GetFiscalPeriods);
            internal bool GetFiscalPeriods
            {
                get { return ReadProperty(GetFiscalPeriodsProperty); }
                set { LoadProperty(GetFiscalPeriodsProperty, value); }
            }

            /// <summary>
            /// Leaves every value at its default: empty Guids, zero positions and false flags.
            /// </summary>
            internal CriteriaLoadFixedFeeWorksheet() { }
            /// <summary>
            /// Stores the arguments in the same order that DataPortal_Fetch later binds them to
            /// parameters.
            /// </summary>
            internal CriteriaLoadFixedFeeWorksheet(Guid opportunityId, Guid fpBillingOfficeId, Guid resourceId, int startPosition, int endPosition, bool bOpportunityTotal, bool bGetFiscalPeriods)
            {
                this.OpportunityId = opportunityId;
                this.FPBillingOfficeId = fpBillingOfficeId;
                this.ResourceId = resourceId;
                this.StartPosition = startPosition;
                this.EndPosition = endPosition;
                this.bOpportunityTotal = bOpportunityTotal;
                this.GetFiscalPeriods = bGetFiscalPeriods;
            }
        }

        /// <summary>
        /// Carries the four inputs of InsertTmpFixedFeeFromGrid to DataPortal_Create, using the
        /// same registered-property pattern as the load criteria.
        /// </summary>
        [Serializable]
        protected internal class CriteriaInsertTmpfixedFeeWorksheet : CPCriteriaBase<CriteriaInsertTmpfixedFeeWorksheet>
        {
            public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(c => c.OpportunityId);
            internal Guid OpportunityId
            {
                get { return ReadProperty(OpportunityIdProperty); }
                set { LoadProperty(OpportunityIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> FPBillingOfficeIdProperty = RegisterProperty<Guid>(c => c.FPBillingOfficeId);
            internal Guid FPBillingOfficeId
            {
                get { return ReadProperty(FPBillingOfficeIdProperty); }
                set { LoadProperty(FPBillingOfficeIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            public static readonly PropertyInfo<bool> bFPChangedProperty = RegisterProperty<bool>(c => c.bFPChanged);
            internal bool bFPChanged
            {
                get { return ReadProperty(bFPChangedProperty); }
                set { LoadProperty(bFPChangedProperty, value); }
            }

            /// <summary>
            /// Leaves all three ids as empty Guids and bFPChanged as false.
            /// </summary>
            internal CriteriaInsertTmpfixedFeeWorksheet() { }
            internal CriteriaInsertTmpfixedFeeWorksheet(Guid opportunityId, Guid fpBillingOfficeId, Guid resourceId, bool bFPChanged)
            {

                // The assignments go through LoadProperty, so no rules run while the criteria are
                // built.
                this.OpportunityId = opportunityId;
                this.FPBillingOfficeId = fpBillingOfficeId;
                this.ResourceId = resourceId;
                this.bFPChanged = bFPChanged;

            }
        }

        #endregion
    }
}
