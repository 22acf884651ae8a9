/*
 * Represents one dated entry in a billing rate's history as a CSLA child object: billing and cost
 * rates with their currencies, a discount, an effective date, an active flag and audit fields. A
 * parent list builds items through GetItem, which hands a data reader to Child_Fetch and then
 * Fetch. New items are built through Child_Create. When the parent saves, Child_Insert or
 * Child_Update writes the row through a stored procedure, taking customer, engagement, role and
 * resource values from the owning BillingRateEntity two levels up. Validation combines rules from
 * metadata with three nested rules that bound the billing, cost and overtime cost rates.
 */
using Albezo.BusinessServices.Engagement;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.Shared.CommandObjects;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using Csla;
using Csla.Core;
using Csla.Rules;
using Albezo.CommonServices.MetaDataV2;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.Globalization;


namespace Albezo.BusinessServices.Engagement
{
    /// <summary>
    /// Serializable so CSLA can move the object across the data portal; it exposes field metadata
    /// through IMetadata.
    /// </summary>
    [Serializable()]
    public class BillingRateHistoryEntity : CPBusinessBase<BillingRateHistoryEntity>, IMetadata
    {
        
        #region Metadata

        /// <summary>
        /// Built on each get by asking a new MetadataCache for the entry keyed "BillingRateEntity",
        /// so this entity reads the same metadata key as the billing rate entity.
        /// </summary>
        public MetaDataEntityList MetaData
       {
          get
          {
             return new MetadataCache().Get("BillingRateEntity");
          }
       }

       #endregion Metadata

        #region Properties

        /// <summary>
        /// Each static PropertyInfo registers a managed field with CSLA. The public setters go
        /// through SetProperty, which runs the rules tied to that property and marks the object
        /// dirty. Fetch and the insert and update methods use LoadProperty, which does neither.
        /// </summary>
        public static readonly PropertyInfo<System.Guid> BillingRatesEffectiveDatesIDProperty = RegisterProperty<System.Guid>(c => c.BillingRatesEffectiveDatesID);
        public System.Guid BillingRatesEffectiveDatesID
        {
            get
            {
                return GetProperty(BillingRatesEffectiveDatesIDProperty);
            }
            set
            {
                SetProperty(BillingRatesEffectiveDatesIDProperty, value);
            }
        }

        public static readonly PropertyInfo<System.Guid> BillingRateIdProperty = RegisterProperty<System.Guid>(c => c.BillingRateId);
        public System.Guid BillingRateId
        {
            get
            {
                return GetProperty(BillingRateIdProperty);
            }
            set
            {
                SetProperty(BillingRateIdProperty, value);
            }
        }

        public static readonly PropertyInfo<System.Guid> BillingOfficeIdProperty = RegisterProperty<System.Guid>(c => c.BillingOfficeId);
        public System.Guid BillingOfficeId
        {
            get
            {
                return GetProperty(BillingOfficeIdProperty);
            }
            set
            {
                SetProperty(BillingOfficeIdProperty, value);
            }
        }

        public static readonly PropertyInfo<decimal> NegotiatedRateProperty = RegisterProperty<decimal>(c => c.NegotiatedRate);
        public decimal NegotiatedRate
        {
            get
            {
                return GetProperty(NegotiatedRateProperty);
            }
            set
            {
                SetProperty(NegotiatedRateProperty, value);
            }
        }

        /// <summary>
        /// Maps to DiscountPercentage in both the fetched row and the insert parameters.
        /// </summary>
        public static readonly PropertyInfo<decimal?> DiscountProperty = RegisterProperty<decimal?>(c => c.Discount);
        public decimal? Discount
        {
            get
            {
                return GetProperty(DiscountProperty);
            }
            set
            {
                SetProperty(DiscountProperty, value);
            }
        }

        /// <summary>
        /// A currency code paired with its description. Fetch fills both from Currency and
        /// CurrencyDescription, and only the code (DBValue) is sent on insert.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<string>> BillingCurrencyProperty = RegisterProperty<IdentityField<string>>(c => c.BillingCurrency);
        public IdentityField<string> BillingCurrency
        {
            get
            {
                return GetProperty(BillingCurrencyProperty);
            }
            set
            {
                SetProperty(BillingCurrencyProperty, value);
            }
        }

