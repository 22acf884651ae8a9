/*
 * Holds per-service fiscal-period worksheet rows for an opportunity as a CSLA business list of
 * WrkServiceFiscalPeriodEntity children. Three static entry points each hand one of three nested
 * criteria objects to the CSLA data portal, which routes it to the matching DataPortal_Create or
 * DataPortal_Fetch overload. The create path runs Opp_InsertTmpServices and returns no rows. The
 * two criteria fetches run a stored procedure, build each item with
 * WrkServiceFiscalPeriodEntity.GetItem, and stamp the opportunity and billing office ids from the
 * criteria onto it. A reader-based GetList instead fills the list as a child from a reader the
 * caller already holds, without that stamping.
 */
#pragma warning disable 1591
#pragma warning disable 0168
#pragma warning disable 0219
#pragma warning disable 1587

using System;
using System.Data;
using System.Data.SqlClient;
using System.Data.Common;
using System.Linq;
using System.Linq.Expressions;

using Csla;
using Csla.Core;
using Csla.Rules;
using Albezo.CommonServices;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;

namespace Albezo.BusinessServices.Opportunity
{
    /// <summary>
    /// Serializable because the CSLA data portal may move the list and its items between client and
    /// server by serialization.
    /// </summary>
    [System.Serializable]
    public class WrkServiceFiscalPeriodEntityList : CPBusinessListBase<WrkServiceFiscalPeriodEntityList, WrkServiceFiscalPeriodEntity>
    {
        #region Factory Methods
        /// <summary>
        /// Creates one child through the data portal, adds it to this list and returns it, so the
        /// caller gets an item that is already part of the list.
        /// </summary>
        public WrkServiceFiscalPeriodEntity NewItem()
        {
            // The criteria passes the list's Parent cast to OpportunityEntity. A parent of any
            // other type makes the cast throw InvalidCastException before any item is created. A
            // null parent is passed on as null.
            WrkServiceFiscalPeriodEntity item = DataPortal.CreateChild<WrkServiceFiscalPeriodEntity>(new SingleCriteria<WrkServiceFiscalPeriodEntity, OpportunityEntity>((OpportunityEntity)Parent));
            // Adding the item attaches it to this list, so the new item is tracked with the list's
            // other children.
            Add(item);
            return item;
        }

        /// <summary>
        /// Public parameterless constructor, which the data portal uses when it builds a list for a
        /// create or fetch call.
        /// </summary>
        public WrkServiceFiscalPeriodEntityList() { }

        /// <summary>
        /// Builds an empty list with a plain constructor call, so no data portal method and no
        /// stored procedure run.
        /// </summary>
        internal static WrkServiceFiscalPeriodEntityList NewList() { return new WrkServiceFiscalPeriodEntityList(); }
        #endregion

        /// <summary>
        /// Scans the items in list order and returns the first one whose OpportunityServiceId
        /// equals id. It returns null when none match, including on an empty list. If several items
        /// share the id, only the first is returned.
        /// </summary>
        public WrkServiceFiscalPeriodEntity FindWrkServiceFiscalPeriod(Guid id)
        {
            return this.Where(s => s.OpportunityServiceId == id).FirstOrDefault();
        }

        #region Data Access

