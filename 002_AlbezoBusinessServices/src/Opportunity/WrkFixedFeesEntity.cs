/*
 * Holds one fixed-fee row of the OpportunityWrkFixedFees table as a CSLA editable business object,
 * keyed by OpportunityFixedFeeId and scoped to a user resource through UserResourceId. Static
 * factories go through the CSLA DataPortal to the DataPortal_Create, DataPortal_Fetch and
 * DataPortal_Delete overloads that match each criteria type. DataPortal_Insert, DataPortal_Update
 * and DataPortal_DeleteSelf open a connection, begin a transaction and hand it to the matching
 * Child_ method, so a parent can run the same SQL inside its own transaction. Inserts and copies
 * first move later RowNum values up by one, then may call stored procedures for fiscal periods and
 * item associations. Validation comes from metadata, from one-off rules whose captions and
 * messages are looked up by page content id, and from a separate "DeleteRule" rule set that Delete
 * switches to.
 */
using System;
using System.Collections.Generic;
using System.Data;

using System.Text;
using System.Data.SqlClient;
using System.Data.Common;

using Csla;
using Csla.Core;
using Csla.Rules;

// Albezo Namespaces
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.Data;

using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

// MetaData
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.BO.Globalization;

namespace Albezo.BusinessServices.Opportunity
{
    /// <summary>
    /// WrkFixedFee.
    /// </summary>
    /// <remarks>
    /// Entity name: WrkFixedFeeEntity;
    /// Table name: OpportunityWrkFixedFees;
    /// Primary Key(PK): OpportunityFixedFeeId PK
    /// </remarks>
    [Serializable]
    public partial class WrkFixedFeesEntity : CPBusinessBase<WrkFixedFeesEntity>, IMetadata
    {
        /// <summary>
        /// MetaData property
        /// </summary>
        public MetaDataEntityList MetaData
        {
            // A new MetadataCache is built on every read, and the entry is looked up under the
            // literal key "WrkFixedFeesEntity", so renaming the class does not change the key.
            get
            {
                MetadataCache metaDataCache = new MetadataCache();
                return metaDataCache.Get("WrkFixedFeesEntity");
            }
        }

        #region Properties PropertyInfo declarations K0500
        /// <summary>
        /// EditPastFiscal
        /// </summary>
        public static readonly PropertyInfo<bool> EditPastFiscalProperty = RegisterProperty<bool>(c => c.EditPastFiscal);

        /// <summary>
        /// FPBillingOfficeId
        /// </summary>
        public static readonly PropertyInfo<Guid?> FPBillingOfficeIdProperty = RegisterProperty<Guid?>(c => c.FPBillingOfficeId);

        /// <summary>
        /// OpportunityFixedFeeId
        /// </summary>
        public static readonly PropertyInfo<Guid> OpportunityFixedFeeIdProperty = RegisterProperty<Guid>(p => p.OpportunityFixedFeeId);

        /// <summary>
        /// OpportunityId
        /// </summary>
        public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(p => p.OpportunityId);

        /// <summary>
        /// Description
        /// </summary>
        public static readonly PropertyInfo<string> DescriptionProperty = RegisterProperty<string>(p => p.Description);

        /// <summary>
        /// FixedFeeDate
        /// </summary>
        public static readonly PropertyInfo<SmartDate> FixedFeeDateProperty = RegisterProperty<SmartDate>(p => p.FixedFeeDate);

        /// <summary>
        /// FixedFeeAmount
        /// </summary>
        public static readonly PropertyInfo<decimal> FixedFeeAmountProperty = RegisterProperty<decimal>(p => p.FixedFeeAmount);

        /// <summary>
        /// OriginalFixedFeeDate
        /// </summary>
        public static readonly PropertyInfo<SmartDate> OriginalFixedFeeDateProperty = RegisterProperty<SmartDate>(c => c.OriginalFixedFeeDate);

        /// <summary>
        /// OriginalFixedFeeAmount
        /// </summary>
        public static readonly PropertyInfo<decimal> OriginalFixedFeeAmountProperty = RegisterProperty<decimal>(c => c.OriginalFixedFeeAmount);

        /// <summary>
        /// Capital
        /// </summary>
        public static readonly PropertyInfo<bool> CapitalProperty = RegisterProperty<bool>(p => p.Capital);

        /// <summary>
        /// ManualRecord
        /// </summary>
        public static readonly PropertyInfo<bool> ManualRecordProperty = RegisterProperty<bool>(p => p.ManualRecord);

        /// <summary>
        /// DistributeEvenly
        /// </summary>
        public static readonly PropertyInfo<bool> DistributeEvenlyProperty = RegisterProperty<bool>(p => p.DistributeEvenly);

        /// <summary>
        /// UserAction
        /// </summary>
        public static readonly PropertyInfo<string> UserActionProperty = RegisterProperty<string>(p => p.UserAction);

        /// <summary>
        /// UserResourceId
        /// </summary>
        public static readonly PropertyInfo<Guid> UserResourceIdProperty = RegisterProperty<Guid>(p => p.UserResourceId);

        /// <summary>
        /// RowNum
        /// </summary>
        public static readonly PropertyInfo<int> RowNumProperty = RegisterProperty<int>(p => p.RowNum);

        /// <summary>
        /// Comments
        /// </summary>
        public static readonly PropertyInfo<string> CommentsProperty = RegisterProperty<string>(p => p.Comments);

        /// <summary>
        /// IsLinkedToFundingSource
        /// </summary>
        public static readonly PropertyInfo<bool> IsLinkedToFundingSourceProperty = RegisterProperty<bool>(p => p.IsLinkedToFundingSource);

        /// <summary>
        /// EditPastFiscal
        /// </summary>
        public bool EditPastFiscal
        {
            // Fetch never loads this flag, so it is false until a caller sets it. When true,
            // FFDateAndFFAmountRule accepts any date and amount change, and
            // SaveFixedFeeFiscalPeriods(tx) passes it to the procedure as @bAddPastFP.
            get { return GetProperty(EditPastFiscalProperty); }
            set { SetProperty(EditPastFiscalProperty, value); }
        }

        /// <summary>
        /// FPBillingOfficeId
        /// </summary>
        public Guid? FPBillingOfficeId
        {
            // DataPortal_Fetch loads this from the Opportunity row through a LEFT OUTER JOIN, so
            // it is null when no opportunity matches. Both date rules pass without further checks
            // when it is null or Guid.Empty. Child_Insert and Child_Update skip fiscal-period
            // saving only when it is null.
            get { return GetProperty(FPBillingOfficeIdProperty); }
            set { SetProperty(FPBillingOfficeIdProperty, value); }
        }

        /// <summary>
        /// OpportunityFixedFeeId
        /// </summary>
        public Guid OpportunityFixedFeeId
        {
            // This is the primary key. Update and delete find the row by it together with
            // UserResourceId. It is set from the criteria in DataPortal_Create and from
            // Guid.NewGuid() in Child_Create.
            get { return GetProperty(OpportunityFixedFeeIdProperty); }
            set { SetProperty(OpportunityFixedFeeIdProperty, value); }
        }

        /// <summary>
        /// OpportunityId
        /// </summary>
        public Guid OpportunityId
        {
            get { return GetProperty(OpportunityIdProperty); }
            set { SetProperty(OpportunityIdProperty, value); }
        }

        /// <summary>
        /// Description
        /// </summary>
        public string Description
        {
            get { return GetProperty(DescriptionProperty); }
            set { SetProperty(DescriptionProperty, value); }
        }

        /// <summary>
        /// FixedFeeDate
        /// </summary>
        public SmartDate FixedFeeDate
        {
            get { return GetProperty(FixedFeeDateProperty); }
            set { SetProperty(FixedFeeDateProperty, value); }
        }