        public static readonly PropertyInfo<decimal> CostRateProperty = RegisterProperty<decimal>(c => c.CostRate);
        public decimal CostRate
        {
            get
            {
                return GetProperty(CostRateProperty);
            }
            set
            {
                SetProperty(CostRateProperty, value);
            }
        }

        public static readonly PropertyInfo<IdentityField<string>> CostCurrencyProperty = RegisterProperty<IdentityField<string>>(c => c.CostCurrency);
        public IdentityField<string> CostCurrency
        {
            get
            {
                return GetProperty(CostCurrencyProperty);
            }
            set
            {
                SetProperty(CostCurrencyProperty, value);
            }
        }

        /// <summary>
        /// The overtime cost rate. Its rule allows values up to 999999999.99, one digit wider than
        /// the 99999999.99 limit on CostRate.
        /// </summary>
        public static readonly PropertyInfo<decimal> OTCostRateProperty = RegisterProperty<decimal>(c => c.OTCostRate);
        public decimal OTCostRate
        {
            get
            {
                return GetProperty(OTCostRateProperty);
            }
            set
            {
                SetProperty(OTCostRateProperty, value);
            }
        }

        public static readonly PropertyInfo<SmartDate> EffectiveDateProperty = RegisterProperty<SmartDate>(c => c.EffectiveDate);
        public SmartDate EffectiveDate
        {
            get
            {
                return GetProperty(EffectiveDateProperty);
            }
            set
            {
                SetProperty(EffectiveDateProperty, value);
            }
        }

        public static readonly PropertyInfo<bool> ActiveProperty = RegisterProperty<bool>(c => c.Active);
        public bool Active
        {
            get
            {
                return GetProperty(ActiveProperty);
            }
            set
            {
                SetProperty(ActiveProperty, value);
            }
        }

        public static readonly PropertyInfo<bool> RequestOnlyProperty = RegisterProperty<bool>(c => c.RequestOnly);
        public bool RequestOnly
        {
            get
            {
                return GetProperty(RequestOnlyProperty);
            }
            set
            {
                SetProperty(RequestOnlyProperty, value);
            }
        }

        public static readonly PropertyInfo<string> CommentsProperty = RegisterProperty<string>(c => c.Comments);
        public string Comments
        {
            get
            {
                return GetProperty(CommentsProperty);
            }
            set
            {
                SetProperty(CommentsProperty, value);
            }
        }

        public static readonly PropertyInfo<string> HistoryCommentsProperty = RegisterProperty<string>(c => c.HistoryComments);
        public string HistoryComments
        {
            get
            {
                return GetProperty(HistoryCommentsProperty);
            }
            set
            {
                SetProperty(HistoryCommentsProperty, value);
            }
        }

        /// <summary>
        /// The audit fields have getters only. They change only through LoadProperty: in Fetch, in
        /// Child_Insert for CreatedBy, and in Child_Update for UpdatedBy.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
        public SmartDate CreatedOn
        {
            get
            {
                return GetProperty(CreatedOnProperty);
            }
        }

        public static readonly PropertyInfo<IdentityField<System.Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);
        public IdentityField<Guid> CreatedBy
        {
            get
            {
                return GetProperty(CreatedByProperty);
            }
        }

        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
        public SmartDate UpdatedOn
        {
            get
            {
                return GetProperty(UpdatedOnProperty);
            }
        }

        public static readonly PropertyInfo<IdentityField<System.Nullable<Guid>>> UpdatedByProperty = RegisterProperty<IdentityField<System.Nullable<Guid>>>(p => p.UpdatedBy);
        public IdentityField<System.Nullable<Guid>> UpdatedBy
        {
            get
            {
                return GetProperty(UpdatedByProperty);
            }
        }