        #region Criteria
        /// <summary>
        /// Carries the five arguments of InsertTmpServicesForGrid through the data portal to the
        /// DataPortal_Create overload that takes this type.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaInsertTmpServiceWorksheet : CPCriteriaBase<CriteriaInsertTmpServiceWorksheet>
        {
            /// <summary>
            /// Each field is a registered CSLA property, so it travels with the criteria when the
            /// data portal serializes it. The internal accessors use ReadProperty and LoadProperty,
            /// which skip the authorization and rule checks of the public property methods.
            /// </summary>
            public static readonly PropertyInfo<System.Guid> OpportunityIdProperty = RegisterProperty<System.Guid>(c => c.OpportunityId);
            internal System.Guid OpportunityId
            {
                get { return ReadProperty<System.Guid>(OpportunityIdProperty); }
                set { LoadProperty<System.Guid>(OpportunityIdProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid> FPBillingOfficeIdProperty = RegisterProperty<System.Guid>(c => c.FPBillingOfficeId);
            internal System.Guid FPBillingOfficeId
            {
                get { return ReadProperty<System.Guid>(FPBillingOfficeIdProperty); }
                set { LoadProperty<System.Guid>(FPBillingOfficeIdProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid> ResourceIdProperty = RegisterProperty<System.Guid>(c => c.ResourceId);
            internal System.Guid ResourceId
            {
                get { return ReadProperty<System.Guid>(ResourceIdProperty); }
                set { LoadProperty<System.Guid>(ResourceIdProperty, value); }
            }

            public static readonly PropertyInfo<bool> bFPChangedProperty = RegisterProperty<bool>(c => c.bFPChanged);
            internal bool bFPChanged
            {
                get { return ReadProperty<bool>(bFPChangedProperty); }
                set { LoadProperty<bool>(bFPChangedProperty, value); }
            }

            public static readonly PropertyInfo<string> BillingTypeProperty = RegisterProperty<string>(c => c.BillingType);
            internal string BillingType
            {
                get { return ReadProperty<string>(BillingTypeProperty); }
                set { LoadProperty<string>(BillingTypeProperty, value); }
            }


            /// <summary>
            /// Leaves every field unset, so the Guid and bool fields keep their type defaults until
            /// assigned.
            /// </summary>
            internal CriteriaInsertTmpServiceWorksheet()
            {
            }

            /// <summary>
            /// Copies each argument into the property of the same meaning; DataPortal_Create reads
            /// them back when it adds the command parameters.
            /// </summary>
            internal CriteriaInsertTmpServiceWorksheet(System.Guid opportunityId, System.Guid fpBillingOfficeId, System.Guid resourceId, bool bFPChanged, string billingType)
            {
                this.OpportunityId = opportunityId;
                this.FPBillingOfficeId = fpBillingOfficeId;
                this.ResourceId = resourceId;
                this.bFPChanged = bFPChanged;
                this.BillingType = billingType;
            }
        }

        /// <summary>
        /// Carries the ten arguments of the criteria-based GetList to the DataPortal_Fetch overload
        /// that runs Opp_LoadServiceWorkSheet.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaLoadServiceWorksheet : CPCriteriaBase<CriteriaLoadServiceWorksheet>
        {
            public static readonly PropertyInfo<System.Guid> OpportunityIdProperty = RegisterProperty<System.Guid>(c => c.OpportunityId);
            internal System.Guid OpportunityId
            {
                get { return ReadProperty<System.Guid>(OpportunityIdProperty); }
                set { LoadProperty<System.Guid>(OpportunityIdProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid> FPBillingOfficeIdProperty = RegisterProperty<System.Guid>(c => c.FPBillingOfficeId);
            internal System.Guid FPBillingOfficeId
            {
                get { return ReadProperty<System.Guid>(FPBillingOfficeIdProperty); }
                set { LoadProperty<System.Guid>(FPBillingOfficeIdProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid> ResourceIdProperty = RegisterProperty<System.Guid>(c => c.ResourceId);
            internal System.Guid ResourceId
            {
                get { return ReadProperty<System.Guid>(ResourceIdProperty); }
                set { LoadProperty<System.Guid>(ResourceIdProperty, value); }
            }

            public static readonly PropertyInfo<int> StartPositionProperty = RegisterProperty<int>(c => c.StartPosition);
            internal int StartPosition
            {
                get { return ReadProperty<int>(StartPositionProperty); }
                set { LoadProperty<int>(StartPositionProperty, value); }
            }

            public static readonly PropertyInfo<int> EndPositionProperty = RegisterProperty<int>(c => c.EndPosition);
            internal int EndPosition
            {
                get { return ReadProperty<int>(EndPositionProperty); }
                set { LoadProperty<int>(EndPositionProperty, value); }
            }

            public static readonly PropertyInfo<bool> bOpportunityTotalProperty = RegisterProperty<bool>(c => c.bOpportunityTotal);
            internal bool bOpportunityTotal
            {
                get { return ReadProperty<bool>(bOpportunityTotalProperty); }
                set { LoadProperty<bool>(bOpportunityTotalProperty, value); }
            }

            public static readonly PropertyInfo<bool> GetFiscalPeriodsProperty = RegisterProperty<bool>(c => c.GetFiscalPeriods);
            internal bool GetFiscalPeriods
            {
                get { return ReadProperty<bool>(GetFiscalPeriodsProperty); }
                set { LoadProperty<bool>(GetFiscalPeriodsProperty, value); }
            }

            public static readonly PropertyInfo<string> OpportunityBillingTypeProperty = RegisterProperty<string>(c => c.OpportunityBillingType);
            internal string OpportunityBillingType
            {
                get { return ReadProperty<string>(OpportunityBillingTypeProperty); }
                set { LoadProperty<string>(OpportunityBillingTypeProperty, value); }
            }

            public static readonly PropertyInfo<string> UnitUsedProperty = RegisterProperty<string>(c => c.UnitUsed);
            internal string UnitUsed
            {
                get { return ReadProperty<string>(UnitUsedProperty); }
                set { LoadProperty<string>(UnitUsedProperty, value); }
            }

            /// <summary>
            /// Filled from the optional fromAPI argument of GetList, which is false unless the
            /// caller passes true.
            /// </summary>
            public static readonly PropertyInfo<bool> FromAPIProperty = RegisterProperty<bool>(c => c.FromAPI);
            internal bool FromAPI
            {
                get { return ReadProperty<bool>(FromAPIProperty); }
                set { LoadProperty<bool>(FromAPIProperty, value); }
            }

            internal CriteriaLoadServiceWorksheet()
            {
            }

            /// <summary>
            /// Argument order matches GetList. bGetFiscalPeriods is stored in GetFiscalPeriods and
            /// billingType in OpportunityBillingType.
            /// </summary>
            internal CriteriaLoadServiceWorksheet(System.Guid opportunityId, System.Guid fpBillingOfficeId, System.Guid resourceId, int startPosition, int endPosition, bool bOpportunityTotal, bool bGetFiscalPeriods, string billingType, string unitUsed, bool fromAPI)
            {
                this.OpportunityId = opportunityId;
                this.FPBillingOfficeId = fpBillingOfficeId;
                this.ResourceId = resourceId;
                this.StartPosition = startPosition;
                this.EndPosition = endPosition;
                this.bOpportunityTotal = bOpportunityTotal;
                this.GetFiscalPeriods = bGetFiscalPeriods;
                this.OpportunityBillingType = billingType;
                this.UnitUsed = unitUsed;
                this.FromAPI = fromAPI;
            }
        }
        /// <summary>
        /// Carries the fifteen arguments of GetUpdatedFPOnConversionToDayChange to the
        /// DataPortal_Fetch overload that runs OPP_UpdateFPOnConversionToDayChange.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetFiscalPeriodsOnConversionToDayChange : CPCriteriaBase<CriteriaGetFiscalPeriodsOnConversionToDayChange>
        {
            public static readonly PropertyInfo<System.Guid> OpportunityIdProperty = RegisterProperty<System.Guid>(c => c.OpportunityId);
            internal System.Guid OpportunityId
            {
                get { return ReadProperty<System.Guid>(OpportunityIdProperty); }
                set { LoadProperty<System.Guid>(OpportunityIdProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid> FPBillingOfficeIdProperty = RegisterProperty<System.Guid>(c => c.FPBillingOfficeId);
            internal System.Guid FPBillingOfficeId
            {
                get { return ReadProperty<System.Guid>(FPBillingOfficeIdProperty); }
                set { LoadProperty<System.Guid>(FPBillingOfficeIdProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid> OpportunityServiceIdProperty = RegisterProperty<System.Guid>(c => c.OpportunityServiceId);
            internal System.Guid OpportunityServiceId
            {
                get { return ReadProperty<System.Guid>(OpportunityServiceIdProperty); }
                set { LoadProperty<System.Guid>(OpportunityServiceIdProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid> ResourceIdProperty = RegisterProperty<System.Guid>(c => c.ResourceId);
            internal System.Guid ResourceId
            {
                get { return ReadProperty<System.Guid>(ResourceIdProperty); }
                set { LoadProperty<System.Guid>(ResourceIdProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid> StaffingWorkGroupIdProperty = RegisterProperty<System.Guid>(c => c.StaffingWorkGroupId);
            internal System.Guid StaffingWorkGroupId
            {
                get { return ReadProperty<System.Guid>(StaffingWorkGroupIdProperty); }
                set { LoadProperty<System.Guid>(StaffingWorkGroupIdProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid> ModifiedFiscalPeriodIdProperty = RegisterProperty<System.Guid>(c => c.ModifiedFiscalPeriodId);
            internal System.Guid ModifiedFiscalPeriodId
            {
                get { return ReadProperty<System.Guid>(ModifiedFiscalPeriodIdProperty); }
                set { LoadProperty<System.Guid>(ModifiedFiscalPeriodIdProperty, value); }
            }

            /// <summary>
            /// The three new values and ConversionToDay are passed as DbType.Decimal parameters
            /// without rounding or checks in this class.
            /// </summary>
            public static readonly PropertyInfo<decimal> NewEstimatedTimeDisplayProperty = RegisterProperty<decimal>(c => c.NewEstimatedTimeDisplay);
            internal decimal NewEstimatedTimeDisplay
            {
                get { return ReadProperty<decimal>(NewEstimatedTimeDisplayProperty); }
                set { LoadProperty<decimal>(NewEstimatedTimeDisplayProperty, value); }
            }

            public static readonly PropertyInfo<decimal> NewBillingAmountProperty = RegisterProperty<decimal>(c => c.NewBillingAmount);
            internal decimal NewBillingAmount
            {
                get { return ReadProperty<decimal>(NewBillingAmountProperty); }
                set { LoadProperty<decimal>(NewBillingAmountProperty, value); }
            }

            public static readonly PropertyInfo<decimal> NewCostAmountProperty = RegisterProperty<decimal>(c => c.NewCostAmount);
            internal decimal NewCostAmount
            {
                get { return ReadProperty<decimal>(NewCostAmountProperty); }
                set { LoadProperty<decimal>(NewCostAmountProperty, value); }
            }

            public static readonly PropertyInfo<decimal> ConversionToDayProperty = RegisterProperty<decimal>(c => c.ConversionToDay);
            internal decimal ConversionToDay
            {
                get { return ReadProperty<decimal>(ConversionToDayProperty); }
                set { LoadProperty<decimal>(ConversionToDayProperty, value); }
            }

            /// <summary>
            /// Start and end are CSLA SmartDate values and are added as DbType.DateTime parameters.
            /// </summary>
            public static readonly PropertyInfo<SmartDate> StartDateProperty = RegisterProperty<SmartDate>(c => c.StartDate);
            internal SmartDate StartDate
            {
                get { return ReadProperty<SmartDate>(StartDateProperty); }
                set { LoadProperty<SmartDate>(StartDateProperty, value); }
            }

            public static readonly PropertyInfo<SmartDate> EndDateProperty = RegisterProperty<SmartDate>(c => c.EndDate);
            internal SmartDate EndDate
            {
                get { return ReadProperty<SmartDate>(EndDateProperty); }
                set { LoadProperty<SmartDate>(EndDateProperty, value); }
            }
            public static readonly PropertyInfo<string> BillingTypeProperty = RegisterProperty<string>(c => c.BillingType);
            internal string BillingType
            {
                get { return ReadProperty<string>(BillingTypeProperty); }
                set { LoadProperty<string>(BillingTypeProperty, value); }
            }

            public static readonly PropertyInfo<string> UnitUsedProperty = RegisterProperty<string>(c => c.UnitUsed);
            internal string UnitUsed
            {
                get { return ReadProperty<string>(UnitUsedProperty); }
                set { LoadProperty<string>(UnitUsedProperty, value); }
            }

            public static readonly PropertyInfo<string> UserActionProperty = RegisterProperty<string>(c => c.UserAction);
            internal string UserAction
            {
                get { return ReadProperty<string>(UserActionProperty); }
                set { LoadProperty<string>(UserActionProperty, value); }
            }

            /// <summary>
            /// This criteria has only this constructor. Each argument lands in the property of the
            /// same name, with staffingWorkGroupId going to StaffingWorkGroupId.
            /// </summary>
            internal CriteriaGetFiscalPeriodsOnConversionToDayChange(Guid opportunityId, Guid fpBillingOfficeId, Guid opportunityServiceId, Guid resourceId, Guid staffingWorkGroupId, Guid modifiedFiscalPeriodId, decimal newEstimatedTimeDisplay, decimal newBillingAmount, decimal newCostAmount, decimal conversionToDay, SmartDate startDate, SmartDate endDate, string billingType, string unitUsed, string userAction)
            {
                this.OpportunityId = opportunityId;
                this.FPBillingOfficeId = fpBillingOfficeId;
                this.OpportunityServiceId = opportunityServiceId;
                this.ResourceId = resourceId;
                this.StaffingWorkGroupId = staffingWorkGroupId;
                this.ModifiedFiscalPeriodId = modifiedFiscalPeriodId;
                this.NewEstimatedTimeDisplay = newEstimatedTimeDisplay;
                this.NewBillingAmount = newBillingAmount;
                this.NewCostAmount = newCostAmount;
                this.ConversionToDay = conversionToDay;
                this.StartDate = startDate;
                this.EndDate = endDate;
                this.BillingType = billingType;
                this.UnitUsed = unitUsed;
                this.UserAction = userAction;
            }
        }

        #endregion

        #region Create

        /// <summary>
        /// Runs the insert stored procedure through DataPortal.Create purely for its database
        /// effect. The list the portal creates is discarded, so callers get nothing back and learn
        /// of failure only through an exception.
        /// </summary>
        public static void InsertTmpServicesForGrid(System.Guid opportunityId, System.Guid fpBillingOfficeId, System.Guid resourceId, bool bFPChanged, string billingType)
        {
            DataPortal.Create<WrkServiceFiscalPeriodEntityList>(new CriteriaInsertTmpServiceWorksheet(opportunityId, fpBillingOfficeId, resourceId, bFPChanged, billingType));
        }

        /// <summary>
        /// Called by the data portal for CriteriaInsertTmpServiceWorksheet. It runs
        /// Opp_InsertTmpServices with the five criteria values and adds no items to the list.
        /// </summary>
        protected void DataPortal_Create(CriteriaInsertTmpServiceWorksheet criteria)
        {
            SqlDatabase cpDB = CPUtilities.CreateDatabase();
            // The connection is created and opened explicitly and attached to the command, because
            // the command is run with ExecuteNonQuery directly rather than through the database
            // object. Both using blocks dispose the command and connection even when the call
            // throws.
            using (SqlConnection connection = (SqlConnection)cpDB.CreateConnection())
            {
                connection.Open();
                using (DbCommand command = CPUtilities.GetStoredProcCommand(cpDB, "Opp_InsertTmpServices"))
                {
                    command.Connection = connection;
                    cpDB.AddInParameter(command, "@OpportunityId", DbType.Guid, criteria.OpportunityId);
                    cpDB.AddInParameter(command, "@FPBillingOfficeId", DbType.Guid, criteria.FPBillingOfficeId);
                    cpDB.AddInParameter(command, "@ResourceId", DbType.Guid, criteria.ResourceId);
                    cpDB.AddInParameter(command, "@PeriodsChanged", DbType.Boolean, criteria.bFPChanged);
                    cpDB.AddInParameter(command, "@BillingType", DbType.String, criteria.BillingType);

                    // The affected-row count is not used; a database error surfaces as an
                    // exception from this call.
                    command.ExecuteNonQuery();
                }
            }
        }
        #endregion

        #region Fetch

        /// <summary>
        /// Loads the list as a child of an object being fetched, using a reader the caller owns and
        /// positions. The caller keeps the job of disposing the reader.
        /// </summary>
        internal static WrkServiceFiscalPeriodEntityList GetList(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<WrkServiceFiscalPeriodEntityList>(reader);
        }

        /// <summary>
        /// Root fetch: the data portal builds a new list and routes the criteria to the
        /// Opp_LoadServiceWorkSheet overload of DataPortal_Fetch.
        /// </summary>
        public static WrkServiceFiscalPeriodEntityList GetList(System.Guid Opportunityid, System.Guid fpBillingOfficeId, System.Guid resourceId, int startPosition, int endPosition, bool bOpportunityTotal, bool bGetFiscalPeriods, string billingType, string unitUsed, bool fromAPI = false)
        {
            return DataPortal.Fetch<WrkServiceFiscalPeriodEntityList>(new CriteriaLoadServiceWorksheet(Opportunityid, fpBillingOfficeId, resourceId, startPosition, endPosition, bOpportunityTotal, bGetFiscalPeriods, billingType, unitUsed, fromAPI));
        }
        /// <summary>
        /// Despite the fetch call, the procedure it runs takes new time, billing and cost values
        /// for a modified fiscal period. The list returned holds whatever rows that procedure
        /// returns.
        /// </summary>
        public static WrkServiceFiscalPeriodEntityList GetUpdatedFPOnConversionToDayChange(System.Guid opportunityId, System.Guid fpBillingOfficeId, System.Guid opportunityServiceId, System.Guid resourceId, System.Guid staffingWorkgroupId, System.Guid modifiedFiscalPeriodId, decimal newEstimatedTimeDisplay, decimal newBillingAmount, decimal newCostAmount, decimal conversionToDay, SmartDate startDate, SmartDate endDate, string billingType, string unitUsed, string userAction)
        {
            return DataPortal.Fetch<WrkServiceFiscalPeriodEntityList>(new CriteriaGetFiscalPeriodsOnConversionToDayChange(opportunityId, fpBillingOfficeId, opportunityServiceId, resourceId, staffingWorkgroupId, modifiedFiscalPeriodId, newEstimatedTimeDisplay, newBillingAmount, newCostAmount, conversionToDay, startDate, endDate, billingType, unitUsed, userAction));
        }
        /// <summary>
        /// Reads from the reader's current position to its end and adds one item per row. Unlike
        /// the criteria fetches, it keeps the ids GetItem read and stamps no opportunity or billing
        /// office id.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // List-changed notifications are off while rows are added, so bound controls get no
            // event per row. They are turned back on once every row is read.
            this.RaiseListChangedEvents = false;
            while (reader.Read())
                Add(WrkServiceFiscalPeriodEntity.GetItem(reader));
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Called by the data portal for CriteriaLoadServiceWorksheet; it runs
        /// Opp_LoadServiceWorkSheet and turns every returned row into an item.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaLoadServiceWorksheet criteria)
        {
            SqlDatabase cpDB = CPUtilities.CreateDatabase();
            // No connection is opened here: the command runs through the database object's
            // ExecuteReader, which supplies the connection for the reader's lifetime.
            using (DbCommand command = CPUtilities.GetStoredProcCommand(cpDB, "Opp_LoadServiceWorkSheet"))
            {
                cpDB.AddInParameter(command, "@OpportunityId", DbType.Guid, criteria.OpportunityId);
                cpDB.AddInParameter(command, "@FPBillingOfficeId", DbType.Guid, criteria.FPBillingOfficeId);
                cpDB.AddInParameter(command, "@ResourceId", DbType.Guid, criteria.ResourceId);
                cpDB.AddInParameter(command, "@StartPosition", DbType.Int32, criteria.StartPosition);
                cpDB.AddInParameter(command, "@EndPosition", DbType.Int32, criteria.EndPosition);
                cpDB.AddInParameter(command, "@bOpportunityTotal", DbType.Boolean, criteria.bOpportunityTotal);
                cpDB.AddInParameter(command, "@bGetFiscalPeriods", DbType.Boolean, criteria.GetFiscalPeriods);
                cpDB.AddInParameter(command, "@BillingType", DbType.String, criteria.OpportunityBillingType);
                cpDB.AddInParameter(command, "@UnitUsed", DbType.String, criteria.UnitUsed);
                cpDB.AddInParameter(command, "@FromAPI", DbType.Boolean, criteria.FromAPI);
                // Wrapping the reader in a using block closes it after the last row or on an
                // exception.
                using (CPSafeDataReader reader = new CPSafeDataReader(cpDB.ExecuteReader(command)))
                {
                    this.RaiseListChangedEvents = false;
                    while (reader.Read())
                    {
                        var item = WrkServiceFiscalPeriodEntity.GetItem(reader);
                        // Each item's OpportunityId and FPBillingOfficeId are overwritten with the
                        // criteria values, so every item carries the ids the list was requested
                        // with, whatever GetItem read.
                        item.OpportunityId = criteria.OpportunityId;
                        item.FPBillingOfficeId = criteria.FPBillingOfficeId;
                        Add(item);
                    }
                    this.RaiseListChangedEvents = true;
                }
            }
        }
        /// <summary>
        /// Called by the data portal for CriteriaGetFiscalPeriodsOnConversionToDayChange. It sends
        /// the current user and all fifteen criteria values to OPP_UpdateFPOnConversionToDayChange
        /// and loads its result rows.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetFiscalPeriodsOnConversionToDayChange criteria)
        {
            SqlDatabase cpDB = CPUtilities.CreateDatabase();
            using (DbCommand command = CPUtilities.GetStoredProcCommand(cpDB, "OPP_UpdateFPOnConversionToDayChange"))
            {
                // The user id comes from the CSLA global context entry LoggedInUser, converted
                // with ToString and parsed as a Guid. A missing entry makes ToString throw
                // NullReferenceException, and text not in Guid form makes the constructor throw
                // FormatException, both before the procedure runs.
                cpDB.AddInParameter(command, "@UserId", DbType.Guid, new System.Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                cpDB.AddInParameter(command, "@OpportunityId", DbType.Guid, criteria.OpportunityId);
                cpDB.AddInParameter(command, "@FPBillingOfficeId", DbType.Guid, criteria.FPBillingOfficeId);
                cpDB.AddInParameter(command, "@OpportunityServiceId", DbType.Guid, criteria.OpportunityServiceId);
                cpDB.AddInParameter(command, "@ResourceId", DbType.Guid, criteria.ResourceId);
                cpDB.AddInParameter(command, "@StaffingWorkGroupId", DbType.Guid, criteria.StaffingWorkGroupId);
                cpDB.AddInParameter(command, "@ModifiedFiscalPeriodId", DbType.Guid, criteria.ModifiedFiscalPeriodId);
                cpDB.AddInParameter(command, "@NewEstimatedTimeDisplay", DbType.Decimal, criteria.NewEstimatedTimeDisplay);
                cpDB.AddInParameter(command, "@NewBillingAmount", DbType.Decimal, criteria.NewBillingAmount);
                cpDB.AddInParameter(command, "@NewCostAmount", DbType.Decimal, criteria.NewCostAmount);
                cpDB.AddInParameter(command, "@ConversionToDay", DbType.Decimal, criteria.ConversionToDay);
                cpDB.AddInParameter(command, "@StartDate", DbType.DateTime, criteria.StartDate);
                cpDB.AddInParameter(command, "@EndDate", DbType.DateTime, criteria.EndDate);
                cpDB.AddInParameter(command, "@BillingType", DbType.String, criteria.BillingType);
                cpDB.AddInParameter(command, "@UnitUsed", DbType.String, criteria.UnitUsed);
                cpDB.AddInParameter(command, "@UserAction", DbType.String, criteria.UserAction);
                using (CPSafeDataReader reader = new CPSafeDataReader(cpDB.ExecuteReader(command)))
                {
                    this.RaiseListChangedEvents = false;
                    while (reader.Read())
                    {
                        // Rows are read and stamped exactly as in the worksheet fetch, so the
                        // criteria's opportunity and billing office ids replace those read by
                        // GetItem.
                        var item = WrkServiceFiscalPeriodEntity.GetItem(reader);
                        item.OpportunityId = criteria.OpportunityId;
                        item.FPBillingOfficeId = criteria.FPBillingOfficeId;
                        Add(item);
                    }
                    // Notifications come back on only after the last row, so bound views see the
                    // finished list rather than a partial one.
                    this.RaiseListChangedEvents = true;
                }
            }
        }
        #endregion

        #endregion
    }
}
#pragma warning restore 1591
#pragma warning restore 0168
#pragma warning restore 0219
#pragma warning restore 1587