        /// <summary>
        /// FixedFeeAmount
        /// </summary>
        public decimal FixedFeeAmount
        {
            // A change here or to FixedFeeDate makes PropertyHasChanged re-run the object-level
            // rules, so FFDateAndFFAmountRule re-evaluates the pair. The Min and Max rules limit
            // the value to ±99,999,999,999,999.99.
            get { return GetProperty(FixedFeeAmountProperty); }
            set { SetProperty(FixedFeeAmountProperty, value); }
        }

        /// <summary>
        /// OriginalFixedFeeDate
        /// </summary>
        public SmartDate OriginalFixedFeeDate
        {
            // Fetch fills this from the same FixedFeeDate column, and no SQL in this class writes
            // it. It is the snapshot FFDateAndFFAmountRule compares the current date against.
            // Objects that are created and never fetched keep the default value.
            get { return GetProperty(OriginalFixedFeeDateProperty); }
            set { SetProperty(OriginalFixedFeeDateProperty, value); }
        }

        /// <summary>
        /// OriginalFixedFeeAmount
        /// </summary>
        public decimal OriginalFixedFeeAmount
        {
            // A snapshot of the loaded amount. On an object that was created and never fetched it
            // stays 0, so any non-zero FixedFeeAmount counts as a change in FFDateAndFFAmountRule.
            get { return GetProperty(OriginalFixedFeeAmountProperty); }
            set { SetProperty(OriginalFixedFeeAmountProperty, value); }
        }

        /// <summary>
        /// Capital
        /// </summary>
        public bool Capital
        {
            get { return GetProperty(CapitalProperty); }
            set { SetProperty(CapitalProperty, value); }
        }

        /// <summary>
        /// ManualRecord
        /// </summary>
        public bool ManualRecord
        {
            get { return GetProperty(ManualRecordProperty); }
            set { SetProperty(ManualRecordProperty, value); }
        }

        /// <summary>
        /// DistributeEvenly
        /// </summary>
        public bool DistributeEvenly
        {
            // When this is true in memory and FPBillingOfficeId is not null, Child_Insert and
            // Child_Update both go on to call Opp_SaveTmpFFFiscalPeriods.
            get { return GetProperty(DistributeEvenlyProperty); }
            set { SetProperty(DistributeEvenlyProperty, value); }
        }

        /// <summary>
        /// UserAction
        /// </summary>
        public string UserAction
        {
            // InsertOpportunityWrkFixedFees always writes "I" whatever this holds. Child_Update
            // writes this value, or "U" when it is null or empty. The copy SQL writes 'I'.
            get { return GetProperty(UserActionProperty); }
            set { SetProperty(UserActionProperty, value); }
        }

        /// <summary>
        /// UserResourceId
        /// </summary>
        public Guid UserResourceId
        {
            // Limits the RowNum shift in Child_Insert and is part of the WHERE in Child_Update.
            // The copy path uses the LoggedInUser id from GlobalContext instead.
            get { return GetProperty(UserResourceIdProperty); }
            set { SetProperty(UserResourceIdProperty, value); }
        }

        /// <summary>
        /// RowNum
        /// </summary>
        public int RowNum
        {
            // The position of this row among one user's rows for an opportunity. Inserting at N
            // first moves every row at N or later up by one.
            get { return GetProperty(RowNumProperty); }
            set { SetProperty(RowNumProperty, value); }
        }

        /// <summary>
        /// Comments
        /// </summary>
        public string Comments
        {
            get { return GetProperty(CommentsProperty); }
            set { SetProperty(CommentsProperty, value); }
        }

        /// <summary>
        /// IsLinkedToFundingSource
        /// </summary>
        public bool IsLinkedToFundingSource
        {
            // Fetch, insert and update all read or write this column. The INSERT ... SELECT in
            // CopyOpportunityWrkFixedFees does not list it.
            get { return GetProperty(IsLinkedToFundingSourceProperty); }
            set { SetProperty(IsLinkedToFundingSourceProperty, value); }
        }

        #endregion

		#region Rules
        ///<summary>
        /// Overrides Csla.Validation.BusinessRules.AddRules().
        ///</summary>
        protected override void AddBusinessRules()
        {
            // The base rules go in first. The metadata rules and one-off rules in AddRules are
            // then added to the same BusinessRules collection.
            base.AddBusinessRules();

            // Fetch Controls
            MobileList<string> controls = new MobileList<string>();
            // These page content ids are loaded in a single call. AddRules then reads captions
            // from the result by id, for example 203043 for the Description rules and 203044 for
            // the date rules.
            controls.Add("71242");
            controls.Add("71243");
            controls.Add("203043");
            controls.Add("203044");
            controls.Add("203045");
            controls.Add("203046");
            controls.Add("203047");

            // Load page content
            BusinessRulesLoaderCommand cmd = BusinessRulesLoaderCommand.Execute(controls, "WrkFixedFeesEntity");

            // Either argument may be null. A null MetaData skips only the metadata rules. A null
            // PageContent skips every one-off rule, including the CanbeDeletedRule in the
            // "DeleteRule" set.
            AddRules(cmd.PageContent, cmd.MetaData);
        }

        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            #region Rules based on MetaData
            // CPMetadataMode.None is passed, so which Required, MaxLength, Min and Max rules are
            // added depends on AddMetaDataRules and the metadata entries.
            if (metaData != null)
            {
                // Add the Required, MaxLength, Min, Max.
                metaData.AddMetaDataRules(this.BusinessRules, this.FieldManager, CPMetadataMode.None);
            }
            #endregion

            if (pc != null)
            {
                #region One-off Rules
                // The caption comes from the key "X-OpportunityId", which is not in the loaded
                // control list. The rule carries message id 60055 and API error code -9.
                this.BusinessRules.AddRule(new GuidRequiredRule(OpportunityIdProperty, pc.GetPageContentValue("X-OpportunityId"), "60055", -9));
                // Description is both required and capped at 255 characters, and both rules use
                // caption 203043.
                this.BusinessRules.AddRule(new StringRequiredRule(DescriptionProperty, pc.GetPageContentValue("203043")));
                this.BusinessRules.AddRule(new StringMaxLengthRule(DescriptionProperty, pc.GetPageContentValue("203043"), 255));
                // The date is required here, and FFDateWithinBODateRangeRule below also fails an
                // empty date whenever a billing office is set.
                this.BusinessRules.AddRule(new DateRequiredRule(FixedFeeDateProperty, pc.GetPageContentValue("203044")));
                // Comments and Description share one special-character check with message id 96211
                // and API error code -1.
                this.BusinessRules.AddRule(new ValidateSpecialCharRule(CommentsProperty, pc.GetPageContentValue("203047"), "96211", -1));
                this.BusinessRules.AddRule(new ValidateSpecialCharRule(DescriptionProperty, pc.GetPageContentValue("203043"), "96211", -1));
                #region ChargeDateRequired

                // Runs whenever FixedFeeDate is checked, and calls
                // OpportunityCommand.GetBillingOfficeDates each time FPBillingOfficeId is set to a
                // non-empty Guid.
                this.BusinessRules.AddRule(new FFDateWithinBODateRangeRule(FixedFeeDateProperty, pc.GetPageContentValue("203044"), "99909", -9));

                #endregion
                // The two bounds together allow 14 integer digits and 2 decimals in either sign. A
                // value equal to a bound passes.
                this.BusinessRules.AddRule(new MinValueRule<decimal>(FixedFeeAmountProperty, pc.GetPageContentValue("203045"), "90782", -99999999999999.99m));
                this.BusinessRules.AddRule(new MaxValueRule<decimal>(FixedFeeAmountProperty, pc.GetPageContentValue("203045"), "97405", 99999999999999.99m, string.Empty, -9));
                // A null primary property makes this an object-level rule. It runs on CheckRules
                // or CheckObjectRules, not when one property is checked, which is why
                // PropertyHasChanged calls CheckObjectRules.
                this.BusinessRules.AddRule(new FFDateAndFFAmountRule(null, pc.GetPageContentValue("203044")));
                // Registered only in the "DeleteRule" rule set, so it runs only while Delete has
                // switched BusinessRules.RuleSet to that name.
                this.BusinessRules.AddRule(new CanbeDeletedRule(null, string.Empty), "DeleteRule");
                #endregion
            }
        }
        #endregion