        /// <summary>
        /// Fetch sets this to true for every item it loads. Items built through Child_Create keep
        /// the default false.
        /// </summary>
        public static readonly PropertyInfo<bool> bFromDBProperty = RegisterProperty<bool>(c => c.bFromDB);
        public bool bFromDB
        {
            get
            {
                return GetProperty(bFromDBProperty);
            }
            set
            {
                SetProperty(bFromDBProperty, value);
            }
        }

        #endregion Properties

        #region Validation Rules

        /// <summary>
        /// CSLA calls this once per type, so the page content, metadata and caption fetched here
        /// are shared by every instance.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();

            // Page content keys requested together with the metadata. Five of them match message
            // keys used by the nested rules; the other keys those rules use are looked up when the
            // rules fire.
            MobileList<string> stringList = new MobileList<string>(new List<string>() { "99999", "98120", "99998", "90192", "90182", "90194", "90184" });

            //get meta data and page   content 
            var output = BusinessRulesLoaderCommand.Execute(stringList, "BillingRateEntity");
            // One command returns both the page content and the "BillingRateEntity" metadata.
            AddRules(output.PageContent, output.MetaData);
        }

        /// <summary>
        /// Either argument may be null, and each part is skipped on its own. With no metadata, no
        /// metadata rules are added. With no page content, none of the three rate rules are added.
        /// </summary>
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            //Load the MetaData definition rules.
            if (metaData != null)
                metaData.AddMetaDataRules(BusinessRules, FieldManager, CPMetadataMode.Edit);

            if (pc != null)
            {
                BusinessRules.AddRule(new ValidateBillingRateRule(NegotiatedRateProperty, string.Empty, string.Empty, -9));

                // The resource caption is looked up once here and stored in both cost rules. There
                // it fills the message placeholder when the billing office uses resource cost
                // rates.
                string resourceCaption = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Resource").Description;
                BusinessRules.AddRule(new ValidateCostRateRule(CostRateProperty, resourceCaption, string.Empty, -9));
                
                BusinessRules.AddRule(new ValidateOTCostRateRule(OTCostRateProperty, resourceCaption, string.Empty, -9));
            }
        }
        #endregion Validation Rules
        
        #region Constructor

        /// <summary>
        /// Turns off CSLA's IEditableObject handling, so data-binding BeginEdit and CancelEdit
        /// calls neither snapshot nor roll back this child.
        /// </summary>
        public BillingRateHistoryEntity()
        {
            DisableIEditableObject = true;
        }

        #endregion Constructor

        #region Factory Methods

        /// <summary>
        /// FetchChild creates the object and invokes Child_Fetch with the same reader. The reader
        /// must already be positioned on the row to read.
        /// </summary>
        internal static BillingRateHistoryEntity GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<BillingRateHistoryEntity>(reader);
        }

        protected void InitializeLists()
        {

        }

        /// <summary>
        /// RunLocal keeps creation on the calling side rather than sending it through the data
        /// portal. The criteria is not read. Rules are checked so that a blank item shows its
        /// validation state at once.
        /// </summary>
        [RunLocal]
        protected void Child_Create(SingleCriteria<BillingRateHistoryEntity, BillingRateEntity> criteria)
        {
            InitializeIdentityFields();
            InitializeLists();
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Identity fields are initialized before Fetch, so any field not loaded from the row still
        /// holds an initialized value. Rules run once afterwards because LoadProperty does not
        /// trigger them.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeIdentityFields();
            InitializeLists();
            Fetch(reader);
            BusinessRules.CheckRules();
        }

        #endregion Factory Methods

        #region DataAccess

        /// <summary>
        /// Maps column names to properties, and several names differ: BillingRate goes to
        /// NegotiatedRate, DiscountPercentage to Discount, RateStartDate to EffectiveDate, and
        /// Comments to HistoryComments.
        /// </summary>
        private void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(BillingRateIdProperty, reader.GetGuid("BillingRateID"));
            LoadProperty(BillingRatesEffectiveDatesIDProperty, reader.GetGuid("BillingRatesEffectiveDatesID"));
            LoadProperty(BillingOfficeIdProperty, reader.GetGuid("BillingOfficeId"));
            LoadProperty(DiscountProperty, reader.GetDecimal("DiscountPercentage"));
            LoadProperty(NegotiatedRateProperty, reader.GetDecimal("BillingRate"));
            // GetCodeField pairs a code column with its description column; CostCurrency below
            // uses its own pair.
            LoadProperty(BillingCurrencyProperty, reader.GetCodeField("Currency", "CurrencyDescription"));
            LoadProperty(CostRateProperty, reader.GetDecimal("CostRate"));
            LoadProperty(OTCostRateProperty, reader.GetDecimal("OTCostRate"));
            LoadProperty(CostCurrencyProperty, reader.GetCodeField("CostCurrency", "CostCurrencyDescription"));
            LoadProperty(EffectiveDateProperty, reader.GetSmartDate("RateStartDate"));
            LoadProperty(ActiveProperty, reader.GetBoolean("Active"));
            LoadProperty(HistoryCommentsProperty, reader.GetString("Comments"));
            LoadProperty(bFromDBProperty, true);
            // CreatedBy is read as an id plus two name columns; UpdatedBy uses the nullable
            // variant of the same reader.
            LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAltName"));
            LoadProperty(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAltName"));
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
        }

        /// <summary>
        /// Runs when the parent saves a new item. It stamps CreatedBy, asks
        /// BillingRateEntity.GetCost which cost rates apply for the engagement's office, role and
        /// resource, and then calls daBillingRateHistory_Insert on its own connection. Customer,
        /// engagement, rate, resource, role, request-only and office-rate values come from the
        /// owning BillingRateEntity. Rates, currencies, discount, comments, the active flag and the
        /// date come from this item.
        /// </summary>
        protected void Child_Insert()
        {   
            // The logged-in user must be in GlobalContext as a Guid string. A missing entry throws
            // on ToString and a malformed one throws FormatException, both before any database
            // work.
            LoadProperty(CreatedByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            //Get property values from parent
            var engagement = (BillingRateEntity)((BillingRateHistoryEntityList)this.Parent).Parent;
            // engagement is the BillingRateEntity that owns the history list. The casts need this
            // item to sit in a BillingRateHistoryEntityList whose parent is of that type;
            // otherwise they throw InvalidCastException.
            var engagementId = engagement.EngagementId;
            var billingOfficeId = (Guid?)engagement.BillingOfficeId.DBValue;
            decimal costRate = ReadProperty(CostRateProperty);
            string costCurrencyId = (string)ReadProperty(CostCurrencyProperty).DBValue;
            decimal otCostRate = ReadProperty(OTCostRateProperty);
            // An empty role or resource becomes null, so GetCost receives no id instead of an
            // empty value.
            var roleId = !engagement.BillingRoleId.IsEmpty ? (Guid?)engagement.BillingRoleId.DBValue : null;
            var resourceId = !engagement.ResourceId.IsEmpty ? (Guid?)engagement.ResourceId.DBValue : null;
            // GetCost returns an untyped array that is read by position below. Elements 0 and 1
            // feed the resource cost rate and currency, 2 and 3 the role cost rate and currency,
            // and 4 and 5 the resource and role overtime cost rates. Each cast throws if an
            // element has another type or the array is too short.
            Array check = BillingRateEntity.GetCost(engagementId, billingOfficeId, costRate, costCurrencyId, otCostRate, roleId, resourceId);

            var db = CPUtilities.CreateDatabase();
            // The using block disposes the connection on every path, including when the command
            // throws and the Close below is skipped.
            using (var con = (SqlConnection)db.CreateConnection())
            {
                con.Open();
                try
                {
                    using (var cmd = CPUtilities.GetStoredProcCommand(db, "daBillingRateHistory_Insert"))
                    {
                        cmd.Connection = con;

                        // Parameters are added by name, so their order here does not have to match
                        // the procedure's.
                        db.AddInParameter(cmd, "@CustomerId", System.Data.DbType.Guid, engagement.CustomerId);

                        db.AddInParameter(cmd, "@EngagementId", System.Data.DbType.Guid, engagement.EngagementId);

                        db.AddInParameter(cmd, "@BillingRateId", System.Data.DbType.Guid, engagement.BillingRateId);

                        // The resource and role ids are sent as their DBValue from the parent,
                        // while GetCost above received null for empty ones.
                        db.AddInParameter(cmd, "@ResourceId", System.Data.DbType.Guid, engagement.ResourceId.DBValue);

                        db.AddInParameter(cmd, "@BillingRoleId", System.Data.DbType.Guid, engagement.BillingRoleId.DBValue);

                        db.AddInParameter(cmd, "@BillingRate", System.Data.DbType.Decimal, ReadProperty(NegotiatedRateProperty));

                        db.AddInParameter(cmd, "@Currency", System.Data.DbType.String, ReadProperty(BillingCurrencyProperty).DBValue);

                        db.AddInParameter(cmd, "@CostRate", System.Data.DbType.Decimal, ReadProperty(CostRateProperty));

                        db.AddInParameter(cmd, "@CostCurrency", System.Data.DbType.String, ReadProperty(CostCurrencyProperty).DBValue);

                        // RequestOnly comes from the parent, not from this item's own RequestOnly
                        // property.
                        db.AddInParameter(cmd, "@RequestOnly", System.Data.DbType.Boolean, engagement.RequestOnly);

                        db.AddInParameter(cmd, "@BillingOfficeRateId", System.Data.DbType.Guid, engagement.BillingOfficeRateId);

                        //Get what cost rate is going to be used based on the engagement's billing office interface cost UDF or Calculation Method.
                        db.AddInParameter(cmd, "@ResourceCostRate", System.Data.DbType.Decimal, (decimal)check.GetValue(0)); ;
                        db.AddInParameter(cmd, "@ResourceCostCurrency", System.Data.DbType.String, (string)check.GetValue(1));
                        db.AddInParameter(cmd, "@RoleCostRate", System.Data.DbType.Decimal, (decimal)check.GetValue(2));
                        db.AddInParameter(cmd, "@RoleCostCurrency", System.Data.DbType.String, (string)check.GetValue(3));
                        db.AddInParameter(cmd, "@OTCostRate", System.Data.DbType.Decimal, ReadProperty(OTCostRateProperty));
                        db.AddInParameter(cmd, "@ResourceOTCostRate", System.Data.DbType.Decimal, (decimal)check.GetValue(4));
                        db.AddInParameter(cmd, "@RoleOTCostRate", System.Data.DbType.Decimal, (decimal)check.GetValue(5));

                        // Discount is nullable and is passed as it is.
                        db.AddInParameter(cmd, "@DiscountPercentage", System.Data.DbType.Decimal, ReadProperty(DiscountProperty));

                        db.AddInParameter(cmd, "@Comments", System.Data.DbType.String, ReadProperty(HistoryCommentsProperty));

                        db.AddInParameter(cmd, "@Active", System.Data.DbType.Boolean, ReadProperty(ActiveProperty));

                        db.AddInParameter(cmd, "@EffectiveDate", System.Data.DbType.DateTime, ReadProperty(EffectiveDateProperty).DBValue);

                        db.AddInParameter(cmd, "@CreatedBy", System.Data.DbType.Guid, ReadProperty(CreatedByProperty).DBValue);

                        // Nothing is read back, so BillingRatesEffectiveDatesID and the other
                        // fields keep their current values after the insert.
                        cmd.ExecuteNonQuery();
                    }
                }
                catch(Exception e)
                {
                    // When the exception wraps another one, the inner exception is thrown in place
                    // of the wrapper; otherwise the original is rethrown.
                    if (e.InnerException != null)
                        throw e.InnerException;
                    throw;
                }
                // Reached only when the command succeeds.
                con.Close();
            }
        }

        /// <summary>
        /// Writes only the active flag, the request-only flag, the history comments and the
        /// updater, for the row named by BillingRatesEffectiveDatesID. Rates, currencies and the
        /// date are not sent, so changes to them are not stored through this path.
        /// </summary>
        protected void Child_Update()
        {
            // The same GlobalContext requirement as in Child_Insert applies: the entry must
            // convert to a Guid string.
            var updatedId = new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString());
            LoadProperty(UpdatedByProperty, new IdentityField<System.Nullable<Guid>>(updatedId));

            // Only the parent's RequestOnly is read from it here.
            var engagement = (BillingRateEntity)((BillingRateHistoryEntityList)this.Parent).Parent;

            var db = CPUtilities.CreateDatabase();
            using (var con = (SqlConnection)db.CreateConnection())
            {
                con.Open();
                try
                {
                    using (var cmd = CPUtilities.GetStoredProcCommand(db, "daBillingRateHistory_Update"))
                    {
                        cmd.Connection = con;

                        // The key is filled by Fetch, so a row updated this way must first have
                        // been loaded from the database.
                        db.AddInParameter(cmd, "@BillingRatesEffectiveDatesID", System.Data.DbType.Guid, ReadProperty(BillingRatesEffectiveDatesIDProperty));

                        db.AddInParameter(cmd, "@Active", System.Data.DbType.Boolean, ReadProperty(ActiveProperty));

                        db.AddInParameter(cmd, "@RequestOnly", System.Data.DbType.Boolean, engagement.RequestOnly);

                        db.AddInParameter(cmd, "@Comments", System.Data.DbType.String, ReadProperty(HistoryCommentsProperty));

                        db.AddInParameter(cmd, "@UpdatedBy", System.Data.DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);

                        cmd.ExecuteNonQuery();
                    }
                }
                catch(Exception)
                {
                    throw;
                }
                
                con.Close();
            }
        }

        protected void Child_DeleteSelf(DbTransaction tx)
        {
            
        }

        #endregion DataAccess

        /// <summary>
        /// Rejects a NegotiatedRate that is negative or above 99999999.99. The two checks exclude
        /// each other, so at most one error is added. For example, -1 fails the first check, and
        /// 100000000 fails the second, whose message receives the limit as text.
        /// </summary>
        private class ValidateBillingRateRule : CPBusinessRule  
        {
            public ValidateBillingRateRule(IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption2, int apiErrorCode)
                : base(primaryProperty, fieldCaption, fieldCaption2, apiErrorCode)
            {
                InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                // maxVal.ToString() uses the current culture, so the limit shown in the message
                // follows that culture's decimal separator.
                decimal maxVal = 99999999.99M;

                var currentParent = (BillingRateHistoryEntity)context.Target;

                if (currentParent.NegotiatedRate < 0)
                {
                    var pc = PageContentNameValueList.GetStrings(new string[] { "91641" }).GetPageContentValue("91641");

                    context.AddErrorResult(PrimaryProperty, pc);
                }

                if (currentParent.NegotiatedRate > maxVal)
                {
                    var pc = PageContentNameValueList.GetStrings(new string[] { "98120" }).GetPageContentValue("98120", new string[] { maxVal.ToString() });

                    context.AddErrorResult(PrimaryProperty, pc);
                }
            }
        }

        /// <summary>
        /// Rejects a CostRate below 0 or above 99999999.99. It picks one of four messages by the
        /// direction of the error and by whether the item's billing office uses resource cost
        /// rates.
        /// </summary>
        private class ValidateCostRateRule : CPBusinessRule
        {
            public string ResourceCaption { get; private set; }

            public ValidateCostRateRule(IPropertyInfo primaryProperty, string resourceCaption, string fieldCaption2, int apiErrorCode)
                : base(primaryProperty, resourceCaption, fieldCaption2, apiErrorCode )
            {
                InputProperties = new List<IPropertyInfo> { primaryProperty };

                ResourceCaption = resourceCaption;
            }

            protected override void Execute(IRuleContext context)
            {
                decimal maxVal = 99999999.99M;

                var currentParent = (BillingRateHistoryEntity)context.Target;

                // The office lookup runs only for an out-of-range value, so a valid rate needs no
                // call.
                if (currentParent.CostRate < 0 || currentParent.CostRate > maxVal)
                {
                    // Queried with this item's BillingOfficeId each time the rule fires; Found
                    // selects the message that includes the resource caption.
                    var useResourceCostRateCheck = CheckCommand.GetUseResourceCostRate(currentParent.BillingOfficeId);

                    // For example, a CostRate of -5 with Found true gives the negative-rate
                    // message with the caption. A CostRate of 100000000 with Found false gives the
                    // limit message without the caption.
                    if (currentParent.CostRate < 0)
                    {
                        if (useResourceCostRateCheck.Found)
                        {
                            var pc = PageContentNameValueList.GetStrings(new string[] { "90192" }).GetPageContentValue("90192", new string[] { ResourceCaption });

                            context.AddErrorResult(PrimaryProperty, pc);
                        }
                        else
                        {
                            var pc = PageContentNameValueList.GetStrings(new string[] { "90193" }).GetPageContentValue("90193");

                            context.AddErrorResult(PrimaryProperty, pc);
                        }
                    }
                    else
                    {
                        if (useResourceCostRateCheck.Found)
                        {
                            var pc = PageContentNameValueList.GetStrings(new string[] { "90182" }).GetPageContentValue("90182", new string[] { ResourceCaption, maxVal.ToString() });

                            context.AddErrorResult(PrimaryProperty, pc);
                        }
                        else
                        {
                            var pc = PageContentNameValueList.GetStrings(new string[] { "90183" }).GetPageContentValue("90183", new string[] { maxVal.ToString() });

                            context.AddErrorResult(PrimaryProperty, pc);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Same structure as the cost rule, applied to OTCostRate with its own four message keys.
        /// </summary>
        private class ValidateOTCostRateRule : CPBusinessRule
        {
            public string ResourceCaption { get; private set; }

            public ValidateOTCostRateRule(IPropertyInfo primaryProperty, string resourceCaption, string fieldCaption2, int apiErrorCode)
                : base(primaryProperty, resourceCaption, fieldCaption2, apiErrorCode )
            {
                InputProperties = new List<IPropertyInfo> { primaryProperty };

                ResourceCaption = resourceCaption;
            }

            protected override void Execute(IRuleContext context)
            {
                // With this wider limit, an OTCostRate of 500000000 passes here, while the same
                // CostRate fails ValidateCostRateRule.
                decimal maxVal = 999999999.99M;

                var currentParent = (BillingRateHistoryEntity)context.Target;

                // As in the cost rule, the billing office is looked up only when the value is out
                // of range.
                if (currentParent.OTCostRate < 0 || currentParent.OTCostRate > maxVal)
                {
                    var useResourceCostRateCheck = CheckCommand.GetUseResourceCostRate(currentParent.BillingOfficeId);

                    if (currentParent.OTCostRate < 0)
                    {
                        if (useResourceCostRateCheck.Found)
                        {
                            var pc = PageContentNameValueList.GetStrings(new string[] { "90194" }).GetPageContentValue("90194", new string[] { ResourceCaption });

                            context.AddErrorResult(PrimaryProperty, pc);
                        }
                        else
                        {
                            var pc = PageContentNameValueList.GetStrings(new string[] { "90195" }).GetPageContentValue("90195");

                            context.AddErrorResult(PrimaryProperty, pc);
                        }
                    }
                    else
                    {
                        if (useResourceCostRateCheck.Found)
                        {
                            var pc = PageContentNameValueList.GetStrings(new string[] { "90184" }).GetPageContentValue("90184", new string[] { ResourceCaption, maxVal.ToString() });

                            context.AddErrorResult(PrimaryProperty, pc);
                        }
                        else
                        {
                            var pc = PageContentNameValueList.GetStrings(new string[] { "90185" }).GetPageContentValue("90185", new string[] { maxVal.ToString() });

                            context.AddErrorResult(PrimaryProperty, pc);
                        }
                    }
                }
            }
        }
    }
}
