/*
 * Carries one fixed-fee row tied to a fiscal period and moves fixed-fee worksheet data between the
 * database and a temporary work area through stored procedures. Each public static entry point
 * builds its own criteria object and calls DataPortal.Create. CSLA then picks the
 * DataPortal_Create overload whose parameter type matches, and that overload runs one procedure
 * inside its own transaction and returns nothing useful. Rows read elsewhere become instances
 * through GetItem and Child_Fetch, which load columns and then run the amount and date rules. Save
 * sends a dirty object through DataPortal_Update, which runs the same worksheet-save procedure as
 * UpdateTmpFixedFeeFromGrid, using the object's OpportunityId, FPBillingOfficeId, ResourceId and
 * sXML.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Text;

using Csla;
using Csla.Data;
using Csla.Rules;
using Csla.Rules.CommonRules;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.Enumerations;

namespace Albezo.BusinessServices.Opportunity
{
    /// <summary>
    /// Editable
    /// Inherits from CPBusinessBase
    /// </summary>
    [Serializable()]
    public class WrkFFFiscalPeriodsEntity : CPBusinessBase<WrkFFFiscalPeriodsEntity>
    {
        #region " Properties "
        //-- To add a new property
        public readonly static PropertyInfo<System.Guid> ResourceIdProperty = RegisterProperty<System.Guid>(c => c.ResourceId);
        public System.Guid ResourceId
        {
            get { return GetProperty(ResourceIdProperty); }
            set { SetProperty(ResourceIdProperty, value); }
        }

        public readonly static PropertyInfo<System.Guid> FPBillingOfficeIdProperty = RegisterProperty<System.Guid>(c => c.FPBillingOfficeId);
        public System.Guid FPBillingOfficeId
        {
            get { return GetProperty(FPBillingOfficeIdProperty); }
            set { SetProperty(FPBillingOfficeIdProperty, value); }
        }

        /// <summary>
        /// XML text passed as a string parameter to the save procedure in DataPortal_Update. Fetch
        /// does not load it, so on a fetched object it keeps its default until set.
        /// </summary>
        public readonly static PropertyInfo<System.String> sXMLProperty = RegisterProperty<System.String>(c => c.sXML);
        public System.String sXML
        {
            get { return GetProperty(sXMLProperty); }
            set { SetProperty(sXMLProperty, value); }
        }


        //-- To add a new primary key property
        public readonly static PropertyInfo<System.Guid> OpportunityFixedFeeIdProperty = RegisterProperty<System.Guid>(p => p.OpportunityFixedFeeId);
        /// <summary>
        /// Key of the fixed-fee row, filled from the OpportunityFixedFeeId column in Fetch.
        /// </summary>
        public System.Guid OpportunityFixedFeeId
        {
            get { return GetProperty(OpportunityFixedFeeIdProperty); }
            set { SetProperty(OpportunityFixedFeeIdProperty, value); }
        }

        public readonly static PropertyInfo<System.Int32> TypeProperty = RegisterProperty<System.Int32>(c => c.Type);
        public System.Int32 Type
        {
            get { return GetProperty(TypeProperty); }
            set { SetProperty(TypeProperty, value); }
        }

        public readonly static PropertyInfo<System.String> DescriptionProperty = RegisterProperty<System.String>(c => c.Description);
        public System.String Description
        {
            get { return GetProperty(DescriptionProperty); }
            set { SetProperty(DescriptionProperty, value); }
        }

        public readonly static PropertyInfo<SmartDate> FixedFeeDateProperty = RegisterProperty<SmartDate>(c => c.FixedFeeDate);
        public SmartDate FixedFeeDate
        {
            get { return GetProperty(FixedFeeDateProperty); }
            set { SetProperty(FixedFeeDateProperty, value); }
        }

        public readonly static PropertyInfo<Boolean> CapitalProperty = RegisterProperty<Boolean>(c => c.Capital);
        public Boolean Capital
        {
            get { return GetProperty(CapitalProperty); }
            set { SetProperty(CapitalProperty, value); }
        }

        public readonly static PropertyInfo<Boolean> ManualRecordProperty = RegisterProperty<Boolean>(c => c.ManualRecord);
        public Boolean ManualRecord
        {
            get { return GetProperty(ManualRecordProperty); }
            set { SetProperty(ManualRecordProperty, value); }
        }

        public readonly static PropertyInfo<System.String> CommentsProperty = RegisterProperty<System.String>(c => c.Comments);
        public System.String Comments
        {
            get { return GetProperty(CommentsProperty); }
            set { SetProperty(CommentsProperty, value); }
        }

        /// <summary>
        /// RowPos and RowsCount are loaded straight from reader columns and are not read anywhere
        /// else in this class.
        /// </summary>
        public readonly static PropertyInfo<System.Int32> RowPosProperty = RegisterProperty<System.Int32>(c => c.RowPos);
        public System.Int32 RowPos
        {
            get { return GetProperty(RowPosProperty); }
            set { SetProperty(RowPosProperty, value); }
        }
        public readonly static PropertyInfo<System.Int32> RowsCountProperty = RegisterProperty<System.Int32>(c => c.RowsCount);
        public System.Int32 RowsCount
        {
            get { return GetProperty(RowsCountProperty); }
            set { SetProperty(RowsCountProperty, value); }
        }
        /// <summary>
        /// MinSDate and MinEDate form the first window that FixedFeeDateRangeRule accepts for
        /// FixedFeeDate, with both ends inclusive.
        /// </summary>
        public readonly static PropertyInfo<SmartDate> MinSDateProperty = RegisterProperty<SmartDate>(c => c.MinSDate);
        public SmartDate MinSDate
        {
            get { return GetProperty(MinSDateProperty); }
            set { SetProperty(MinSDateProperty, value); }
        }

        public readonly static PropertyInfo<SmartDate> MinEDateProperty = RegisterProperty<SmartDate>(c => c.MinEDate);
        public SmartDate MinEDate
        {
            get { return GetProperty(MinEDateProperty); }
            set { SetProperty(MinEDateProperty, value); }
        }


        public readonly static PropertyInfo<System.Boolean> IsLinkedToFundingSourceProperty = RegisterProperty<System.Boolean>(c => c.IsLinkedToFundingSource);
        public System.Boolean IsLinkedToFundingSource
        {
            get { return GetProperty(IsLinkedToFundingSourceProperty); }
            set { SetProperty(IsLinkedToFundingSourceProperty, value); }
        }

        public readonly static PropertyInfo<System.Guid> FiscalPeriodIdProperty = RegisterProperty<System.Guid>(c => c.FiscalPeriodId);
        public System.Guid FiscalPeriodId
        {
            get { return GetProperty(FiscalPeriodIdProperty); }
            set { SetProperty(FiscalPeriodIdProperty, value); }
        }

        /// <summary>
        /// FPStartDate and FPEndDate form the second window accepted by FixedFeeDateRangeRule,
        /// checked only when the date falls outside the MinSDate to MinEDate window.
        /// </summary>
        public readonly static PropertyInfo<SmartDate> FPStartDateProperty = RegisterProperty<SmartDate>(c => c.FPStartDate);
        public SmartDate FPStartDate
        {
            get { return GetProperty(FPStartDateProperty); }
            set { SetProperty(FPStartDateProperty, value); }
        }

        public readonly static PropertyInfo<SmartDate> FPEndDateProperty = RegisterProperty<SmartDate>(c => c.FPEndDate);
        public SmartDate FPEndDate
        {
            get { return GetProperty(FPEndDateProperty); }
            set { SetProperty(FPEndDateProperty, value); }
        }

        public readonly static PropertyInfo<System.Guid> FiscalYearIdProperty = RegisterProperty<System.Guid>(c => c.FiscalYearId);
        public System.Guid FiscalYearId
        {
            get { return GetProperty(FiscalYearIdProperty); }
            set { SetProperty(FiscalYearIdProperty, value); }
        }

        public readonly static PropertyInfo<System.Guid> OpportunityIdProperty = RegisterProperty<System.Guid>(c => c.OpportunityId);
        public System.Guid OpportunityId
        {
            get { return GetProperty(OpportunityIdProperty); }
            set { SetProperty(OpportunityIdProperty, value); }
        }

        /// <summary>
        /// Bound by the minimum and maximum rules added in AddRules, with decimal.Zero as the lower
        /// limit and 99999999999999.99 as the upper.
        /// </summary>
        public readonly static PropertyInfo<decimal> AmountProperty = RegisterProperty<decimal>(c => c.Amount);
        public decimal Amount
        {
            get { return GetProperty(AmountProperty); }
            set { SetProperty(AmountProperty, value); }
        }

        public readonly static PropertyInfo<decimal> ReAmountProperty = RegisterProperty<decimal>(c => c.ReAmount);
        public decimal ReAmount
        {
            get { return GetProperty(ReAmountProperty); }
            set { SetProperty(ReAmountProperty, value); }
        }
        public readonly static PropertyInfo<decimal> TotalAmountProperty = RegisterProperty<decimal>(c => c.TotalAmount);
        public decimal TotalAmount
        {
            get { return GetProperty(TotalAmountProperty); }
            set { SetProperty(TotalAmountProperty, value); }
        }

        public readonly static PropertyInfo<bool> FPChangedProperty = RegisterProperty<bool>(p => p.FPChanged);
        public bool FPChanged
        {
            get { return GetProperty(FPChangedProperty); }
            set { SetProperty(FPChangedProperty, value); }
        }

        #endregion


        #region " Business Methods "

        #endregion

        #region " Validation Rules "

        /// <summary>
        /// CSLA calls this when it sets up the rules for this type. It loads captions and metadata
        /// once through a loader command and hands both to AddRules.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();
            PageContentNameValueList pc;
            MetaDataEntityList metaData;
            // The field id list comes from the fixed-fee client control, so captions and metadata
            // match what that screen shows. The command returns both the page content and the
            // metadata in one object.
            BusinessRulesLoaderCommand brlc = BusinessRulesLoaderCommand.Execute(Albezo.Client.CP.Controls.Opportunities.WFOpportunityFixedFees.PageContentFieldIdList, string.Empty);
            pc = brlc.PageContent;
            metaData = brlc.MetaData;
            AddRules(pc,metaData);
        }

        /// <summary>
        /// Each part is skipped when its input is null. A null metadata list adds no length rules,
        /// and a null page content list adds neither the amount rules nor the date rule.
        /// </summary>
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            //Setup generic meta data field length bound validation rules
            if (metaData != null)
            {
                metaData.AddMetaDataRules(BusinessRules, FieldManager);
            }

            if (pc != null)
            {
                // The same caption lookup feeds all three rules, so a missing caption affects
                // every message that uses it.
                BusinessRules.AddRule(new MinValueRule <decimal>(AmountProperty, pc.GetPageContentValue("203045"), "90782",decimal.Zero));
                BusinessRules.AddRule(new MaxValueRule<decimal>(AmountProperty, pc.GetPageContentValue("203045"),"97405",99999999999999.99m,String.Empty,-9));
                BusinessRules.AddRule(new FixedFeeDateRangeRule(FixedFeeDateProperty, pc.GetPageContentValue("203045")));
            }
        }


        /// <summary>
        /// Custom rule required many events handler writing so it was moved here.
        /// Custom Fixed Fee date rule - must be between the fiscal period dates
        /// </summary>
        private class FixedFeeDateRangeRule : CPBusinessRule
        {
            private const string DEFAULT_PAGECONTENTID = "70125";

            public FixedFeeDateRangeRule(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption)
                : this(primaryProperty, "70125", fieldCaption, -9)
            {
            }

            public FixedFeeDateRangeRule(Csla.Core.IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {

            }
            /// <summary>
            /// Inclusive range test that tries two windows in turn. Example: with MinSDate on day 5
            /// and MinEDate on day 10 of a month, a fee date on day 10 passes the first test. A fee
            /// date on day 12 then passes only if it lies between FPStartDate and FPEndDate.
            /// </summary>
            private bool CheckDate(WrkFFFiscalPeriodsEntity obj)
            {
                if (obj.FixedFeeDate >= obj.MinSDate && obj.FixedFeeDate <= obj.MinEDate)
                    return true;
                if (obj.FixedFeeDate >= obj.FPStartDate && obj.FixedFeeDate <= obj.FPEndDate)
                    return true;
                return false;
            }

            /// <summary>
            /// Runs whenever FixedFeeDate is checked, including the CheckRules calls in
            /// Child_Create and Child_Fetch. The target is cast directly, so the rule only works on
            /// this entity type.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                WrkFFFiscalPeriodsEntity fixedFee = (WrkFFFiscalPeriodsEntity)context.Target;
                if (!CheckDate(fixedFee))
                {
                    // The message is looked up by PageContentId at the moment the rule fails, not
                    // when the rule is built. With the two-argument constructor used in AddRules,
                    // that id is "70125".
                    var labels = PageContentNameValueList.GetStrings(new[] { PageContentId });
                    String pageContentMessage = labels.GetPageContentValue(PageContentId);
                    // The error is attached to the primary property, FixedFeeDate, which makes
                    // IsValid false and blocks Save.
                    context.AddErrorResult(PrimaryProperty, pageContentMessage);
                }
            }
        }
        #endregion

        #region " Factory Methods "

        /// <summary>
        /// Create a new WrkFFFiscalPeriodsEntity object.
        /// </summary>
        /// <returns>A reference to the created WrkFFFiscalPeriodsEntity object.</returns>
        public WrkFFFiscalPeriodsEntity()
        {
            // Use factory methods and do not use direct creation.
            DisableIEditableObject = true;
        }
        #region "update from grid"
        /// <summary>
        /// saving data from workbook back to database
        /// </summary>
        /// <param name="opportunityId"></param>
        /// <param name="resourceId"></param> 
        /// <param name="sXML"></param>
        public static void UpdateTmpFixedFeeFromGrid(Guid opportunityId, Guid fpBillingOfficeId, Guid resourceId, string sXML)
        {
            // DataPortal.Create is used only to run the procedure, and the created object is
            // discarded. The criteria type routes the call to the overload that executes
            // Opp_SaveTmpFFWorkSheet.
            DataPortal.Create<WrkFFFiscalPeriodsEntity>(new CriteriaUpdateFromGrid(opportunityId, fpBillingOfficeId, resourceId, sXML));
        }

        /// <summary>
        /// copy data from fixedfee to temp table
        /// </summary>
        /// <param name="reader"></param>
        /// <returns></returns>
        internal static WrkFFFiscalPeriodsEntity GetItem(CPSafeDataReader reader)
        {
            // FetchChild calls Child_Fetch with this reader and reads only its current row. Moving
            // the reader forward is left to the caller.
            return (DataPortal.FetchChild<WrkFFFiscalPeriodsEntity>(reader));
        }

        /// <summary>
        /// inserting all fixed fees to temporary table just before calling xl workbook
        /// </summary>
        /// <param name="opportunityId"></param>
        /// <param name="resourceId"></param>
        /// <param name="fpBillingOfficeId"></param>
        /// <param name="fpChanged"></param>
        public static void InsertTmpFixedFees(Guid opportunityId, Guid fpBillingOfficeId, Guid resourceId, bool fpChanged)
        {
            // The criteria constructor takes resource before billing office, the reverse of this
            // method's parameter order. The arguments are reordered here to match, so keep that in
            // mind when changing either signature.
            DataPortal.Create<WrkFFFiscalPeriodsEntity>(new CriteriaInsertTmpFixedFees(opportunityId, resourceId, fpBillingOfficeId, fpChanged));
        }


        /// <summary>
        /// when state "re-complete" fp cannot be changed.
        /// all fixed fees should have fps as in initial copy
        /// </summary>
        /// <param name="opportunityFixeFeeId"></param>
        /// <param name="sXML"></param>
        public static void OverrideFiscalPeriods(Guid opportunityFixeFeeId, string sXML)
        {
            // Runs Opp_OverrideTmpFFFiscalPeriods for one fixed fee, passing the XML unchanged.
            DataPortal.Create<WrkFFFiscalPeriodsEntity>(new CriteriaOverrideFiscalPeriods(opportunityFixeFeeId,sXML));
        }


        /// <summary>
        /// Initialize lists
        /// </summary>
        protected void InitializeLists()
        {

        }

        #endregion

        #region " Data Access "

        /// <summary>
        /// Called when the Criteria is a SingleCriteria of type OpportunityEntity
        /// </summary>        
        /// <param name="criteria">Contains the definition of the object being created.</param>
        [RunLocal]
        protected void Child_Create(SingleCriteria<WrkFFFiscalPeriodsEntity, OpportunityEntity> criteria)
        {
            // The criteria argument is not read. RunLocal keeps this creation on the calling side
            // instead of going through a remote data portal.
            InitializeIdentityFields();
            InitializeLists();
            // Rules run against the fresh default values, so broken-rule state is known as soon as
            // the object exists.
            BusinessRules.CheckRules();
        }

        #region "create"

        /// <summary>
        /// save data from work book back to database
        /// </summary>
        /// <param name="criteria"></param>
        protected void DataPortal_Create(CriteriaUpdateFromGrid criteria)
        {
            // Every data portal method here follows the same pattern: open a connection, begin a
            // transaction, run one procedure bound to that transaction, then commit.
            SqlDatabase Db = CPUtilities.CreateDatabase();

            using (SqlConnection conn = Db.CreateConnection() as SqlConnection)
            {
                conn.Open();
                DbTransaction ts = conn.BeginTransaction();
                try
                {
                    using (DbCommand cmd = CPUtilities.GetStoredProcCommand(Db, "Opp_SaveTmpFFWorkSheet"))
                    {
                        // SqlClient refuses to run a command on a connection with a pending local
                        // transaction unless the command's Transaction is set, so both assignments
                        // are needed.
                        cmd.Connection = conn;
                        cmd.Transaction = ts;
                        
                        Db.AddInParameter(cmd, "@OpportunityId", DbType.Guid, criteria.OpportunityId);
                        Db.AddInParameter(cmd, "@FPBillingOfficeId", DbType.Guid, criteria.FPBillingOfficeId);
                        Db.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
                        Db.AddInParameter(cmd, "@sXML", DbType.String, criteria.sXML);
                        // The procedure's result is ignored. Success is shown only by the absence
                        // of an exception.
                        cmd.ExecuteNonQuery();
                    }
                    ts.Commit();
                }
                catch (Exception)
                {
                    // Any failure undoes the procedure's work. The bare throw then passes the
                    // original exception on to the caller, keeping its stack trace.
                    ts.Rollback();
                    throw;
                }
                // Reached only on success. On an exception, the using block still disposes the
                // connection.
                conn.Close();
            }
        }
        /// <summary>
        /// copying all fixed fees to temp first table and then from database 
        /// to workbook
        /// </summary>
        /// <param name="criteria"></param>
        protected void DataPortal_Create(CriteriaInsertTmpFixedFees criteria)
        {
            // Copies fixed fees into the temporary table before the workbook is filled.
            // @PeriodsChanged carries the caller's flag to the procedure.
            SqlDatabase Db = CPUtilities.CreateDatabase();
            using (SqlConnection conn = Db.CreateConnection() as SqlConnection)
            {
                conn.Open();
                DbTransaction ts = conn.BeginTransaction();
                try
                {
                    using (DbCommand cmd = CPUtilities.GetStoredProcCommand(Db, "Opp_InsertTmpFixedFees"))
                    {
                        cmd.Connection = conn;
                        cmd.Transaction = ts;
                        Db.AddInParameter(cmd, "@OpportunityId", DbType.Guid, criteria.OpportunityId);
                        // The criteria's UserResourceId is sent as @ResourceId.
                        Db.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.UserResourceId);
                        Db.AddInParameter(cmd, "@FPBillingOfficeId", DbType.Guid, criteria.FPBillingOfficeId);
                        Db.AddInParameter(cmd, "@PeriodsChanged", DbType.Boolean, criteria.FPChanged);

                        cmd.ExecuteNonQuery();
                    }
                    ts.Commit();
                }
                catch (Exception)
                {
                    ts.Rollback();
                    throw;
                }
                conn.Close();
            }
        }
        /// <summary>
        /// sending xml with all fixed fees to overide periods if there are any changes
        /// </summary>
        /// <param name="criteria"></param>
        protected void DataPortal_Create(CriteriaOverrideFiscalPeriods criteria)
        {
            // Sends the XML for a single fixed fee so the procedure can override its fiscal
            // periods in the temporary data. It uses the same transaction and rollback pattern as
            // the other creates.
            SqlDatabase Db = CPUtilities.CreateDatabase();
            using (SqlConnection conn = Db.CreateConnection() as SqlConnection)
            {
                conn.Open();
                DbTransaction ts = conn.BeginTransaction();
                try
                {
                    using (DbCommand cmd = CPUtilities.GetStoredProcCommand(Db, "Opp_OverrideTmpFFFiscalPeriods"))
                    {
                        cmd.Connection = conn;
                        cmd.Transaction = ts;
                        Db.AddInParameter(cmd, "@OpportunityFixedFeeId", DbType.Guid, criteria.OpportunityFixedFeeId);
                        Db.AddInParameter(cmd, "@sXML", DbType.String, criteria.sXML);
                        cmd.ExecuteNonQuery();
                    }
                    ts.Commit();
                }
                catch (Exception)
                {
                    ts.Rollback();
                    throw;
                }
                conn.Close();
            }
        }


        #endregion

        #region "Fetch"

        /// <summary>
        /// The order matters. Fields are loaded before CheckRules so that the date rule compares
        /// real dates rather than defaults.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeIdentityFields();
            InitializeLists();
            Fetch(reader);
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// This is here for Update to be work.
        /// In other ways data come from temp table
        /// </summary>
        /// <param name="reader"></param>
        private void Fetch(CPSafeDataReader reader)
        {
            // LoadProperty sets values without marking the object dirty or running rules, so a
            // freshly fetched object is not sent by Save unless it is changed later.
            LoadProperty(OpportunityFixedFeeIdProperty, reader.GetGuid("OpportunityFixedFeeId"));
            LoadProperty(TypeProperty, reader.GetInt32("Type"));
            LoadProperty(AmountProperty, reader.GetDecimal("Amount"));
            LoadProperty(ReAmountProperty, reader.GetDecimal("ReAmount"));
            LoadProperty(TotalAmountProperty, reader.GetDecimal("TotalAmount"));
            LoadProperty(FiscalPeriodIdProperty, reader.GetGuid("FiscalPeriodId"));
            LoadProperty(FPStartDateProperty, reader.GetSmartDate("FPStartDate"));
            LoadProperty(FPEndDateProperty, reader.GetSmartDate("FPEndDate"));
            LoadProperty(DescriptionProperty, reader.GetString("Description"));
            LoadProperty(FixedFeeDateProperty, reader.GetSmartDate("FixedFeeDate"));
            // These flags arrive as integers. Convert.ToBoolean maps 0 to false and any other
            // value to true, so 1 and 2 both become true.
            LoadProperty(CapitalProperty, Convert.ToBoolean(reader.GetInt32("Capital")));
            LoadProperty(ManualRecordProperty, Convert.ToBoolean(reader.GetInt32("ManualRecord")));
            LoadProperty(CommentsProperty, reader.GetString("Comments"));
            LoadProperty(RowPosProperty, reader.GetInt32("RowPos"));
            LoadProperty(MinSDateProperty, reader.GetSmartDate("MinSDate"));
            LoadProperty(MinEDateProperty, reader.GetSmartDate("MinEDate"));
            LoadProperty(RowsCountProperty, reader.GetInt32("RowsCount"));
            LoadProperty(IsLinkedToFundingSourceProperty, Convert.ToBoolean(reader.GetInt32("IsLinkedToFundingSource"))); 
        }
        #endregion

        #region "Insert"

        /// <summary>
        /// This happens in WFOpportunityFixedFees class. It's more efficient.
        /// </summary>
        /// <param name="tx"></param>
        protected void Child_Insert(DbTransaction tx)
        {
         }
        #endregion

        #region "Update"

        /// <summary>
        /// Reached from Save when the object is dirty. It sends the object's own values to
        /// Opp_SaveTmpFFWorkSheet, the same procedure that UpdateTmpFixedFeeFromGrid runs with
        /// criteria values. ReadProperty reads the values without property authorization checks.
        /// </summary>
        protected override void DataPortal_Update()
        {
            SqlDatabase Db = CPUtilities.CreateDatabase();
            using (SqlConnection conn = Db.CreateConnection() as SqlConnection)
            {
                conn.Open();
                DbTransaction ts = conn.BeginTransaction();
                try
                {
                    using (DbCommand cmd = CPUtilities.GetStoredProcCommand(Db, "Opp_SaveTmpFFWorkSheet"))
                    {
                        cmd.Connection = conn;
                        cmd.Transaction = ts;
                        
                        // Values are read at the time of the call, so all four properties must
                        // hold the intended values before Save.
                        Db.AddInParameter(cmd, "@OpportunityId", DbType.Guid, ReadProperty(OpportunityIdProperty));
                        Db.AddInParameter(cmd, "@FPBillingOfficeId", DbType.Guid, ReadProperty(FPBillingOfficeIdProperty));
                        Db.AddInParameter(cmd, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty));
                        Db.AddInParameter(cmd, "@sXML", DbType.String, ReadProperty(sXMLProperty));
                        cmd.ExecuteNonQuery();
                    }
                    ts.Commit();
                }
                catch (Exception)
                {
                    ts.Rollback();
                    throw;
                }
                conn.Close();
            }
        }

        /// <summary>
        /// No updates for the child object.
        /// </summary>
        /// <param name="tx"></param>
        protected void Child_Update(DbTransaction tx)
        {

        }

        #endregion

        #region "DeleteSelf"

        /// <summary>
        /// The body is empty, so deleting this object as a child issues no database command.
        /// </summary>
        protected void Child_DeleteSelf(DbTransaction tx)
        {

        }
        #endregion

        #endregion

        /// <summary>
        /// Save it based on it's IsNew property.
        /// returns the same thing if it's not dirty at the time of saving..
        /// </summary>
        /// <returns></returns>
        public WrkFFFiscalPeriodsEntity Save()
        {
            // The checks follow the usual CSLA save order: pending edit levels, then validity,
            // then busy state. Each failure throws before any database work is done.
            WrkFFFiscalPeriodsEntity tmpItem = this;
            // A BeginEdit still open on the object leaves EditLevel above zero, and saving in that
            // state is refused.
            if (EditLevel > 0)
            {
                throw new InvalidOperationException(Csla.Properties.Resources.NoSaveEditingException);
            }
            // An invalid object is refused unless it is marked deleted. A deleted object is let
            // through even with broken rules.
            if (!IsValid && !IsDeleted)
            {
                throw new ValidationException(Csla.Properties.Resources.NoSaveInvalidException);
            }
            // IsBusy covers outstanding asynchronous work such as async rules, and a busy object
            // cannot be saved.
            if (IsBusy)
            {
                throw new InvalidOperationException(
                    Csla.Properties.Resources.BusyObjectsMayNotBeSaved);
            }

            // Only a dirty object goes to the database. A clean one is returned as is, but OnSaved
            // is still raised for it.
            if (IsDirty)
            {
                tmpItem = DataPortal.Update<WrkFFFiscalPeriodsEntity>(this);
            }
            else
            {
                tmpItem = this;
            }
            // Listeners get the saved Saved notification with the object that will be returned,
            // whether it came back from the data portal or is this instance.
            OnSaved(tmpItem, null, null);
            return tmpItem;
        }
        #endregion

    #region "Criteria"
    /// <summary>
    /// Carries the four values for the worksheet-save procedure through the data portal. It is
    /// Serializable so it can cross the portal boundary. Its properties use ReadProperty and
    /// LoadProperty, so setting them runs no rules and needs no authorization.
    /// </summary>
    [Serializable]
    protected internal class CriteriaUpdateFromGrid : CPCriteriaBase<CriteriaUpdateFromGrid>
    {
        /// <summary>
        /// private member variable of type System.Guid
        /// </summary>
        public readonly static PropertyInfo<System.Guid> OpportunityIdProperty = RegisterProperty<System.Guid>(c => c.OpportunityId);
        /// <summary>
        /// property for criteria member variable
        /// </summary>
        internal System.Guid OpportunityId
        {
            get { return ReadProperty(OpportunityIdProperty); }
            set { LoadProperty(OpportunityIdProperty, value); }
        }
        /// <summary>
        /// private member variable of type System.Guid
        /// </summary>
        public readonly static PropertyInfo<System.Guid> FPBillingOfficeIdProperty = RegisterProperty<System.Guid>(c => c.FPBillingOfficeId);
        /// <summary>
        /// property for criteria member variable
        /// </summary>
        internal System.Guid FPBillingOfficeId
        {
            get { return ReadProperty(FPBillingOfficeIdProperty); }
            set { LoadProperty(FPBillingOfficeIdProperty, value); }
        }
        /// <summary>
        /// private member variable of type System.Guid
        /// </summary>
        public readonly static PropertyInfo<System.Guid> ResourceIdProperty = RegisterProperty<System.Guid>(c => c.ResourceId);
        /// <summary>
        /// property for criteria member variable
        /// </summary>
        internal System.Guid ResourceId
        {
            get { return ReadProperty(ResourceIdProperty); }
            set { LoadProperty(ResourceIdProperty, value); }
        }
        public readonly static PropertyInfo<System.String> sXMLProperty = RegisterProperty<System.String>(c => c.sXML);
        
        /// <summary>
        /// property for criteria member variable
        /// </summary>
        internal System.String sXML
        {
            get { return ReadProperty(sXMLProperty); }
            set { LoadProperty(sXMLProperty, value); }
        }
        /// <summary>
        /// empty constructor needed for object creation.
        /// </summary>
        /// <returns></returns>
        internal CriteriaUpdateFromGrid()
        {
        }
        /// <summary>
        /// shortcut constructor !!!!!!!!!
        /// </summary>
        /// <param name="opportunityId"></param>
        /// <param name="fpBillingOfficeId"></param>
        /// <param name="resourceId"></param>
        /// <param name="sXML"></param>
        /// <returns></returns>
        internal CriteriaUpdateFromGrid(Guid opportunityId, Guid fpBillingOfficeId, Guid resourceId, string sXML)
        {
            // All four values are stored as given. Nothing is checked for empty GUIDs or null XML
            // before the procedure receives them.
            OpportunityId = opportunityId;
            FPBillingOfficeId = fpBillingOfficeId;
            ResourceId = resourceId;
            this.sXML = sXML;
        }
    } //end of criteria class

    [Serializable]
    protected internal class CriteriaInsertTmpFixedFees : CPCriteriaBase<CriteriaInsertTmpFixedFees>
    {
        /// <summary>
        /// private member variable of type System.Guid
        /// </summary>
        public readonly static PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(c => c.OpportunityId);
        /// <summary>
        /// property for criteria member variable
        /// </summary>
        internal System.Guid OpportunityId
        {
            get { return ReadProperty(OpportunityIdProperty); }
            set { LoadProperty(OpportunityIdProperty, value); }
        }

        /// <summary>
        /// private member variable of type System.Guid
        /// </summary>
        public readonly static PropertyInfo<Guid> UserResourceIdProperty = RegisterProperty<Guid>(c => c.UserResourceId);
        /// <summary>
        /// property for criteria member variable
        /// </summary>
        internal System.Guid UserResourceId
        {
            get { return ReadProperty(UserResourceIdProperty); }
            set { LoadProperty(UserResourceIdProperty, value); }
        }

        /// <summary>
        /// private member variable of type System.Guid
        /// </summary>
        public readonly static PropertyInfo<Guid> FPBillingOfficeIdProperty = RegisterProperty<Guid>(c => c.FPBillingOfficeId);
        /// <summary>
        /// property for criteria member variable
        /// </summary>
        internal System.Guid FPBillingOfficeId
        {
            get { return ReadProperty(FPBillingOfficeIdProperty); }
            set { LoadProperty(FPBillingOfficeIdProperty, value); }
        }

        /// <summary>
        /// private member variable of type System.Boolean
        /// </summary>
        public readonly static PropertyInfo<bool> FPChangedProperty = RegisterProperty<bool>(c => c.FPChanged);
        /// <summary>
        /// property for criteria member variable
        /// </summary>
        internal bool FPChanged
        {
            get { return ReadProperty(FPChangedProperty); }
            set { LoadProperty(FPChangedProperty, value); }
        }
        /// <summary>
        /// empty constructor needed for object creation.
        /// </summary>
        /// <returns></returns>
        internal CriteriaInsertTmpFixedFees()
        {
        }
        /// <summary>
        /// shortcut constructor !!!!!!!!!
        /// </summary>
        /// <param name="opportunityId"></param>
        /// <param name="resourceId"></param>
        /// <param name="fpBillingOfficeId"></param>
        /// <param name="fpChanged"></param>
        /// <returns></returns>
        internal CriteriaInsertTmpFixedFees(Guid opportunityId, Guid resourceId, Guid fpBillingOfficeId, bool fpChanged)
        {
            // Assignment follows the constructor's parameter order (opportunity, resource, billing
            // office, flag), and that order is what the caller must match.
            OpportunityId = opportunityId;
            UserResourceId = resourceId;
            FPBillingOfficeId = fpBillingOfficeId;
            FPChanged = fpChanged;
        }
    } //end of criteria class

    /// <summary>
    /// Carries the single fixed-fee key and its XML for Opp_OverrideTmpFFFiscalPeriods. Unlike the
    /// other two criteria classes, it declares only the full constructor.
    /// </summary>
    [Serializable]
    protected internal class CriteriaOverrideFiscalPeriods : CPCriteriaBase<CriteriaOverrideFiscalPeriods>
    {
        /// <summary>
        /// private member variable of type System.Guid
        /// </summary>
        public readonly static PropertyInfo<Guid> OpportunityFixedFeeIdProperty = RegisterProperty<Guid>(c => c.OpportunityFixedFeeId);
        /// <summary>
        /// property for criteria member variable
        /// </summary>
        internal System.Guid OpportunityFixedFeeId
        {
            get { return ReadProperty(OpportunityFixedFeeIdProperty); }
            set { LoadProperty(OpportunityFixedFeeIdProperty, value); }
        }
        public readonly static PropertyInfo<System.String> sXMLProperty = RegisterProperty<System.String>(c => c.sXML);

        /// <summary>
        /// property for criteria member variable
        /// </summary>
        internal System.String sXML
        {
            get { return ReadProperty(sXMLProperty); }
            set { LoadProperty(sXMLProperty, value); }
        }

        internal CriteriaOverrideFiscalPeriods(Guid opportunityFixeFeeId,string xml)
        {
            // The XML is stored as passed, including null, and is sent on to the procedure without
            // being parsed.
            OpportunityFixedFeeId = opportunityFixeFeeId;
            sXML = xml;
        }
    }
    #endregion
    }
}