        #region Constructor
        /// <summary>
        /// Constructor: WrkFixedFee
        /// </summary>
        public WrkFixedFeesEntity()
        {
            //Prevent OOB bug with ArrayList, turns off IEditableObject.BeginEdit CancelEdit and EndEdit functionality if True
            DisableIEditableObject = true;
        }
        #endregion Constructor

        #region Business Methods

        #region To be used by Child Object
        /// <summary>
        /// The reader must already be on a row that has every column Fetch reads, including
        /// FPBillingOfficeId and IsLinkedToFundingSource. FetchChild routes to Child_Fetch.
        /// </summary>
        internal static WrkFixedFeesEntity GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<WrkFixedFeesEntity>(reader);
        }
        #endregion

        #region Commands
        /// <summary>
        /// Create a new fee entry for the current user
        /// </summary>
        /// <param name="opportunityId"></param>
        /// <returns>WrkFixedFeesEntity</returns>
        public static WrkFixedFeesEntity NewWrkFixedFees(Guid opportunityId)
        {

            // Goes to the RunLocal DataPortal_Create overload, which sets the two keys and runs
            // rules without any database call. The row exists only after a save.
            return DataPortal.Create<WrkFixedFeesEntity>(new CriteriaCreateFixedFeeEntity(opportunityId, Guid.NewGuid()));
        }
        /// <summary>
        /// Create a new fee entry for the current user
        /// </summary>
        /// <param name="opportunityId"></param>
        /// <param name="newWrkFixedFeesEntityId"></param>
        /// <returns>WrkFixedFeesEntity</returns>
        public static WrkFixedFeesEntity NewWrkFixedFees(Guid opportunityId, Guid newWrkFixedFeesEntityId)
        {

            // Lets the caller choose the OpportunityFixedFeeId before the object is saved.
            return DataPortal.Create<WrkFixedFeesEntity>(new CriteriaCreateFixedFeeEntity(opportunityId, newWrkFixedFeesEntityId));
        }

        /// <summary>
        /// Copy an assigned fixed fee and assign it to the specified parameter values
        /// </summary>
        /// <param name="opportunityId"></param>
        /// <param name="ffEntityId"></param>
        /// <param name="updatedBy"></param>
        /// <param name="newFFEntityId"></param>
        /// <param name="irowNum"></param>
        /// <param name="fpBillingOfficeId"></param>
        /// <param name="copyAssociation"></param>
        /// <returns>WrkFixedFeesEntity</returns>
        public static WrkFixedFeesEntity CopyWrkFixedFees(Guid opportunityId, Guid ffEntityId, Guid updatedBy, Guid newFFEntityId, int irowNum, Guid fpBillingOfficeId, bool copyAssociation)
        {
            // Unlike the NewWrkFixedFees factories, this writes to the database at once:
            // DataPortal_Create(CriteriaCopyFixedFee) renumbers rows and inserts the copy in a
            // transaction before returning.
            return DataPortal.Create<WrkFixedFeesEntity>(new CriteriaCopyFixedFee(opportunityId, ffEntityId, updatedBy, newFFEntityId, irowNum, fpBillingOfficeId, copyAssociation));
        }

        /// <summary>
        /// Gets the work fixed fees.
        /// </summary>
        /// <param name="id">The id.</param>
        /// <returns></returns>
        public static WrkFixedFeesEntity GetWrkFixedFees(Guid id)
        {
            // Routes to DataPortal_Fetch, which throws RecordNotFoundException when no row has
            // this OpportunityFixedFeeId.
            return DataPortal.Fetch<WrkFixedFeesEntity>(new SingleCriteria<WrkFixedFeesEntity, Guid>(id));
        }

        /// <summary>
        /// Deletes the work fixed fees.
        /// </summary>
        /// <param name="opportunityId">The opportunity id.</param>
        /// <param name="fixedFeeEntityId">The fixed fee entity id.</param>
        /// <param name="userId"></param>
        public static void DeleteWrkFixedFees(Guid opportunityId, Guid fixedFeeEntityId, Guid userId)
        {
            // check if the fee is associated with Service
            if (!OpportunityCommand.IsFixedFeeAssociatedToService(fixedFeeEntityId).bReturn)
            {
                // DataPortal_Delete loads the three ids into a new instance and reuses
                // DataPortal_DeleteSelf, so the Opp_DeleteTmpFixedFeeTables procedure does the
                // removal.
                DataPortal.Delete<WrkFixedFeesEntity>(new CriteriaDeleteWrkFixedFee(opportunityId, fixedFeeEntityId, userId));
            }
            else
            {
                // A fee tied to a service is not deleted. The caller gets a plain Exception whose
                // message is the text stored under 71097, the same id CanbeDeletedRule uses.
                PageContentNameValueList pageContent = PageContentNameValueList.GetStrings("71097");
                throw new Exception(pageContent.GetPageContentValue("71097"));
            }

        }
        #endregion

        #endregion

        #region InitializeLists

        /// <summary>
        /// Instantiates and initializes lists.
        /// </summary>
        protected void InitializeLists()
        {
        }

        #endregion

        #region Data Access - Create
        /// <summary>
        /// Loads default values for the <see cref="T:Albezo.BusinessServices.Opportunity.WrkFixedFeesEntity" /> object properties.
        /// </summary>
        [RunLocal]
        protected void Child_Create(SingleCriteria<WrkFixedFeesEntity, OpportunityEntity> criteria)
        {
            // This create path runs for a parent that passes SingleCriteria with an
            // OpportunityEntity. The key is generated here, and CheckRules runs at once, so a new
            // object already shows broken rules such as the required Description.
            InitializeIdentityFields();
            InitializeLists();
            LoadProperty(OpportunityIdProperty, criteria.Value.OpportunityId);
            LoadProperty(OpportunityFixedFeeIdProperty, Guid.NewGuid());
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// RunLocal keeps this create on the calling side. It only sets the opportunity and fee ids
        /// and runs rules, with no database access.
        /// </summary>
        [RunLocal]
        protected void DataPortal_Create(CriteriaCreateFixedFeeEntity criteria)
        {
            InitializeIdentityFields();
            InitializeLists();
            LoadProperty(OpportunityIdProperty, criteria.OpportunityId);
            LoadProperty(OpportunityFixedFeeIdProperty, criteria.WrkFixedFeeEntityId);
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Copies the source row with one INSERT ... SELECT. The WHERE matches both the source id
        /// and the logged-in user, so a source row owned by another user inserts nothing, and the
        /// row count from ExecuteNonQuery is not checked.
        /// </summary>
        private void CopyOpportunityWrkFixedFees(DbTransaction tx, CriteriaCopyFixedFee criteria)
        {

            // The database object is used only to build the command. The connection and
            // transaction come from tx.
            SqlDatabase dBase = CPUtilities.CreateDatabase();

            // copy the fixed fee row
            StringBuilder sbSQL = new StringBuilder();
            sbSQL.Append("INSERT INTO OpportunityWrkFixedFees  (");
            sbSQL.Append("OpportunityFixedFeeId, OpportunityId, Description, FixedFeeDate, FixedFeeAmount,  ");
            sbSQL.Append("Capital, ManualRecord, DistributeEvenly, UserAction, UserResourceId, RowNum, Comments )");
            // The copy gets the new id and the requested RowNum, ManualRecord and DistributeEvenly
            // set to 0, and UserAction 'I'. OpportunityId, Description, date, amount, Capital,
            // UserResourceId and Comments come from the source row.
            sbSQL.Append("SELECT @OpportunityFixedFeeId1, OpportunityId, Description, FixedFeeDate, FixedFeeAmount, ");
            sbSQL.Append("Capital, 0, 0, 'I', UserResourceId, @RowNum, Comments ");
            sbSQL.Append("FROM OpportunityWrkFixedFees with(nolock) ");
            sbSQL.Append("WHERE OpportunityFixedFeeId = @OpportunityFixedFeeId2 AND UserResourceId = @UserResourceId");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(dBase, sbSQL.ToString()))
            {
                // SqlClient requires a command that runs on a connection with a pending local
                // transaction to be enlisted in that transaction, or execution throws. Each helper
                // here sets both.
                dbCommand.Connection = tx.Connection;
                dbCommand.Transaction = tx;

                dBase.AddInParameter(dbCommand, "@OpportunityFixedFeeId1", DbType.Guid, criteria.NewWrkFixedFeeEntityId);
                dBase.AddInParameter(dbCommand, "@RowNum", DbType.Int32, criteria.iRowNum);
                dBase.AddInParameter(dbCommand, "@OpportunityFixedFeeId2", DbType.Guid, criteria.WrkFixedFeeEntityId);
                // new Guid(string) throws when the LoggedInUser entry does not hold Guid text, and
                // ToString throws when the entry is missing. The surrounding transaction is then
                // rolled back.
                dBase.AddInParameter(dbCommand, "@UserResourceId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));

                dbCommand.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Passes the source and new fee ids with item type "F" to IP_CopyOppItemsAssociation,
        /// which does the association copy inside the same transaction.
        /// </summary>
        private void CopyFixedFeeAssociation(DbTransaction tx, CriteriaCopyFixedFee criteria)
        {
            SqlDatabase dBase = CPUtilities.CreateDatabase();

            // copy the fixed fee row
            using (DbCommand dbCommand = CPUtilities.GetStoredProcCommand(dBase, "IP_CopyOppItemsAssociation"))
            {
                dbCommand.Connection = tx.Connection;
                dbCommand.Transaction = tx;

                dBase.AddInParameter(dbCommand, "@OldId", DbType.Guid, criteria.WrkFixedFeeEntityId);
                dBase.AddInParameter(dbCommand, "@NewId", DbType.Guid, criteria.NewWrkFixedFeeEntityId);
                dBase.AddInParameter(dbCommand, "@Item", DbType.String, "F");

                dbCommand.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Without RunLocal this overload runs wherever the data portal executes. The steps are:
        /// shift RowNum, insert the copy, optionally copy fiscal periods and associations, then
        /// commit. The order matters because the shift has to free the target RowNum before the
        /// insert uses it.
        /// </summary>
        protected void DataPortal_Create(CriteriaCopyFixedFee criteria)
        {

            InitializeIdentityFields();
            InitializeLists();

            //Begin a transaction
            SqlDatabase dBase = CPUtilities.CreateDatabase();
            // The SqlDatabase instance only supplies the connection. Every helper receives tx and
            // binds its command to tx.Connection, so all steps commit or roll back together.
            using (SqlConnection connection = (SqlConnection)dBase.CreateConnection())
            {
                connection.Open();
                DbTransaction tx = connection.BeginTransaction();
                try
                {
                    StringBuilder sb = new StringBuilder();
                    // Moves up the logged-in user's rows at or after the target position, but only
                    // in the opportunity of the source row, which the correlated EXISTS finds by
                    // source id. Example: rows 1, 2, 3 and iRowNum 2 become 1, 3, 4, and the copy
                    // then takes 2.
                    sb.Append("UPDATE OpportunityWrkFixedFees SET RowNum = RowNum + 1 ");
                    sb.Append("FROM  OpportunityWrkFixedFees o  ");
                    sb.Append("WHERE UserResourceId = @UserResourceId AND RowNum >= @RowNum ");
                    sb.Append("    AND EXISTS(SELECT TOP 1 1 FROM OpportunityWrkFixedFees o1 ");
                    sb.Append("            WHERE o1.OpportunityFixedFeeId = @OpportunityFixedFeeId AND o.OpportunityId = o1.OpportunityId)");

                    using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(dBase, sb.ToString()))
                    {
                        dbCommand.Connection = tx.Connection;
                        dbCommand.Transaction = tx;

                        dBase.AddInParameter(dbCommand, "@OpportunityFixedFeeId", DbType.Guid, criteria.WrkFixedFeeEntityId);
                        // This is the same LoggedInUser lookup the copy INSERT uses, so the shift
                        // and the insert both apply to the same user's rows.
                        dBase.AddInParameter(dbCommand, "@UserResourceId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                        dBase.AddInParameter(dbCommand, "@RowNum", DbType.Int32, criteria.iRowNum);

                        dbCommand.ExecuteNonQuery();
                    }

                    // copy the fixed fee row
                    CopyOpportunityWrkFixedFees(tx, criteria);

                    // criteria.FPBillingOfficeId is a non-nullable Guid, so Guid.Empty is the only
                    // value that skips copying the fiscal periods.
                    if (!criteria.FPBillingOfficeId.Equals(Guid.Empty))
                    {
                        //add/Update the fiscal periods
                        SaveFixedFeeFiscalPeriods(tx, criteria);
                    }

                    //if copying association is true then copy the association
                    if (criteria.CopyAssociation)
                    {
                        // Runs only when the caller asked for it. It still runs inside the
                        // transaction, so a failure there also undoes the renumbering and the
                        // inserted copy.
                        CopyFixedFeeAssociation(tx, criteria);
                    }

                    // Commit comes only after every step has succeeded. Any exception from an
                    // earlier step reaches the catch, rolls back all of them, and is rethrown
                    // unchanged.
                    tx.Commit();

                }
                catch (Exception)
                {
                    tx.Rollback();
                    throw;
                }
                // On the exception path this line is skipped, and disposing the connection at the
                // end of the using block closes it.
                connection.Close();
            }

            // Rules run after the commit, so broken rules found here do not undo the database
            // copy.
            BusinessRules.CheckRules();
        }
        #endregion

        #region Data Access - Fetch

        /// <summary>
        /// Loads a <see cref="T:Albezo.BusinessServices.Opportunity.WrkFixedFeesEntity" /> object from the given <see cref="T:Albezo.CommonServices.BO.CPSafeDataReader"/>.
        /// </summary>
        /// <param name="reader">The SafeDataReader to use.</param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Child_Fetch and DataPortal_Fetch load properties in the same order: identity fields,
            // lists, row values, then rules. The difference is that here the caller positions the
            // reader.
            InitializeIdentityFields();
            InitializeLists();
            Fetch(reader);
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Loads a <see cref="T:Albezo.BusinessServices.Opportunity.WrkFixedFeesEntity" /> object, based on given parameters.
        /// </summary>
        /// <param name="criteria">The OpportunityFixedFeeId parameter of the WrkFixedFee to fetch.</param>
        protected void DataPortal_Fetch(SingleCriteria<WrkFixedFeesEntity, Guid> criteria)
        {
            InitializeIdentityFields();
            InitializeLists();
            // The query reads the row by primary key and joins Opportunity for the billing office,
            // which the date rules need.
            SqlDatabase database = CPUtilities.CreateDatabase();
            StringBuilder sbSqlStatement = new StringBuilder();
            sbSqlStatement.Append("SELECT ff.OpportunityFixedFeeId, ");
            sbSqlStatement.Append("       ff.OpportunityId, ");
            sbSqlStatement.Append("       ff.[Description], ");
            sbSqlStatement.Append("       ff.FixedFeeDate, ");
            sbSqlStatement.Append("       ff.FixedFeeAmount, ");
            sbSqlStatement.Append("       ff.Capital, ");
            sbSqlStatement.Append("       ff.ManualRecord, ");
            sbSqlStatement.Append("       ff.DistributeEvenly, ");
            sbSqlStatement.Append("       ff.UserAction, ");
            sbSqlStatement.Append("       ff.UserResourceId, ");
            sbSqlStatement.Append("       ff.RowNum, ");
            sbSqlStatement.Append("       ff.Comments, ");
            sbSqlStatement.Append("       ff.IsLinkedToFundingSource, ");
            sbSqlStatement.Append("       o.FPBillingOfficeId ");
            sbSqlStatement.Append("FROM   OpportunityWrkFixedFees ff WITH (NOLOCK) ");
            // A LEFT OUTER JOIN keeps the fee row even when no Opportunity matches, and
            // FPBillingOfficeId is then null. That is why Fetch reads it with GetNullableGuid.
            sbSqlStatement.Append("LEFT OUTER JOIN Opportunity o WITH (NOLOCK) ON o.OpportunityId = ff.OpportunityId ");
            sbSqlStatement.Append("WHERE  ff.OpportunityFixedFeeId = @OpportunityFixedFeeId ");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(database, sbSqlStatement.ToString()))
            {
                database.AddInParameter(dbCommand, "@OpportunityFixedFeeId", DbType.Guid, criteria.Value);
                using (CPSafeDataReader reader = new CPSafeDataReader(database.ExecuteReader(dbCommand)))
                {
                    // Only the first row is read. Zero rows end the fetch with
                    // RecordNotFoundException before any property is loaded.
                    if (reader.Read())
                    {
                        Fetch(reader);
                    }
                    else
                    {
                        throw new RecordNotFoundException();
                    }
                }
            }
            BusinessRules.CheckRules();
        }

        private void Fetch(CPSafeDataReader reader)
        {

            // use LoadProperty when loading properties, because we do not want to trigger any rules
            LoadProperty(OpportunityFixedFeeIdProperty, reader.GetGuid("OpportunityFixedFeeId"));
            // LoadProperty sets values without running rules or marking the object dirty. Rules
            // run once at the end of each fetch method.
            LoadProperty(OpportunityIdProperty, reader.GetGuid("OpportunityId"));
            LoadProperty(DescriptionProperty, reader.GetString("Description"));
            LoadProperty(FixedFeeDateProperty, reader.GetSmartDate("FixedFeeDate"));
            LoadProperty(FixedFeeAmountProperty, reader.GetDecimal("FixedFeeAmount"));
            // The Original* snapshots are filled from the same columns as the current values.
            // Right after a fetch, FFDateAndFFAmountRule therefore sees no change and passes on
            // its last branch.
            LoadProperty(OriginalFixedFeeDateProperty, reader.GetSmartDate("FixedFeeDate"));
            LoadProperty(OriginalFixedFeeAmountProperty, reader.GetDecimal("FixedFeeAmount"));
            LoadProperty(CapitalProperty, reader.GetBoolean("Capital"));
            LoadProperty(ManualRecordProperty, reader.GetBoolean("ManualRecord"));
            LoadProperty(DistributeEvenlyProperty, reader.GetBoolean("DistributeEvenly"));
            LoadProperty(UserActionProperty, reader.GetString("UserAction"));
            LoadProperty(UserResourceIdProperty, reader.GetGuid("UserResourceId"));
            LoadProperty(RowNumProperty, reader.GetInt32("RowNum"));
            LoadProperty(CommentsProperty, reader.GetString("Comments"));
            LoadProperty(IsLinkedToFundingSourceProperty, reader.GetBoolean("IsLinkedToFundingSource"));
            // Reading with GetNullableGuid keeps a null from the outer join as null instead of
            // Guid.Empty. A null here skips fiscal-period saving in Child_Insert and Child_Update.
            LoadProperty(FPBillingOfficeIdProperty, reader.GetNullableGuid("FPBillingOfficeId"));
        }
        #endregion

        #region Data Access - Insert


        /// <summary>
        /// Insert data to OpportunityWrkFixedFees table
        /// </summary>
        /// <param name="tx">Transaction</param>
        private void InsertOpportunityWrkFixedFees(DbTransaction tx)
        {
            // Writes the row from the current property values inside the caller's transaction.
            // Child_Insert calls it after shifting RowNum, so the target position is free when the
            // row lands there.
            SqlDatabase dBase = CPUtilities.CreateDatabase();

            StringBuilder sbSQL = new StringBuilder();
            sbSQL.Append("INSERT INTO  [OpportunityWrkFixedFees] (");
            sbSQL.Append("             OpportunityFixedFeeId ");
            sbSQL.Append("            ,OpportunityId ");
            sbSQL.Append("            ,Description ");
            sbSQL.Append("            ,FixedFeeDate ");
            sbSQL.Append("            ,FixedFeeAmount ");
            sbSQL.Append("            ,Capital ");
            sbSQL.Append("            ,ManualRecord ");
            sbSQL.Append("            ,DistributeEvenly ");
            sbSQL.Append("            ,UserAction ");
            sbSQL.Append("            ,UserResourceId ");
            sbSQL.Append("            ,RowNum ");
            sbSQL.Append("            ,Comments ");
            sbSQL.Append("            ,IsLinkedToFundingSource ");
            sbSQL.Append(") VALUES (");
            sbSQL.Append("             @OpportunityFixedFeeId ");
            sbSQL.Append("            ,@OpportunityId ");
            sbSQL.Append("            ,@Description ");
            sbSQL.Append("            ,@FixedFeeDate ");
            sbSQL.Append("            ,@FixedFeeAmount ");
            sbSQL.Append("            ,@Capital ");
            sbSQL.Append("            ,@ManualRecord ");
            sbSQL.Append("            ,@DistributeEvenly ");
            sbSQL.Append("            ,@UserAction ");
            sbSQL.Append("            ,@UserResourceId ");
            sbSQL.Append("            ,@RowNum ");
            sbSQL.Append("            ,@Comments ");
            sbSQL.Append("            ,@IsLinkedToFundingSource ");
            sbSQL.Append(")");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(dBase, sbSQL.ToString()))
            {
                dbCommand.Connection = tx.Connection;
                dbCommand.Transaction = tx;

                dBase.AddInParameter(dbCommand, "@OpportunityFixedFeeId", DbType.Guid, ReadProperty(OpportunityFixedFeeIdProperty));
                dBase.AddInParameter(dbCommand, "@OpportunityId", DbType.Guid, ReadProperty(OpportunityIdProperty));
                dBase.AddInParameter(dbCommand, "@Description", DbType.String, ReadProperty(DescriptionProperty));
                // For an empty SmartDate, DBValue gives DBNull.Value, so an empty date is stored
                // as NULL.
                dBase.AddInParameter(dbCommand, "@FixedFeeDate", DbType.DateTime, ReadProperty(FixedFeeDateProperty).DBValue);
                dBase.AddInParameter(dbCommand, "@FixedFeeAmount", DbType.Decimal, ReadProperty(FixedFeeAmountProperty));
                dBase.AddInParameter(dbCommand, "@Capital", DbType.Boolean, ReadProperty(CapitalProperty));
                dBase.AddInParameter(dbCommand, "@ManualRecord", DbType.Boolean, ReadProperty(ManualRecordProperty));
                dBase.AddInParameter(dbCommand, "@DistributeEvenly", DbType.Boolean, ReadProperty(DistributeEvenlyProperty));
                // UserAction is written as "I" whatever the property holds, so every newly
                // inserted row is marked as an insert.
                dBase.AddInParameter(dbCommand, "@UserAction", DbType.AnsiString, "I");
                dBase.AddInParameter(dbCommand, "@UserResourceId", DbType.Guid, ReadProperty(UserResourceIdProperty));
                dBase.AddInParameter(dbCommand, "@RowNum", DbType.Int32, ReadProperty(RowNumProperty));
                dBase.AddInParameter(dbCommand, "@Comments", DbType.String, ReadProperty(CommentsProperty));
                dBase.AddInParameter(dbCommand, "@IsLinkedToFundingSource", DbType.Boolean, ReadProperty(IsLinkedToFundingSourceProperty));

                dbCommand.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Saves Fiscal Period Data for the "Copy Fixed Fee" feature
        /// </summary>
        /// <remarks>
        /// Save the copied Fixed Fee's fiscal periods entries
        /// </remarks>
        /// <param name="tx"></param>
        /// <param name="criteria"></param>
        private void SaveFixedFeeFiscalPeriods(DbTransaction tx, CriteriaCopyFixedFee criteria)
        {

            // Used only by the copy path. The procedure gets the opportunity id, the source and
            // new fee ids, and item type "F".
            SqlDatabase dBase = CPUtilities.CreateDatabase();
            using (DbCommand dbCommand = CPUtilities.GetStoredProcCommand(dBase, "Opp_CopyItemsTmpFiscalPeriods"))
            {
                dbCommand.Connection = tx.Connection;
                dbCommand.Transaction = tx;

                dBase.AddInParameter(dbCommand, "@OpportunityId", DbType.Guid, criteria.OpportunityId);
                dBase.AddInParameter(dbCommand, "@SourceItemId", DbType.Guid, criteria.WrkFixedFeeEntityId);
                dBase.AddInParameter(dbCommand, "@NewItemId", DbType.Guid, criteria.NewWrkFixedFeeEntityId);
                dBase.AddInParameter(dbCommand, "@ItemType", DbType.String, "F");
                dbCommand.ExecuteNonQuery();
            }
        }



        private void SaveFixedFeeFiscalPeriods(DbTransaction tx)
        {

            SqlDatabase dBase = CPUtilities.CreateDatabase();
            using (DbCommand dbCommand = CPUtilities.GetStoredProcCommand(dBase, "Opp_SaveTmpFFFiscalPeriods"))
            {
                dbCommand.Connection = tx.Connection;
                dbCommand.Transaction = tx;

                dBase.AddInParameter(dbCommand, "@OpportunityId", DbType.Guid, ReadProperty(OpportunityIdProperty));
                dBase.AddInParameter(dbCommand, "@OpportunityFixedFeeId", DbType.Guid, ReadProperty(OpportunityFixedFeeIdProperty));
                // Both callers check FPBillingOfficeId.HasValue first, so a non-null Guid is
                // passed.
                dBase.AddInParameter(dbCommand, "@FPBillingOfficeId", DbType.Guid, ReadProperty(FPBillingOfficeIdProperty));
                dBase.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, ReadProperty(UserResourceIdProperty));
                dBase.AddInParameter(dbCommand, "@bAddPastFP", DbType.Int32, ReadProperty(EditPastFiscalProperty));
                dbCommand.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Inserts a new <see cref="T:Albezo.BusinessServices.Opportunity.WrkFixedFeesEntity" /> object in the database.
        /// </summary>
        /// <param name="tx">The Transaction.</param>
        protected void Child_Insert(DbTransaction tx)
        {
            // Order: shift RowNum, insert the row, optionally save fiscal periods, then update
            // children, all in tx. Example: the user's rows 1, 2, 3 and a new RowNum of 2 become
            // 1, 3, 4, and the new row is inserted as 2. With RowNum left at 0, every row of that
            // user and opportunity moves up.
            SqlDatabase dBase = CPUtilities.CreateDatabase();
            StringBuilder sbSQL = new StringBuilder();
            sbSQL.Append("UPDATE OpportunityWrkFixedFees SET RowNum = RowNum+1 ");
            sbSQL.Append("WHERE OpportunityId= @OpportunityId AND UserResourceId = @UserResourceId AND RowNum >= @RowNum ");


            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(dBase, sbSQL.ToString()))
            {
                dbCommand.Connection = tx.Connection;
                dbCommand.Transaction = tx;

                dBase.AddInParameter(dbCommand, "@OpportunityId", DbType.Guid, ReadProperty(OpportunityIdProperty));
                dBase.AddInParameter(dbCommand, "@UserResourceId", DbType.Guid, ReadProperty(UserResourceIdProperty));
                dBase.AddInParameter(dbCommand, "@RowNum", DbType.Int32, ReadProperty(RowNumProperty));
                dbCommand.ExecuteNonQuery();
            }

            // insert fixed fee row
            InsertOpportunityWrkFixedFees(tx);

            // Both conditions use the in-memory values, so a billing office alone does not save
            // fiscal periods.
            if (ReadProperty(FPBillingOfficeIdProperty).HasValue && ReadProperty(DistributeEvenlyProperty))
            {
                //add/Update the fiscal periods
                SaveFixedFeeFiscalPeriods(tx);
            }

            // Passes tx to any child objects in the FieldManager. None of the properties
            // registered in this class is a child object.
            FieldManager.UpdateChildren(tx);
        }

        /// <summary>
        /// Inserts a new <see cref="T:Albezo.BusinessServices.Opportunity.WrkFixedFeesEntity" /> object in the database.
        /// </summary>
        protected override void DataPortal_Insert()
        {
            //Begin a transaction
            SqlDatabase dBase = CPUtilities.CreateDatabase();
            // Gives a stand-alone save its own transaction. A parent collection can instead call
            // Child_Insert with its own tx.
            using (SqlConnection connection = (SqlConnection)dBase.CreateConnection())
            {
                connection.Open();
                DbTransaction tx = connection.BeginTransaction();
                try
                {
                    // Upate database within a transaction
                    Child_Insert(tx);
                    // Commit and rollback cover the RowNum shift, the insert and the fiscal-period
                    // procedure as one unit.
                    tx.Commit();
                }
                catch (Exception)
                {
                    tx.Rollback();
                    throw;
                }
                // Skipped on the exception path, and disposing the connection at the end of the
                // using block closes it then.
                connection.Close();
            }
        }
        #endregion

        #region Data Access - Update


        /// <summary>
        /// Updates data to OpportunityWrkFixedFees table
        /// </summary>
        /// <param name="tx">Transaction</param>
        protected void Child_Update(DbTransaction tx)
        {
            // The WHERE matches both the fee id and UserResourceId, so an object whose
            // UserResourceId differs from the stored row updates nothing and raises no error.
            // RowNum is written as given, and other rows are not shifted.
            SqlDatabase dBase = CPUtilities.CreateDatabase();

            StringBuilder sbSQL = new StringBuilder();
            sbSQL.Append("UPDATE  [OpportunityWrkFixedFees] ");
            sbSQL.Append("SET     OpportunityId = @OpportunityId ");
            sbSQL.Append("       ,Description = @Description ");
            sbSQL.Append("       ,FixedFeeDate = @FixedFeeDate ");
            sbSQL.Append("       ,FixedFeeAmount = @FixedFeeAmount ");
            sbSQL.Append("       ,Capital = @Capital ");
            sbSQL.Append("       ,ManualRecord = @ManualRecord ");
            sbSQL.Append("       ,DistributeEvenly = @DistributeEvenly ");
            sbSQL.Append("       ,UserAction = @UserAction ");
            sbSQL.Append("       ,RowNum = @RowNum ");
            sbSQL.Append("       ,Comments = @Comments ");
            sbSQL.Append("       ,IsLinkedToFundingSource = @IsLinkedToFundingSource ");
            sbSQL.Append("WHERE   OpportunityFixedFeeId = @OpportunityFixedFeeId ");
            sbSQL.Append("AND     UserResourceId = @UserResourceId ");

            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(dBase, sbSQL.ToString()))
            {
                dbCommand.Connection = tx.Connection;
                dbCommand.Transaction = tx;

                //Add the updated by and Action variables
                string sUserAction = ReadProperty(UserActionProperty);
                // The stored action code is kept, and only a null or empty value becomes "U".
                // Example: a row fetched with "I" is written back as "I", while one with "" is
                // written as "U".
                string sTempAction = sUserAction;
                sTempAction = string.IsNullOrEmpty(sUserAction) ? "U" : sTempAction;

                dBase.AddInParameter(dbCommand, "@OpportunityFixedFeeId", DbType.Guid, ReadProperty(OpportunityFixedFeeIdProperty));
                dBase.AddInParameter(dbCommand, "@OpportunityId", DbType.Guid, ReadProperty(OpportunityIdProperty));
                dBase.AddInParameter(dbCommand, "@Description", DbType.String, ReadProperty(DescriptionProperty));
                dBase.AddInParameter(dbCommand, "@FixedFeeDate", DbType.DateTime, ReadProperty(FixedFeeDateProperty).DBValue);
                dBase.AddInParameter(dbCommand, "@FixedFeeAmount", DbType.Decimal, ReadProperty(FixedFeeAmountProperty));
                dBase.AddInParameter(dbCommand, "@Capital", DbType.Boolean, ReadProperty(CapitalProperty));
                dBase.AddInParameter(dbCommand, "@ManualRecord", DbType.Boolean, ReadProperty(ManualRecordProperty));
                dBase.AddInParameter(dbCommand, "@DistributeEvenly", DbType.Boolean, false); // Unmapped Here A
                dBase.AddInParameter(dbCommand, "@UserAction", DbType.AnsiString, sTempAction);
                dBase.AddInParameter(dbCommand, "@UserResourceId", DbType.Guid, ReadProperty(UserResourceIdProperty));
                dBase.AddInParameter(dbCommand, "@RowNum", DbType.Int32, ReadProperty(RowNumProperty));
                dBase.AddInParameter(dbCommand, "@Comments", DbType.String, ReadProperty(CommentsProperty));
                dBase.AddInParameter(dbCommand, "@IsLinkedToFundingSource", DbType.Boolean, ReadProperty(IsLinkedToFundingSourceProperty));

                dbCommand.ExecuteNonQuery();
            }
            //if fiscal period and distribute evenly are checked then we need to save them
            if (ReadProperty(FPBillingOfficeIdProperty).HasValue && ReadProperty(DistributeEvenlyProperty))
            {
                // The condition reads the in-memory DistributeEvenly and FPBillingOfficeId, not
                // what was just written to the row.
                SaveFixedFeeFiscalPeriods(tx);
            }

            FieldManager.UpdateChildren(tx);
        }

        /// <summary>
        /// Updates a <see cref="T:Albezo.BusinessServices.Opportunity.WrkFixedFeesEntity" /> object in the database.
        /// </summary>
        protected override void DataPortal_Update()
        {
            //Begin a transaction
            SqlDatabase dBase = CPUtilities.CreateDatabase();
            // Gives a stand-alone update its own transaction, the same way DataPortal_Insert does.
            using (SqlConnection connection = (SqlConnection)dBase.CreateConnection())
            {
                connection.Open();
                DbTransaction tx = connection.BeginTransaction();
                try
                {
                    // Upate database within a transaction
                    Child_Update(tx);
                    tx.Commit();
                }
                catch (Exception)
                {
                    tx.Rollback();
                    throw;
                }
                connection.Close();
            }
        }
        #endregion

        #region Data Access - DeleteSelf

        /// <summary>
        /// This method deletes all the unsubmitted/tmp record for fixed fee from DB using specific SP
        /// </summary>
        /// <param name="tx">The Transaction.</param> 
        protected void Child_DeleteSelf(DbTransaction tx)
        {
            // The procedure gets its ids from the object's properties. DataPortal_Delete loads
            // them from its criteria first, so this method works both for a fetched object and for
            // an id-only delete.
            SqlDatabase dBase = CPUtilities.CreateDatabase();

            // this method deletes tmp Fee entries from the DB
            using (DbCommand dbCommand = CPUtilities.GetStoredProcCommand(dBase, "Opp_DeleteTmpFixedFeeTables"))
            {
                dbCommand.Connection = tx.Connection;
                dbCommand.Transaction = tx;

                dBase.AddInParameter(dbCommand, "@OpportunityId", DbType.Guid, ReadProperty(OpportunityIdProperty));
                dBase.AddInParameter(dbCommand, "@OpportunityFixedFeeId", DbType.Guid, ReadProperty(OpportunityFixedFeeIdProperty));
                dBase.AddInParameter(dbCommand, "@UserId", DbType.Guid, ReadProperty(UserResourceIdProperty));

                dbCommand.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Method to delete unsubmitted/temp record for an entry.
        /// </summary>
        protected override void DataPortal_DeleteSelf()
        {
            //Begin a transaction
            SqlDatabase dBase = CPUtilities.CreateDatabase();
            // Gives self-deletion its own transaction around Child_DeleteSelf. An exception is
            // rethrown after the rollback.
            using (SqlConnection connection = (SqlConnection)dBase.CreateConnection())
            {
                connection.Open();
                DbTransaction tx = connection.BeginTransaction();
                try
                {
                    // Upate database within a transaction
                    Child_DeleteSelf(tx);
                    tx.Commit();
                }
                catch (Exception)
                {
                    tx.Rollback();
                    throw;
                }
                connection.Close();
            }
        }
        #endregion

        #region Data Access - Delete


        /// <summary>
        /// Deletes a <see cref="T:Albezo.BusinessServices.Opportunity.WrkFixedFeesEntity" /> object from the database.
        /// </summary>
        /// <param name="criteria">The criteria.</param>
        protected void DataPortal_Delete(CriteriaDeleteWrkFixedFee criteria)
        {
            /* Standard CSLA delete routine */
            LoadProperty(OpportunityIdProperty, criteria.OpportunityId);
            // The ids go into this instance because DataPortal_DeleteSelf and Child_DeleteSelf
            // read them with ReadProperty rather than taking parameters.
            LoadProperty(OpportunityFixedFeeIdProperty, criteria.WrkFixedFeeEntityId);
            LoadProperty(UserResourceIdProperty, criteria.UserId);

            // Reuses the self-delete path, so DeleteWrkFixedFees and a marked-deleted save both
            // reach Opp_DeleteTmpFixedFeeTables.
            DataPortal_DeleteSelf();
        }

        #region Custom method(s)
        /// <summary>
        /// Initiates the Removal of the FixedFee child object.
        /// F_Opp4 :FixedFeeCollection.DeleteFixedFeeFromNSave
        /// </summary>
        public override void Delete()
        {
            // Switching the rule set means only the rules registered as "DeleteRule" run. The
            // previous rule set is restored afterwards.
            string previousRuleSet = BusinessRules.RuleSet;
            BusinessRules.RuleSet = "DeleteRule";
            BusinessRules.CheckRules();
            // The count is taken while the "DeleteRule" set is active. Restoring the old rule set
            // afterwards does not re-run rules.
            bool canDelete = this.BrokenRulesCollection.Count == 0;
            BusinessRules.RuleSet = previousRuleSet;
            // When a rule is broken, the method returns without marking the object deleted and
            // throws nothing, so callers must check IsDeleted or BrokenRulesCollection to detect
            // it.
            if (canDelete)
            {
                // In CSLA this only marks the object for deletion. The database delete happens on
                // a later save, through DataPortal_DeleteSelf or a parent's Child_DeleteSelf.
                base.Delete();
            }
        }
        #endregion

        #endregion

        #region PropertyHasChanged
        /// <summary>
        /// PropertyHasChanged
        /// </summary>
        protected override void PropertyHasChanged(IPropertyInfo property)
        {
            // The base call runs the usual property-level rules first. The switch then adds
            // object-level checks for the two properties that FFDateAndFFAmountRule compares.
            base.PropertyHasChanged(property);

            string propertyName = property.Name;
            switch (propertyName)
            {
                // The cases match on the property name string, so renaming FixedFeeAmount or
                // FixedFeeDate without updating these strings stops the object-level re-check.
                case "FixedFeeAmount":
                case "FixedFeeDate":
                    // This property is used by a few rules so that the messages are
                    // populated and/or cleared when the other property(ies) are set.
                    // This line mimics the V4 behavior.
                    BusinessRules.CheckObjectRules();
                    break;
                default:
                    break;
            }

        }
        #endregion

        #region Rule classes

        /// <summary>
        /// Checks that a changed fixed fee does not fall into a closed fiscal period.
        /// </summary>
        private class FFDateAndFFAmountRule : CPBusinessRule
        {
            /// <summary>
            /// Message id for a change that touches a date before the current fiscal period start.
            /// The rule also uses 71243 when only the new date is before that start.
            /// </summary>
            private const string DEFAULT_PAGECONTENTID = "71242";

            /// <summary>
            /// This two-argument form fixes the page content id to the default and the API error
            /// code to -9. AddRules passes a null primary property, so the error is attached to the
            /// object.
            /// </summary>
            public FFDateAndFFAmountRule(IPropertyInfo primaryProperty, string fieldCaption)
                : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, -9)
            {
            }

            public FFDateAndFFAmountRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
            }

            /// <summary>
            /// No billing office, or EditPastFiscal set, means valid. Otherwise let S be the
            /// current fiscal-period start. Example: original amount 100 and date S-5, new amount
            /// 120 with the same date fails on the first branch with 71242. Same amount, with the
            /// date moved from S+5 to S-3, fails with 71243. Unchanged values pass.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                WrkFixedFeesEntity target = (WrkFixedFeesEntity)context.Target;
                bool isValid = false;
                string pageContentId = string.Empty;

                if (target.FPBillingOfficeId.HasValue && target.FPBillingOfficeId.Value != Guid.Empty)
                {
                    // The fiscal dates are looked up as soon as a billing office is set, before
                    // EditPastFiscal is checked.
                    OpportunityCommand fiscalDates = OpportunityCommand.GetCurrentFiscalDates(target.FPBillingOfficeId.Value);
                    if (target.EditPastFiscal)
                    {
                        isValid = true;
                    }
                    else
                    {
                        SmartDate currentFPStartDate = fiscalDates.CurrentFPStartDate;
                        SmartDate fixedFeeDate = target.FixedFeeDate;
                        decimal fixedFeeAmount = target.FixedFeeAmount;

                        // An amount change counts against a date before S even if the date itself
                        // did not change.
                        if (fixedFeeAmount != target.OriginalFixedFeeAmount && fixedFeeDate < currentFPStartDate)
                        {
                            pageContentId = DEFAULT_PAGECONTENTID;
                        }
                        else if (target.OriginalFixedFeeAmount != fixedFeeAmount || fixedFeeDate != target.OriginalFixedFeeDate)
                        {
                            // An empty original date, as on a new object, skips this branch, so
                            // only the new date is tested against S.
                            if (!target.OriginalFixedFeeDate.IsEmpty && target.OriginalFixedFeeDate < currentFPStartDate)
                            {
                                pageContentId = DEFAULT_PAGECONTENTID;
                            }
                            else if (target.FixedFeeDate < currentFPStartDate)
                            {
                                // A different message id is used when only the new date, not the
                                // original one, lies before S.
                                pageContentId = "71243";
                            }
                            else
                            {
                                isValid = true;
                            }
                        }
                        else
                        {
                            isValid = true;
                        }
                    }
                }
                else
                {
                    isValid = true;
                }

                if (!isValid)
                {
                    // The message is looked up by the id chosen above and added with no property,
                    // so it appears as an object-level broken rule.
                    string message = PageContentNameValueList.GetStrings(pageContentId).GetPageContentValue(pageContentId);
                    context.AddErrorResult(message);
                }
            }
        }

        /// <summary>
        /// Checks that the fixed fee date lies within the billing office date range.
        /// </summary>
        private class FFDateWithinBODateRangeRule : CPBusinessRule
        {
            /// <summary>
            /// Default message id for a date outside the billing office's start and end dates.
            /// </summary>
            private const string DEFAULT_PAGECONTENTID = "99909";

            public FFDateWithinBODateRangeRule(IPropertyInfo primaryProperty, string fieldCaption)
                : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, -9)
            {
                // Declaring the primary property as input makes its value available through
                // context.InputPropertyValues in Execute.
                InputProperties = new List<IPropertyInfo>() { primaryProperty };
            }

            /// <summary>
            /// The argument order here is caption, then page content id. The other rule classes'
            /// four-argument constructors take the page content id first.
            /// </summary>
            public FFDateWithinBODateRangeRule(IPropertyInfo primaryProperty, string fieldCaption, string pageContentId, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
                InputProperties = new List<IPropertyInfo>() { primaryProperty };
            }

            /// <summary>
            /// Passes when no billing office is set. Otherwise the date text must be non-empty, and
            /// the parsed date must lie within the billing office start and end dates, both ends
            /// included.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                WrkFixedFeesEntity target = (WrkFixedFeesEntity)context.Target;
                bool isValid = false;

                if (target.FPBillingOfficeId.HasValue && target.FPBillingOfficeId.Value != Guid.Empty)
                {
                    OpportunityCommand billingOfficeDates = OpportunityCommand.GetBillingOfficeDates(target.FPBillingOfficeId.Value);
                    SmartDate startDate = billingOfficeDates.StartDate;
                    SmartDate endDate = billingOfficeDates.EndDate;
                    // The SmartDate is read as text, so an empty SmartDate gives an empty string
                    // and fails as invalid when a billing office is set.
                    string value = context.InputPropertyValues[this.PrimaryProperty].ToString();

                    if (string.IsNullOrEmpty(value))
                    {
                        isValid = false;
                    }
                    else
                    {
                        DateTime fixedFeeDate;
                        // If parsing fails, fixedFeeDate keeps DateTime.MinValue, and that value
                        // goes into the range check.
                        DateTime.TryParse(value, out fixedFeeDate);
                        // Both ends are inclusive. A fee dated exactly on the billing office start
                        // or end date passes.
                        isValid = new SmartDate(fixedFeeDate) >= startDate && new SmartDate(fixedFeeDate) <= endDate;
                    }
                }
                else
                {
                    isValid = true;
                }

                if (!isValid)
                {
                    // The message id comes from the base PageContentId set by the constructor, and
                    // the error is attached to the date property.
                    string message = PageContentNameValueList.GetStrings(PageContentId).GetPageContentValue(PageContentId);
                    context.AddErrorResult(this.PrimaryProperty, message);
                }
            }
        }

        /// <summary>
        /// Prevents deleting a fixed fee that is associated with a service.
        /// </summary>
        private class CanbeDeletedRule : CPBusinessRule
        {
            /// <summary>
            /// Message id shared with DeleteWrkFixedFees, which throws the same text when the fee
            /// is tied to a service.
            /// </summary>
            private const string DEFAULT_PAGECONTENTID = "71097";

            public CanbeDeletedRule(IPropertyInfo primaryProperty, string fieldCaption)
                : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, -9)
            {
            }

            public CanbeDeletedRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
            }

            protected override void Execute(IRuleContext context)
            {
                WrkFixedFeesEntity target = (WrkFixedFeesEntity)context.Target;
                // This is the same service check DeleteWrkFixedFees makes, keyed by
                // OpportunityFixedFeeId. Because the rule lives only in the "DeleteRule" set, the
                // command runs only while Delete checks rules.
                if (OpportunityCommand.IsFixedFeeAssociatedToService(target.OpportunityFixedFeeId).bReturn)
                {
                    // The message is added with no property, so Delete sees it in
                    // BrokenRulesCollection and does not call base.Delete.
                    string message = PageContentNameValueList.GetStrings(PageContentId).GetPageContentValue(PageContentId);
                    context.AddErrorResult(message);
                }
            }
        }

        #endregion


    }
}
