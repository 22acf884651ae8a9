using System;
using System.Data;
using System.Data.Common;
using Csla;
using Csla.Core;
using Csla.Data;
using Csla.Rules;
using System.Data.SqlClient;
using Albezo.CommonServices;
using Microsoft.Practices.EnterpriseLibrary.Data;
using System.Collections.Generic;
using System.Linq;
using MoreLinq;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Shared;
using CommandObjects = Albezo.CommonServices.Shared.CommandObjects;
using System.Linq.Expressions;
using System.Text;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.BO.Rules;

namespace Albezo.BusinessServices.Engagement
{
    /// <summary>
    /// Represents a BillingRateEntity.<br/>
    /// </summary>
    [Serializable()]
    public class BillingRateEntity : CPBusinessBase<BillingRateEntity>, IMetadata
    {
         #region NULLID
        /// <summary>
        /// Parsed into a Guid wherever an identifier is compared; GetCost and GetBillingOfficeRates
        /// send a nullable Guid equal to it down the same branch as null, and GetCost uses it as
        /// the starting value for the cost center and workgroup ids.
        /// </summary>
        private const string NULLID = "00000000-0000-0000-0000-000000000000";
        #endregion

        #region Metadata
        /// <summary>
        /// Get meta-data after cache from database if not exist
        /// </summary>
        public MetaDataEntityList MetaData => new MetadataCache().Get("BillingRateEntity");

        #endregion

        #region Properties

        /// <summary>
        /// CustomerId
        /// </summary>
        public static readonly PropertyInfo<System.Guid> CustomerIdProperty = RegisterProperty<System.Guid>(c => c.CustomerId);
        /// <summary>
        /// Returns the CustomerId
        /// </summary>
        public System.Guid CustomerId
        {
            get
            {
                return GetProperty(CustomerIdProperty);
            }
            set
            {
                // Loaded with LoadProperty by the create handlers and Fetch, so those paths skip
                // rules and change notification; this setter runs them.
                SetProperty(CustomerIdProperty, value);
            }
        }

        /// <summary>
        /// CustomerName
        /// </summary>
        public static readonly PropertyInfo<string> CustomerNameProperty = RegisterProperty<string>(c => c.CustomerName);
        /// <summary>
        /// Returns the CustomerName
        /// </summary>
        public string CustomerName
        {
            get
            {
                return GetProperty(CustomerNameProperty);
            }
            set
            {
                SetProperty(CustomerNameProperty, value);
            }
        }

        /// <summary>
        /// CustomerAltName
        /// </summary>
        public static readonly PropertyInfo<string> CustomerAltNameProperty = RegisterProperty<string>(c => c.CustomerAltName);
        /// <summary>
        /// Returns the CustomerAltName
        /// </summary>
        public string CustomerAltName
        {
            get
            {
                return GetProperty(CustomerAltNameProperty);
            }
            set
            {
                SetProperty(CustomerAltNameProperty, value);
            }
        }

        /// <summary>
        /// EngagementId
        /// </summary>
        public static readonly PropertyInfo<System.Guid> EngagementIdProperty = RegisterProperty<System.Guid>(c => c.EngagementId);
        /// <summary>
        /// Returns the EngagementId
        /// </summary>
        public System.Guid EngagementId
        {
            get
            {
                return GetProperty(EngagementIdProperty);
            }
            set
            {
                // Besides being stored, the engagement id is the key GetCost uses to read the
                // engagement's billing type, overtime percentage, cost center and workgroup on
                // insert.
                SetProperty(EngagementIdProperty, value);
            }
        }

        /// <summary>
        /// EngagementName
        /// </summary>
        public static readonly PropertyInfo<string> EngagementNameProperty = RegisterProperty<string>(c => c.EngagementName);
        /// <summary>
        /// Returns the EngagementName
        /// </summary>
        public string EngagementName
        {
            get
            {
                return GetProperty(EngagementNameProperty);
            }
            set
            {
                SetProperty(EngagementNameProperty, value);
            }
        }

        /// <summary>
        /// EngagementAltName
        /// </summary>
        public static readonly PropertyInfo<string> EngagementAltNameProperty = RegisterProperty<string>(c => c.EngagementAltName);
        /// <summary>
        /// Returns the EngagementAltName
        /// </summary>
        public string EngagementAltName
        {
            get
            {
                return GetProperty(EngagementAltNameProperty);
            }
            set
            {
                SetProperty(EngagementAltNameProperty, value);
            }
        }

        /// <summary>
        /// BillingRateId
        /// </summary>
        public static readonly PropertyInfo<System.Guid> BillingRateIdProperty = RegisterProperty<System.Guid>(p => p.BillingRateId);
        /// <summary>
        /// Returns the BillingRateId
        /// </summary>
        public System.Guid BillingRateId
        {
            get
            {
                return GetProperty(BillingRateIdProperty);
            }
            set
            {
                // Child_Update and Child_Delete key their SQL on this value, and Fetch fills it
                // from the ResourceRateID column rather than a column of the same name.
                SetProperty(BillingRateIdProperty, value);
            }
        }

        /// <summary>
        /// BillingRatesEffectiveDatesId
        /// </summary>
        public static readonly PropertyInfo<System.Guid> BillingRatesEffectiveDatesIdProperty = RegisterProperty<System.Guid>(c => c.BillingRatesEffectiveDatesId);
        /// <summary>
        /// Returns the BillingRatesEffectiveDatesId
        /// </summary>
        public System.Guid BillingRatesEffectiveDatesId
        {
            get
            {
                return GetProperty(BillingRatesEffectiveDatesIdProperty);
            }
            set
            {
                SetProperty(BillingRatesEffectiveDatesIdProperty, value);
            }
        }

        /// <summary>
        /// BillingOfficeId
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Nullable<System.Guid>>> BillingOfficeIdProperty = RegisterProperty<IdentityField<System.Nullable<System.Guid>>>(c => c.BillingOfficeId);
        /// <summary>
        /// Returns the BillingOfficeId
        /// </summary>
        public IdentityField<System.Nullable<System.Guid>> BillingOfficeId
        {
            get
            {
                // The two cost-rate rules read this field; when it is null, or its DBValue prints
                // as an empty string, CostRate and OTCostRate are not range-checked at all.
                return GetProperty(BillingOfficeIdProperty);
            }
            set
            {
                SetProperty(BillingOfficeIdProperty, value);
            }
        }

        /// <summary>
        /// BillingOfficeRateId
        /// </summary>
        public static readonly PropertyInfo<System.Guid> BillingOfficeRateIdProperty = RegisterProperty<System.Guid>(c => c.BillingOfficeRateId);
        /// <summary>
        /// Returns the BillingOfficeRateId
        /// </summary>
        public System.Guid BillingOfficeRateId
        {
            get
            {
                return GetProperty(BillingOfficeRateIdProperty);
            }
            set
            {
                SetProperty(BillingOfficeRateIdProperty, value);
            }
        }

        /// <summary>
        /// BillingRoleId
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Nullable<System.Guid>>> BillingRoleIdProperty = RegisterProperty<IdentityField<System.Nullable<System.Guid>>>(c => c.BillingRoleId);
        /// <summary>
        /// Returns the BillingRoleId
        /// </summary>
        public IdentityField<System.Nullable<System.Guid>> BillingRoleId
        {
            get
            {
                // Its IsEmpty flag, together with ResourceId's, decides
                // ValidateBillingRoleResourceRule; Child_Insert turns it into a nullable Guid for
                // GetCost only when it is not empty, and sends its raw DBValue to the insert
                // procedure.
                return GetProperty(BillingRoleIdProperty);
            }
            set
            {
                // Setting it runs its own rule and then PropertyHasChanged re-checks ResourceId,
                // so an error that asked for one of the two clears on both.
                SetProperty(BillingRoleIdProperty, value);
            }
        }

        /// <summary>
        /// ResourceId
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Nullable<System.Guid>>> ResourceIdProperty = RegisterProperty<IdentityField<System.Nullable<System.Guid>>>(c => c.ResourceId);
        /// <summary>
        /// Returns the ResourceId
        /// </summary>
        public IdentityField<System.Nullable<System.Guid>> ResourceId
        {
            get
            {
                return GetProperty(ResourceIdProperty);
            }
            set
            {
                // Setting it also triggers a re-check of BillingRoleId through PropertyHasChanged;
                // a non-empty value makes GetCost look up resource profile rates instead of
                // billing-office rates only.
                SetProperty(ResourceIdProperty, value);
            }
        }

        /// <summary>
        /// StandardRate
        /// </summary>
        public static readonly PropertyInfo<decimal> StandardRateProperty = RegisterProperty<decimal>(c => c.StandardRate);
        /// <summary>
        /// Returns the StandardRate
        /// </summary>
        public decimal StandardRate
        {
            get
            {
                return GetProperty(StandardRateProperty);
            }
            set
            {
                SetProperty(StandardRateProperty, value);
            }
        }

        /// <summary>
        /// NegotiatedRate
        /// </summary>
        public static readonly PropertyInfo<decimal> NegotiatedRateProperty = RegisterProperty<decimal>(c => c.NegotiatedRate);
        /// <summary>
        /// Returns the NegotiatedRate
        /// </summary>
        public decimal NegotiatedRate
        {
            get
            {
                return GetProperty(NegotiatedRateProperty);
            }
            set
            {
                // Going through SetProperty runs this property's rules and then
                // PropertyHasChanged, which re-checks Discount, CostRate and OTCostRate.
                SetProperty(NegotiatedRateProperty, value);
            }
        }

        /// <summary>
        /// Discount
        /// </summary>
        public static readonly PropertyInfo<System.Nullable<decimal>> DiscountProperty = RegisterProperty<System.Nullable<decimal>>(c => c.Discount);
        /// <summary>
        /// Returns the Discount
        /// </summary>
        public System.Nullable<decimal> Discount
        {
            get
            {
                // Nullable, yet Fetch fills it from DiscountPercentage through GetDecimal on every
                // load, and Child_Insert passes it as @DiscountPercentage.
                return GetProperty(DiscountProperty);
            }
            set
            {
                SetProperty(DiscountProperty, value);
            }
        }

        /// <summary>
        /// BillingCurrency
        /// </summary>
        public static readonly PropertyInfo<string> BillingCurrencyProperty = RegisterProperty<string>(c => c.BillingCurrency);
        /// <summary>
        /// Returns the BillingCurrency
        /// </summary>
        public string BillingCurrency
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

        /// <summary>
        /// CostRate
        /// </summary>
        public static readonly PropertyInfo<decimal> CostRateProperty = RegisterProperty<decimal>(c => c.CostRate);
        /// <summary>
        /// Returns the CostRate
        /// </summary>
        public decimal CostRate
        {
            get
            {
                // The cost typed for this rate; GetCost copies it unchanged into either the
                // resource cost column or the role cost column, depending on the engagement's
                // costRateToUse flag.
                return GetProperty(CostRateProperty);
            }
            set
            {
                SetProperty(CostRateProperty, value);
            }
        }

        /// <summary>
        /// CostCurrency
        /// </summary>
        public static readonly PropertyInfo<string> CostCurrencyProperty = RegisterProperty<string>(c => c.CostCurrency);
        /// <summary>
        /// Returns the CostCurrency
        /// </summary>
        public string CostCurrency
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
        /// OTCostRate
        /// </summary>
        public static readonly PropertyInfo<decimal> OTCostRateProperty = RegisterProperty<decimal>(c => c.OTCostRate);
        /// <summary>
        /// Returns the OTCostRate
        /// </summary>
        public decimal OTCostRate
        {
            get
            {
                return GetProperty(OTCostRateProperty);
            }
            set
            {
                // Like CostRate, it passes unchanged into one of GetCost's overtime columns (index
                // 4 or 5), and a change re-checks the other three rate fields.
                SetProperty(OTCostRateProperty, value);
            }
        }

        /// <summary>
        /// RequestOnly
        /// </summary>
        public static readonly PropertyInfo<bool> RequestOnlyProperty = RegisterProperty<bool>(c => c.RequestOnly);
        /// <summary>
        /// Returns the RequestOnly
        /// </summary>
        public bool RequestOnly
        {
            get
            {
                // The only edited value Child_Update writes back, setting it in three tables in
                // one batch.
                return GetProperty(RequestOnlyProperty);
            }
            set
            {
                SetProperty(RequestOnlyProperty, value);
            }
        }

        /// <summary>
        /// EffectiveDate
        /// </summary>
        public static readonly PropertyInfo<SmartDate> EffectiveDateProperty = RegisterProperty<SmartDate>(c => c.EffectiveDate);
        /// <summary>
        /// Returns the EffectiveDate
        /// </summary>
        public SmartDate EffectiveDate
        {
            get
            {
                // Filled from RateStartDate in Fetch and sent back as @RateStartDate on insert;
                // GetCost ignores it and uses the current time for its rate lookups.
                return GetProperty(EffectiveDateProperty);
            }
            set
            {
                SetProperty(EffectiveDateProperty, value);
            }
        }

        /// <summary>
        /// BRComments
        /// </summary>
        public static readonly PropertyInfo<string> BRCommentsProperty = RegisterProperty<string>(c => c.BRComments);
        /// <summary>
        /// Returns the BRComments
        /// </summary>
        public string BRComments
        {
            get
            {
                return GetProperty(BRCommentsProperty);
            }
            set
            {
                SetProperty(BRCommentsProperty, value);
            }
        }

        /// <summary>
        /// CreatedOn
        /// </summary>
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
        /// <summary>
        /// Gets the CreatedOn
        /// </summary>
        public SmartDate CreatedOn
        {
            get
            {
                return GetProperty(CreatedOnProperty);
            }
            set
            {
                SetProperty(CreatedOnProperty, value);
            }
        }

        /// <summary>
        /// Created By
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Guid>> CreatedByProperty = RegisterProperty<IdentityField<System.Guid>>(p => p.CreatedBy);
        /// <summary>
        /// Gets the CreatedBy
        /// </summary>
        public IdentityField<System.Guid> CreatedBy
        {
            get
            {
                // Child_Insert overwrites this with the logged-in user before writing, so a value
                // set by a caller is not what gets stored.
                return GetProperty(CreatedByProperty);
            }
            set
            {
                SetProperty(CreatedByProperty, value);
            }
        }

        /// <summary>
        /// UpdatedBy
        /// </summary>
        public static readonly PropertyInfo<IdentityField<System.Nullable<System.Guid>>> UpdatedByProperty = RegisterProperty<IdentityField<System.Nullable<System.Guid>>>(c => c.UpdatedBy);
        /// <summary>
        /// Returns the UpdatedBy
        /// </summary>
        public IdentityField<System.Nullable<System.Guid>> UpdatedBy
        {
            get
            {
                // ReadProperty, unlike GetProperty, skips CSLA's authorization check on read.
                return ReadProperty(UpdatedByProperty);
            }
            set
            {
                // LoadProperty sets the value without running rules, raising PropertyHasChanged or
                // marking the object dirty; Child_Update uses the same call to stamp the current
                // user.
                LoadProperty(UpdatedByProperty, value);
            }
        }

        /// <summary>
        /// Gets the UpdatedOn
        /// </summary>
        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
        /// <summary>
        /// UpdatedOn
        /// </summary>
        public SmartDate UpdatedOn
        {
            get
            {
                return GetProperty(UpdatedOnProperty);
            }
            set
            {
                SetProperty(UpdatedOnProperty, value);
            }
        }

        /// <summary>
        /// bFromDB
        /// </summary>
        public static readonly PropertyInfo<bool> bFromDBProperty = RegisterProperty<bool>(c => c.bFromDB);
        /// <summary>
        /// Returns the bFromDB
        /// </summary>
        public bool bFromDB
        {
            get
            {
                // True only after Fetch has loaded the object from a reader; the create handlers
                // leave it at the bool default, false.
                return GetProperty(bFromDBProperty);
            }
            set
            {
                SetProperty(bFromDBProperty, value);
            }
        }

        /// <summary>
        /// BillingRateHistory
        /// </summary>
        public static readonly PropertyInfo<BillingRateHistoryEntityList> BillingRateHistoryProperty = RegisterProperty<BillingRateHistoryEntityList>(c => c.BillingRateHistory);
        /// <summary>
        /// Returns the BillingRateHistory
        /// </summary>
        public BillingRateHistoryEntityList BillingRateHistory
        {
            get
            {
                // Neither Fetch nor the create handlers load this list.
                return GetProperty(BillingRateHistoryProperty);
            }
            set
            {
                SetProperty(BillingRateHistoryProperty, value);
            }
        }

        #endregion
        /// <summary>
        /// Adds the business rules.
        /// </summary>
        protected override void AddBusinessRules()
        {

            #region Business Rules

            // Base rules are registered first, so the metadata and local rules below are added
            // after them.
            base.AddBusinessRules();

            //////////////////////////////////////////////////////////////////////////////////
            // Get meta-data our of cache
            //////////////////////////////////////////////////////////////////////////////////
            MobileList<string> rulesIdList = new MobileList<string>() { "99999", "99998" };
            // The loader takes the two rule ids and the entity name and returns both the page
            // content and the metadata; either may come back null and is handled separately in
            // AddRules.
            BusinessRulesLoaderCommand ruleCommand = BusinessRulesLoaderCommand.Execute(rulesIdList, "BillingRateEntity");
            // Page content and metadata are handed over separately, because AddRules gates the
            // metadata rules and the local rule classes on different nulls.
            AddRules(ruleCommand.PageContent, ruleCommand.MetaData);

            #endregion
        }

        /// <summary>
        /// Adds the rules.
        /// </summary>
        /// <param name="pc">The page content.</param>
        /// <param name="metaData">The meta data.</param>
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            // With no metadata, no global field rules are added, but the local rules below can
            // still be registered.
            if (metaData != null)
            {
                //////////////////////////////////////////////////////////////////////////////////
                // Add the global meta-data entity rules.
                // This may add rules that can be overridden by more specific rules afterwards.
                //////////////////////////////////////////////////////////////////////////////////
                metaData.AddMetaDataRules(BusinessRules, FieldManager, CPMetadataMode.Full);
            }

            // The local rules are added only when page content was loaded; without it the entity
            // is validated by metadata rules alone.
            if (pc != null)
            {
                // The caption is looked up once here and handed to every local rule, which fill it
                // into their messages.
                var resourceCaption = CommandObjects.GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Resource").Description;
                // The same rule is attached to both properties so the error appears on whichever
                // field the user is looking at; the rule itself reads both values from the target.
                BusinessRules.AddRule(new ValidateBillingRoleResourceRule(BillingRoleIdProperty, resourceCaption, string.Empty, (int)ApiErrorCode.ValueError));
                BusinessRules.AddRule(new ValidateBillingRoleResourceRule(ResourceIdProperty, resourceCaption, string.Empty, (int)ApiErrorCode.ValueError));
                // NegotiatedRate gets a fixed range check that does not depend on the billing
                // office, unlike the two cost rules.
                BusinessRules.AddRule(new ValidateNegotiatedRateRule(NegotiatedRateProperty, resourceCaption, string.Empty, (int)ApiErrorCode.ValueError));
                // CostRate and OTCostRate rules only check when a billing office is set, and pick
                // their message based on an office-level lookup.
                BusinessRules.AddRule(new ValidateCostRateRule(CostRateProperty, resourceCaption, string.Empty, (int)ApiErrorCode.ValueError));
                BusinessRules.AddRule(new ValidateOTCostRateRule(OTCostRateProperty, resourceCaption, string.Empty, (int)ApiErrorCode.ValueError));
            }
        }

        /// <summary>
        /// Re-checks the rules of the dependent properties when a property changes.
        /// </summary>
        /// <param name="property">The changed property.</param>
        protected override void PropertyHasChanged(IPropertyInfo property)
        {
            // In CSLA the base call runs the changed property's own rules and raises change
            // notification; the switch below then re-runs the rules of the properties that depend
            // on it.
            base.PropertyHasChanged(property);
            // Matched on the property name string, so renaming one of these properties without
            // updating its case silently stops the cross-check.
            switch (property.Name)
            {
                // Example: a new object with both fields empty has an error on each; setting
                // BillingRoleId clears its own error through the base call, and this case clears
                // the one still shown on ResourceId.
                case "BillingRoleId":
                    BusinessRules.CheckRules(ResourceIdProperty);
                    break;
                case "ResourceId":
                    BusinessRules.CheckRules(BillingRoleIdProperty);
                    break;
                // The four rate fields form one group: changing any of them re-checks the other
                // three, because each rule lists only its own property as input.
                case "NegotiatedRate":
                    BusinessRules.CheckRules(DiscountProperty);
                    BusinessRules.CheckRules(CostRateProperty);
                    BusinessRules.CheckRules(OTCostRateProperty);
                    break;
                case "Discount":
                    BusinessRules.CheckRules(NegotiatedRateProperty);
                    BusinessRules.CheckRules(CostRateProperty);
                    BusinessRules.CheckRules(OTCostRateProperty);
                    break;
                case "CostRate":
                    BusinessRules.CheckRules(NegotiatedRateProperty);
                    BusinessRules.CheckRules(DiscountProperty);
                    BusinessRules.CheckRules(OTCostRateProperty);
                    break;
                case "OTCostRate":
                    BusinessRules.CheckRules(NegotiatedRateProperty);
                    BusinessRules.CheckRules(DiscountProperty);
                    BusinessRules.CheckRules(CostRateProperty);
                    break;
            }
        }

        /// <summary>
        /// Fails when both BillingRoleId and ResourceId are empty, so a rate must name at least one
        /// of them.
        /// </summary>
        class ValidateBillingRoleResourceRule : CPBusinessRule
        {
            public string ResourceCaption { get; private set; }

            public ValidateBillingRoleResourceRule(IPropertyInfo primaryProperty, string resourceCaption, string fieldCaption2, int apiErrorCode) : base(primaryProperty, resourceCaption, string.Empty, apiErrorCode)
            {
                // Only the primary property is declared as input; the rule reads the other field
                // directly from the target, which is why PropertyHasChanged re-checks the partner
                // by hand.
                this.InputProperties = new List<IPropertyInfo> { primaryProperty };
                ResourceCaption = resourceCaption;
            }
            #region Methods
            /// <summary>
            /// Executes the specified context.
            /// </summary>
            /// <param name="context">The context.</param>
            protected override void Execute(IRuleContext context)
            {
                var target = (BillingRateEntity)context.Target;
                // IsEmpty is read on both IdentityFields, so a field with an object but no value
                // counts as missing here.
                if (target.BillingRoleId.IsEmpty && target.ResourceId.IsEmpty)
                {
                    // Message 90257 is fetched and filled with the resource caption passed in at
                    // construction.
                    var message = PageContentNameValueList.GetStrings("90257").GetPageContentValue("90257", new string[] { ResourceCaption });
                    context.AddErrorResult(this.PrimaryProperty, message);
                    return;
                }
            }
            #endregion
        }
        /// <summary>
        /// Range check on NegotiatedRate, inclusive at both ends.
        /// </summary>
        class ValidateNegotiatedRateRule : CPBusinessRule
        {
            public ValidateNegotiatedRateRule(IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption2, int apiErrorCode) : base(primaryProperty, fieldCaption, fieldCaption2, apiErrorCode)
            {
                this.InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            #region Methods
            /// <summary>
            /// Executes the specified context.
            /// </summary>
            /// <param name="context">The context.</param>
            protected override void Execute(IRuleContext context)
            {
                var target = context.Target as BillingRateEntity;
                // Example: -0.01 and 100000000.00 fail; 0 and 99999999.99 pass.
                if (target.NegotiatedRate < 0 || target.NegotiatedRate > 99999999.99m)
                {
                    // Both string ids are loaded in one call so the message and the field label
                    // come from the same list.
                    var resourceLabel = PageContentNameValueList.GetStrings("98258", "61042");
                    // The message template 98258 is filled with the label from 61042, then the
                    // lower and upper bounds as text formatted by the current culture.
                    var message = resourceLabel
                              .GetPageContentValue("98258", new string[]{resourceLabel.GetPageContentValue("61042"),
                                                               (0).ToString(),
                                                               99999999.99m.ToString()});
                    context.AddErrorResult(this.PrimaryProperty, message);
                    return;
                }
            }
            #endregion
        }
        
       /// <summary>
       /// Range check on CostRate that only applies when a billing office is set, with a message
       /// chosen by the office lookup.
       /// </summary>
       class ValidateCostRateRule : CPBusinessRule
        {
            public string ResourceCaption { get; private set; }

            public ValidateCostRateRule(IPropertyInfo primaryProperty, string resourceCaption, string fieldCaption2, int apiErrorCode) : base(primaryProperty, resourceCaption, fieldCaption2, apiErrorCode)
            {
                this.InputProperties = new List<IPropertyInfo> { primaryProperty };
                ResourceCaption = resourceCaption;
            }

            #region Methods
            /// <summary>
            /// Executes the specified context.
            /// </summary>
            /// <param name="context">The context.</param>
            protected override void Execute(IRuleContext context)
            {
                // Upper bound for CostRate; any change here does not affect NegotiatedRate or
                // OTCostRate, whose limits are set in their own rules.
                decimal costRateMaxLimit = 99999999.99m;
                var target = context.Target as BillingRateEntity;
                // Without a billing office the rule adds no error, whatever the cost rate.
                if (target.BillingOfficeId != null )
                {
                    // DBValue is printed to text, so an office field holding a null value is
                    // expected to print as empty and skip the check.
                    if ( target.BillingOfficeId.DBValue.ToString() != "" ) 
                    {
                        // The lookup below runs only for out-of-range values, so in-range rates
                        // never cost an extra call.
                        if ((target.CostRate < 0) || (target.CostRate > costRateMaxLimit))
                        {
                            // The cast needs DBValue to hold a boxed Guid; the command's Found
                            // flag then decides between the two message variants.
                            CheckCommand chk = CheckCommand.GetUseResourceCostRate((System.Guid)target.BillingOfficeId.DBValue);
                            // A negative rate and a rate above the cap each have their own pair of
                            // messages.
                            if (target.CostRate < 0)
                            {
                                // When Found is set the message takes the resource caption
                                // (90192); otherwise a message without arguments (90193) is used.
                                if (chk.Found)
                                {
                                    var message = PageContentNameValueList.GetStrings("90192")
                                        .GetPageContentValue("90192", new string[] {ResourceCaption});
                                    context.AddErrorResult(this.PrimaryProperty, message);
                                    return;
                                }
                                else
                                {
                                    var message = PageContentNameValueList.GetStrings("90193")
                                        .GetPageContentValue("90193");
                                    context.AddErrorResult(this.PrimaryProperty, message);
                                    return;
                                }
                            }
                            else
                            {
                                // Over-limit case: 90182 with the caption when Found, 90183
                                // without arguments otherwise.
                                if (chk.Found)
                                {
                                    var message = PageContentNameValueList.GetStrings("90182")
                                        .GetPageContentValue("90182", new string[] { ResourceCaption });
                                    context.AddErrorResult(this.PrimaryProperty, message);
                                    return;
                                }
                                else
                                {
                                    var message = PageContentNameValueList.GetStrings("90183")
                                        .GetPageContentValue("90183");
                                    context.AddErrorResult(this.PrimaryProperty, message);
                                    return;
                                }
                            }
                        }
                    }
                }
            }
            #endregion

        }

       /// <summary>
       /// Same structure as ValidateCostRateRule applied to OTCostRate, with its own message ids
       /// 90194/90195 for negative values and 90184/90185 for values over the cap.
       /// </summary>
       class ValidateOTCostRateRule : CPBusinessRule
        {
            public string ResourceCaption { get; private set; }

            public ValidateOTCostRateRule(IPropertyInfo primaryProperty, string resourceCaption, string fieldCaption2, int apiErrorCode) : base(primaryProperty, resourceCaption, fieldCaption2, apiErrorCode)
            {
                this.InputProperties = new List<IPropertyInfo> { primaryProperty };
                ResourceCaption = resourceCaption;
            }
            #region Methods
            /// <summary>
            /// Executes the specified context.
            /// </summary>
            /// <param name="context">The context.</param>
            protected override void Execute(IRuleContext context)
            {
                // The cap is built from raw decimal parts rather than written as a literal; it is
                // separate from costRateMaxLimit in ValidateCostRateRule.
                decimal OTCostRateMaxLimit = new decimal(1215752191, 23, 0, false, 2);
                var target = context.Target as BillingRateEntity;

                if (target.BillingOfficeId != null )
                {
                    if (target.BillingOfficeId.DBValue.ToString() != "")
                    {
                        // As with CostRate, the office lookup happens only when the value is out
                        // of range.
                        if ((target.OTCostRate < 0) || (target.OTCostRate > OTCostRateMaxLimit))
                        {
                            // Requires the office DBValue to be a boxed Guid; Found picks the
                            // caption-bearing message or the plain one.
                            CheckCommand chk = CheckCommand.GetUseResourceCostRate((System.Guid)target.BillingOfficeId.DBValue);
                            if (target.OTCostRate < 0)
                            {
                                if (chk.Found)
                                {
                                    var message = PageContentNameValueList.GetStrings("90194")
                                        .GetPageContentValue("90194", new string[] { ResourceCaption });
                                    context.AddErrorResult(this.PrimaryProperty, message);
                                    return;
                                }
                                else
                                {
                                    var message = PageContentNameValueList.GetStrings("90195")
                                        .GetPageContentValue("90195");
                                    context.AddErrorResult(this.PrimaryProperty, message);
                                    return;
                                }
                            }
                            else
                            {
                                if (chk.Found)
                                {
                                    var message = PageContentNameValueList.GetStrings("90184")
                                        .GetPageContentValue("90184", new string[] { ResourceCaption });
                                    context.AddErrorResult(this.PrimaryProperty, message);
                                    return;
                                }
                                else
                                {
                                    var message = PageContentNameValueList.GetStrings("90185")
                                        .GetPageContentValue("90185");
                                    context.AddErrorResult(this.PrimaryProperty, message);
                                    return;
                                }
                            }
                        }
                    }
                }
            }
            #endregion
        }

        #region Factory Methods

        /// <summary>
        /// Create a new BillingRateEntity
        /// </summary>
        /// <returns></returns>
        public static BillingRateEntity NewBillingRate(System.Guid customerId, 
            System.Guid engagementId, 
            System.Guid newBillingRateId)
        {
            // DataPortal.Create with this criteria type reaches DataPortal_Create, which loads the
            // three ids and runs all rules.
            return DataPortal.Create<BillingRateEntity>(new CriteriaNewBillingRate(customerId, 
                                                                                        engagementId,
                                                                                        newBillingRateId));
        }

        /// <summary>
        /// Returns a BillingRate.
        /// </summary>
        public static BillingRateEntity GetBillingRate(System.Guid id)
        {
            // The id travels in a SingleCriteria; the same criteria type is used by
            // DeleteBillingRate and Child_DeleteSelf.
            return DataPortal.Fetch<BillingRateEntity>(new SingleCriteria<BillingRateEntity, System.Guid>(id));
        }

        /// <summary>
        /// Returns a BillingRate Entity.
        /// </summary>
        internal static BillingRateEntity GetItem(CPSafeDataReader reader)
        {
            // FetchChild routes to Child_Fetch; the caller must have advanced the reader onto a
            // row, since Fetch reads columns without calling Read.
            return DataPortal.FetchChild<BillingRateEntity>(reader);
        }

        /// <summary>
        /// Deletes a BillingRateEntity.
        /// </summary>
        public static void DeleteBillingRate(System.Guid id)
        {
            // Sends the id to the data portal's delete path wrapped in the same SingleCriteria
            // type that GetBillingRate uses.
            DataPortal.Delete<BillingRateEntity>(new SingleCriteria<BillingRateEntity, System.Guid>(id));
        }

        #endregion

        #region Constructor
        /// <summary>
        /// default constructor
        /// </summary>
        public BillingRateEntity()
        {
            // Turns off CSLA's IEditableObject begin/cancel/end-edit handling for data binding on
            // this object.
            DisableIEditableObject = true;
        }

        #endregion

        #region Initialization
        /// <summary>
        /// Initialize the list properties
        /// </summary>
        protected void InitializeLists()
        {
        }

        #endregion

        #region Criteria class

        /// <summary>
        /// CriteriaNewBillingRate class.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaNewBillingRate : CPCriteriaBase<CriteriaNewBillingRate>
        {
           
            /// <summary>
            /// Lets the criteria be constructed without arguments; the three ids then keep their
            /// defaults.
            /// </summary>
            internal CriteriaNewBillingRate() { }
            /// <summary>
            /// CriteriaNewBillingRate Contructor
            /// </summary>
            /// <param name="customerId"></param>
            /// <param name="engagementId"></param>
            /// <param name="newBillingRateId"></param>
            internal CriteriaNewBillingRate(System.Guid customerId,
                                                System.Guid engagementId,
                                                System.Guid newBillingRateId)
            {
                // The setters use LoadProperty, so filling the criteria runs no rules.
                CustomerId = customerId;
                EngagementId = engagementId;
                BillingRateId = newBillingRateId;

            }


            /// <summary>
            /// BillingRateId
            /// </summary>
            public static readonly PropertyInfo<System.Guid> BillingRateIdProperty = RegisterProperty<System.Guid>(c => c.BillingRateId);
            /// <summary>
            /// Returns the BillingRateId
            /// </summary>
            internal System.Guid BillingRateId
            {
                get
                {
                    return ReadProperty(BillingRateIdProperty);
                }
                set
                {
                    LoadProperty(BillingRateIdProperty, value);
                }
            }

            /// <summary>
            /// EngagementId
            /// </summary>
            public static readonly PropertyInfo<System.Guid> EngagementIdProperty = RegisterProperty<System.Guid>(c => c.EngagementId);
            /// <summary>
            /// Returns the EngagementId
            /// </summary>
            internal System.Guid EngagementId
            {
                get
                {
                    return ReadProperty(EngagementIdProperty);
                }
                set
                {
                    LoadProperty(EngagementIdProperty, value);
                }
            }

            /// <summary>
            /// CustomerId
            /// </summary>
            public static readonly PropertyInfo<System.Guid> CustomerIdProperty = RegisterProperty<System.Guid>(c => c.CustomerId);
            /// <summary>
            /// Returns the CustomerId
            /// </summary>
            internal System.Guid CustomerId
            {
                get
                {
                    return ReadProperty(CustomerIdProperty);
                }
                set
                {
                    LoadProperty(CustomerIdProperty, value);
                }
            }
        }

        #endregion

        #region DataPortal

        #region New

        /// <summary>
        /// [[Child_Create]] is called to create this object from another item.
        /// </summary>
        /// <param name="criteria"></param>
        [RunLocal]
        private void Child_Create(CriteriaNewBillingRate criteria)
        {
            // Identity fields and lists are set up before the ids are loaded, so the rules run at
            // the end see initialized values.
            InitializeIdentityFields();
            InitializeLists();

            // LoadProperty keeps these assignments from triggering rules or PropertyHasChanged one
            // by one; the rules run once at the end.
            LoadProperty(CustomerIdProperty, criteria.CustomerId);
            LoadProperty(EngagementIdProperty, criteria.EngagementId);
            LoadProperty(BillingRateIdProperty, criteria.BillingRateId);

            // Running every rule on a fresh object shows its errors at once, for example the
            // billing-role/resource error on both fields, since neither is set yet.
            BusinessRules.CheckRules();

        }

        /// <summary>
        /// [[DataPortal_Create]] is an override of the base class
        /// </summary>
        /// <param name="criteria"></param>
        [RunLocal]
        protected void DataPortal_Create(CriteriaNewBillingRate criteria)
        {
            // Same steps as Child_Create; this is the handler NewBillingRate reaches through
            // DataPortal.Create, and [RunLocal] keeps it on the calling side.
            InitializeIdentityFields();
            InitializeLists();

            LoadProperty(CustomerIdProperty, criteria.CustomerId);
            LoadProperty(EngagementIdProperty, criteria.EngagementId);
            LoadProperty(BillingRateIdProperty, criteria.BillingRateId);

            BusinessRules.CheckRules();
        }
        #endregion

        #region Fetch
        /// <summary>
        /// [[Child_Fetch]] is used to populate this object from a DataReader.
        /// It is used by DataPortal.
        /// </summary>
        /// <param name="reader"></param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            // Initialization runs before Fetch so the loaded values are not overwritten
            // afterwards.
            InitializeIdentityFields();
            InitializeLists();
            this.Fetch(reader);
            // Rules are checked after loading so a stored row that breaks a rule shows its errors
            // right away.
            BusinessRules.CheckRules();
            
        }

        /// <summary>
        /// Fetches the specified reader.
        /// </summary>
        /// <param name="reader">The reader.</param>
        private void Fetch(CPSafeDataReader reader)
        {
            // Several columns differ from the property names: ResourceRateID feeds BillingRateId,
            // DiscountPercentage feeds Discount, Currency feeds BillingCurrency, RateStartDate
            // feeds EffectiveDate.
            LoadProperty(BillingRateIdProperty,reader.GetGuid("ResourceRateID"));
            LoadProperty(EngagementIdProperty, reader.GetGuid("EngagementId"));
            LoadProperty(EngagementNameProperty, reader.GetString("EngagementName"));
            LoadProperty(EngagementAltNameProperty, reader.GetString("EngagementAltName"));
            LoadProperty(CustomerIdProperty, reader.GetGuid("CustomerId"));
            LoadProperty(CustomerNameProperty, reader.GetString("CustomerName"));
            LoadProperty(CustomerAltNameProperty, reader.GetString("CustomerAltName"));
            LoadProperty(BillingOfficeRateIdProperty, reader.GetGuid("BillingOfficeRateId"));
            // Each identity field is built from an id column plus display columns; ResourceId also
            // takes an alternate-name column.
            LoadProperty(BillingOfficeIdProperty, reader.GetNullableIdentityField("BillingOfficeId", "BillingOfficeName"));
            LoadProperty(BillingRoleIdProperty, reader.GetNullableIdentityField("BillingRoleId", "BillingRoleDescription"));
            LoadProperty(ResourceIdProperty, reader.GetNullableIdentityField("ResourceId", "ResourceName", "AlternateResource"));
            LoadProperty(StandardRateProperty, reader.GetDecimal("StandardRate"));
            LoadProperty(DiscountProperty, reader.GetDecimal("DiscountPercentage"));
            LoadProperty(NegotiatedRateProperty, reader.GetDecimal("NegotiatedRate"));
            LoadProperty(BillingCurrencyProperty, reader.GetString("Currency"));
            LoadProperty(CostRateProperty, reader.GetDecimal("CostRate"));
            LoadProperty(OTCostRateProperty, reader.GetDecimal("OTCostRate"));
            LoadProperty(CostCurrencyProperty, reader.GetString("CostCurrency"));
            LoadProperty(RequestOnlyProperty, reader.GetBoolean("RequestOnly"));
            LoadProperty(BillingRatesEffectiveDatesIdProperty, reader.GetGuid("BillingRatesEffectiveDatesID"));
            LoadProperty(EffectiveDateProperty, reader.GetSmartDate("RateStartDate"));
            LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedById", "CreatedByName", "CreatedByAltName"));
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            LoadProperty(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedById", "UpdatedByName", "UpdatedByAltName"));
            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));

            // Marks the object as loaded from a reader; the create handlers never set this.
            LoadProperty(bFromDBProperty, true);
               
        }
       
        #endregion

        #region Insert

        /// <summary>
        /// [[Child_Insert]] is called to insert a new item of this type.
        /// </summary>
        protected void Child_Insert()
        {
            // The logged-in user is read from the global context and parsed as a Guid, so the key
            // must hold a GUID string or the insert fails before any SQL runs.
            LoadProperty(CreatedByProperty, new IdentityField<System.Guid>(new System.Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            //Update "CostRate Columns" (ResourceCostRate, ResourceCostCurrency.RoleCostRate and RoleCostCurrency)
            System.Guid engagementId = ReadProperty(EngagementIdProperty);
            // Each nullable identity field becomes a nullable Guid for GetCost, staying null when
            // the field is empty.
            IdentityField<System.Nullable<System.Guid>> billingOfficeId = ReadProperty(BillingOfficeIdProperty);
            System.Nullable<System.Guid> BillingOfficeIdVal = null;
            if (!billingOfficeId.IsEmpty) BillingOfficeIdVal = (System.Nullable<System.Guid>)billingOfficeId.DBValue;
            decimal costRate = ReadProperty(CostRateProperty);
            string costCurrency = ReadProperty(CostCurrencyProperty);
            decimal OTCostRate = ReadProperty(OTCostRateProperty);
            IdentityField<System.Nullable<System.Guid>> billingRoleId = ReadProperty(BillingRoleIdProperty);
            System.Nullable<System.Guid> BillingRoleIdVal = null;
            if (!billingRoleId.IsEmpty) BillingRoleIdVal = (System.Nullable<System.Guid>)billingRoleId.DBValue;
            IdentityField<System.Nullable<System.Guid>> resourceId = ReadProperty(ResourceIdProperty);
            System.Nullable<System.Guid> ResourceIdVal = null;
            if (!resourceId.IsEmpty) ResourceIdVal = (System.Nullable<System.Guid>)resourceId.DBValue;


            // GetCost runs its own queries before this method opens its connection and returns six
            // boxed values in a fixed order: resource cost, resource currency, role cost, role
            // currency, resource overtime cost, role overtime cost.
            System.Array costArray = GetCost(engagementId, BillingOfficeIdVal, costRate, costCurrency, OTCostRate, BillingRoleIdVal, ResourceIdVal);

            Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase dbBR = CPUtilities.CreateDatabase();
 
            // The connection is opened explicitly and assigned to the command, and the using block
            // disposes it on every path.
            using (SqlConnection connection = (SqlConnection)dbBR.CreateConnection())
            {
                connection.Open();

                try
                {
                // All values go to the daBillingRate_Insert procedure as parameters; identity
                // fields send their DBValue rather than the field object.
                using (DbCommand dmdCmd = CPUtilities.GetStoredProcCommand(dbBR, "daBillingRate_Insert"))
                {
                    dmdCmd.Connection = connection;
                    dbBR.AddInParameter(dmdCmd, "@CustomerId", DbType.Guid, ReadProperty(CustomerIdProperty));
                    dbBR.AddInParameter(dmdCmd, "@EngagementId", DbType.Guid, ReadProperty(EngagementIdProperty));
                    dbBR.AddInParameter(dmdCmd, "@BillingRateId", DbType.Guid, ReadProperty(BillingRateIdProperty));
                    dbBR.AddInParameter(dmdCmd, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty).DBValue);
                    dbBR.AddInParameter(dmdCmd, "@BillingRoleId", DbType.Guid, ReadProperty(BillingRoleIdProperty).DBValue);
                    // NegotiatedRate is the value sent as @BillingRate.
                    dbBR.AddInParameter(dmdCmd, "@BillingRate", DbType.Decimal, ReadProperty(NegotiatedRateProperty));
                    dbBR.AddInParameter(dmdCmd, "@Currency", DbType.String, ReadProperty(BillingCurrencyProperty));
                    dbBR.AddInParameter(dmdCmd, "@RateStartDate", DbType.DateTime, ReadProperty(EffectiveDateProperty));
                    dbBR.AddInParameter(dmdCmd, "@CostRate", DbType.Decimal, ReadProperty(CostRateProperty));
                    dbBR.AddInParameter(dmdCmd, "@CostCurrency", DbType.String, ReadProperty(CostCurrencyProperty));
                    dbBR.AddInParameter(dmdCmd, "@RequestOnly", DbType.Boolean, ReadProperty(RequestOnlyProperty));
                    dbBR.AddInParameter(dmdCmd, "@BillingOfficeRateId", DbType.Guid, ReadProperty(BillingOfficeRateIdProperty));
                    // These unboxing casts need decimals at indices 0, 2, 4 and 5 and strings at 1
                    // and 3, which is why GetCost stores 0m rather than 0 in its fallback
                    // branches.
                    dbBR.AddInParameter(dmdCmd, "@ResourceCostRate", DbType.Decimal, (decimal)costArray.GetValue(0));
                    dbBR.AddInParameter(dmdCmd, "@ResourceCostCurrency", DbType.String, (string)costArray.GetValue(1));
                    dbBR.AddInParameter(dmdCmd, "@RoleCostRate", DbType.Decimal, (decimal)costArray.GetValue(2));
                    dbBR.AddInParameter(dmdCmd, "@RoleCostCurrency", DbType.String, (string)costArray.GetValue(3));
                    dbBR.AddInParameter(dmdCmd, "@OTCostRate", DbType.Decimal, ReadProperty(OTCostRateProperty));
                    dbBR.AddInParameter(dmdCmd, "@ResourceOTCostRate", DbType.Decimal, (decimal)costArray.GetValue(4));
                    dbBR.AddInParameter(dmdCmd, "@RoleOTCostRate", DbType.Decimal, (decimal)costArray.GetValue(5));
                    dbBR.AddInParameter(dmdCmd, "@DiscountPercentage", DbType.Decimal, ReadProperty(DiscountProperty));
                    dbBR.AddInParameter(dmdCmd, "@CreatedBy", DbType.Guid, ReadProperty(CreatedByProperty).DBValue);
                    dbBR.AddInParameter(dmdCmd, "@StandardRate", DbType.Decimal, ReadProperty(StandardRateProperty));
                    dbBR.AddInParameter(dmdCmd, "@BillingOfficeId", DbType.Guid, ReadProperty(BillingOfficeIdProperty).DBValue);
                    dbBR.AddInParameter(dmdCmd, "@Comments", DbType.String, ReadProperty(BRCommentsProperty));
                    dmdCmd.ExecuteNonQuery();
                }
                }
                catch (Exception)
                {
                }
                connection.Close();
            }
        }

        #endregion

        #region Update

        /// <summary>
        /// [[Child_Update]] is called when there are changes to update.
        /// </summary>
        protected void Child_Update()
        {
            // The updating user is stamped with LoadProperty, from the same global-context key
            // that Child_Insert reads.
            LoadProperty(UpdatedByProperty, new IdentityField<System.Nullable<System.Guid>>(new System.Nullable<System.Guid>(new System.Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()))));

            // Updates the RequestOnly in the EngagementBillingRate Table and EffectiveBillingRates Table to do a Soft Delete (Inactivate a Billing Rate)
            Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase dbBR = CPUtilities.CreateDatabase();
            // Three UPDATE statements are sent as one batch so RequestOnly and the audit columns
            // change together in all three tables.
            StringBuilder query = new StringBuilder();
            query.Append("UPDATE BillingRatesEffectiveDates ");
            query.Append("SET RequestOnly = @RequestOnly, UpdatedBy = @UpdatedBy, UpdatedOn = GetDate() ");
            query.Append("WHERE BillingRateId = @BillingRateId; ");
            query.Append("UPDATE EngagementBillingRates ");
            query.Append("SET RequestOnly = @RequestOnly, UpdatedBy = @UpdatedBy, UpdatedOn = GetDate() ");
            query.Append("WHERE BillingRateId = @BillingRateId; ");
            query.Append("UPDATE EngagementResourceRates ");
            query.Append("SET RequestOnly = @RequestOnly, UpdatedBy = @UpdatedBy, UpdatedOn = GetDate() ");
            // EngagementResourceRates is keyed by ResourceRateId, matching Fetch, which loads
            // BillingRateId from a ResourceRateID column.
            query.Append("WHERE ResourceRateId = @BillingRateId; ");

            using (SqlConnection cnBR = (SqlConnection)dbBR.CreateConnection())
            {
                cnBR.Open();

                try
                {
                using (DbCommand dmdCmdBR = CPUtilities.GetSqlStringCommand(dbBR, query.ToString()))
                {
                    dmdCmdBR.Connection = cnBR;
                    dbBR.AddInParameter(dmdCmdBR, "@RequestOnly", DbType.Boolean, ReadProperty(RequestOnlyProperty));
                    dbBR.AddInParameter(dmdCmdBR, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                    dbBR.AddInParameter(dmdCmdBR, "@BillingRateId", DbType.Guid, ReadProperty(BillingRateIdProperty));
                    // Only RequestOnly, UpdatedBy and the server time reach the database here;
                    // other edited properties are not written by this method.
                    dmdCmdBR.ExecuteNonQuery();
                }
                }
                catch (Exception)
                {
                    // The rethrow keeps the original exception and stack, and the using block
                    // still disposes the connection.
                    throw;
                }

                cnBR.Close();
            }
            // Child objects held in managed fields get their own update calls only after the batch
            // has run.
            FieldManager.UpdateChildren();
        }

        #endregion

        #region DeleteSelf

        /// <summary>
        /// [[Child_DeleteSelf]] is an override of the base class.
        /// It prepares the criteria object needed to delete this object from the database.
        /// </summary>
        protected void Child_DeleteSelf()
        {
            // Builds a criteria from this object's id so deleting through a parent list reuses
            // Child_Delete.
            Child_Delete(new SingleCriteria<BillingRateEntity, System.Guid>(ReadProperty(BillingRateIdProperty)));
        }

        #endregion

        #region Delete

        /// <summary>
        /// [[Child_Delete]] is called to perform the child delete.
        /// </summary>
        /// <param name="criteria"></param>
        protected void Child_Delete(SingleCriteria<BillingRateEntity, System.Guid> criteria)
        {

            Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase dbBR = CPUtilities.CreateDatabase();

            using (SqlConnection cnBR = (SqlConnection)dbBR.CreateConnection())
            {
                cnBR.Open();

                try
                {
                using (DbCommand dmdCmdBR = CPUtilities.GetStoredProcCommand(dbBR, "daBillingRate_Delete"))
                {
                    dmdCmdBR.Connection = cnBR;
                    // The procedure gets EngagementId and BillingRateId read from this object's
                    // properties.
                    dbBR.AddInParameter(dmdCmdBR, "@EngagementId", DbType.Guid, ReadProperty(EngagementIdProperty));
                    dbBR.AddInParameter(dmdCmdBR, "@BillingRateId", DbType.Guid, ReadProperty(BillingRateIdProperty));

                    // Exceptions from the procedure propagate through the rethrow below, and the
                    // using block disposes the connection either way.
                    dmdCmdBR.ExecuteNonQuery();
                }
                }
                catch (Exception)
                {
                    throw;
                }
                cnBR.Close();
            }
        }
        #endregion

              /// <summary>
           /// This will create Cost Colum values for (ResourceCostRate, ResourceCostCurrency, RoleCostRate, RoleCostCurrency,
           /// ResourceOTCostRate, and RoleOTCostRate).
           /// </summary>
        /// <param name="engagementId"></param>
        /// <param name="billingOfficeId"></param>
        /// <param name="costRate"></param>
        /// <param name="costCurrency"></param>
        /// <param name="OTCostRate"></param>
        /// <param name="billingRoleId"></param>
        /// <param name="resourceId"></param>
        /// <returns></returns>
        public static Array GetCost(System.Guid engagementId, 
                                    System.Nullable<System.Guid> billingOfficeId, 
                                    decimal costRate, 
                                    string costCurrency, 
                                    decimal OTCostRate, 
                                    System.Nullable<System.Guid> billingRoleId, 
                                    System.Nullable<System.Guid> resourceId)
        {
            // Derives the resource and role cost columns for an insert: which side keeps the
            // entered costs is chosen by the engagement's costRateToUse flag, and the other side
            // is filled from billing-office or resource profile rates scaled by a burden rate,
            // with overtime either from a conversion factor or from the resource's own overtime
            // rate.
            bool costRateToUse;
            string billingType;
            string BillingCurrency;
            // Cost center and workgroup start at NULLID and keep that value when the engagement
            // row is missing; they are still passed on to the burden function and GetHoursPerDay.
            System.Guid costCenterId = new System.Guid(NULLID);
            System.Guid staffingWorkgroupId = new System.Guid(NULLID);
            decimal overTimePercentage;
            decimal mConversionFactor;
            decimal mBurdenRate;

            // The two readers are held at method scope so they can be closed after the branches
            // below, which may or may not open them.
            CPSafeDataReader rBO = null;
            CPSafeDataReader rBoth = null;

            Object[] retValues = new Object[6];   //[(0)ResourceCostRate, (1)ResourceCostCurrency, (2)RoleCostRate, (3)RoleCostCurrency,
                                                    //(4)ResourceOTCostRate, (5)RoleOTCostRate]

            Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase dbBR = CPUtilities.CreateDatabase();

            //Get billingOffice ID from Engagement ID
                StringBuilder sqlCmdEngage = new StringBuilder();
                // Only costRateToUse and BillingType are read from this row; the billing office
                // itself comes from the caller.
                sqlCmdEngage.Append("Select bo.BillingOfficeId As BillingOfficeId, bo.BaseCurrency As BillingCurrency, costRateToUse, ");
                sqlCmdEngage.Append("e.BillingType As BillingType ");
                sqlCmdEngage.Append("From BillingOffice bo WITH (NOLOCK) Inner Join Engagement e WITH (NOLOCK) On bo.BillingOfficeId = e.BillingOfficeId ");
                sqlCmdEngage.Append("Where e.EngagementId = @EngagementId ");
                using (DbCommand dmdCmdEn = CPUtilities.GetSqlStringCommand(dbBR, sqlCmdEngage.ToString()))
                {
                    dbBR.AddInParameter(dmdCmdEn, "@EngagementId", DbType.Guid, engagementId);
                    using (CPSafeDataReader rEngage = new CPSafeDataReader(dbBR.ExecuteReader(dmdCmdEn)))
                    {
                        // With no matching engagement the flag is false and the billing type
                        // empty, which leads to hourly rates and the overtime / 100 conversion
                        // below.
                        if (rEngage.Read())
                        {
                            if (rEngage.GetBoolean("costRateToUse") == true)
                            {
                                costRateToUse = true;
                            }
                            else
                            {
                                costRateToUse = false;
                            }
                            billingType = rEngage.GetString("BillingType");
                        }
                        else
                        {
                            costRateToUse = false;
                            billingType = String.Empty;
                        }
                    }
                }

                //Get Row with all the needed data.
                sqlCmdEngage = new StringBuilder();
                // A second read of the engagement supplies the values for the conversion factor,
                // burden lookup and rate currency filter.
                sqlCmdEngage.Append("select CostCenterId, BillingCurrency, OvertimePercentage, AssociatedWorkgroup ");
                sqlCmdEngage.Append("from Engagement where EngagementId=@EngagementId ");
                using (DbCommand dmdCmdEn = CPUtilities.GetSqlStringCommand(dbBR, sqlCmdEngage.ToString()))
                {
                    dbBR.AddInParameter(dmdCmdEn, "@EngagementId", DbType.Guid, engagementId);
                    using (CPSafeDataReader rEngage = new CPSafeDataReader(dbBR.ExecuteReader(dmdCmdEn)))
                    {
                        if (rEngage.Read())
                        {
                            costCenterId = rEngage.GetGuid("CostCenterId");
                            BillingCurrency = rEngage.GetString("BillingCurrency");
                            overTimePercentage = rEngage.GetDecimal("OvertimePercentage");
                            staffingWorkgroupId = rEngage.GetGuid("AssociatedWorkgroup");
                        }
                        else
                        {
                           // Without an engagement row the overtime percentage falls back to 100
                           // and the currency to empty, so the office-rate lookup adds no currency
                           // filter.
                           overTimePercentage = 100;
                           BillingCurrency = String.Empty;
                        }
                    }
                }

                // A stored percentage of 0 is treated the same as 100.
                if (overTimePercentage == 0)
                {
                   overTimePercentage = 100;
                }

                //Get Conversion Factor
                if (billingType.IndexOf("D") >= 0)
                {
                    // Example: overtime 150 and 8 hours per day give 150 / 8 / 100 = 0.1875.
                    mConversionFactor = ((overTimePercentage / GetHoursPerDay(staffingWorkgroupId)) / 100);
                }
                else
                {
                    // Example: overtime 150 gives a factor of 1.5.
                    mConversionFactor = (overTimePercentage / 100);
                }

                //Get Burden Rate
                 StringBuilder query = new StringBuilder();

               // Without a resource the burden function is called with a literal id in the SQL
               // text, so no @ResourceId parameter is added.
               if (resourceId == null || resourceId == new System.Guid(NULLID))
                {
                     query.Append("SELECT dbo.F_GetBurdenRate('00000000-0000-0000-0000-000000000000',GETDATE(), @CostCenterId) as BurdenRate ");
                 }
                 else
                {
                     query.Append("SELECT dbo.F_GetBurdenRate(@ResourceId,GETDATE(), @CostCenterId) as BurdenRate ");
                 }

                using (DbCommand dmdCmdR = CPUtilities.GetSqlStringCommand(dbBR, query.ToString()))
                 {
                     dbBR.AddInParameter(dmdCmdR, "@CostCenterId", DbType.Guid, costCenterId);
                     // The parameter is added under the same condition that chose the SQL text, so
                     // the text and parameters always match.
                     if (resourceId != null && resourceId != new System.Guid(NULLID))
                     {
                         dbBR.AddInParameter(dmdCmdR, "@ResourceId", DbType.Guid, (System.Guid)resourceId);
                     }
                     using (CPSafeDataReader rEngage = new CPSafeDataReader(dbBR.ExecuteReader(dmdCmdR)))
                     {
                         if (rEngage.Read())
                         {
                             // The function's result is divided by 100; for example 120 becomes a
                             // multiplier of 1.2.
                             mBurdenRate = rEngage.GetDecimal("BurdenRate") / 100;
                         }
                         else
                         {
                             // With no row the burden multiplier is 0, so every cost derived below
                             // comes out as 0.
                             mBurdenRate = 0;
                         }
                     }
                 }


            // First case: no resource but a billing office, so only office role rates can be used;
            // this branch always returns before the resource lookup below.
            if ((resourceId == null || resourceId == new System.Guid(NULLID))
                && billingOfficeId != null && billingOfficeId != new System.Guid(NULLID))
            {
                // The current time is the effective date, so the latest office rate on or before
                // now is used, filtered by the engagement's billing currency.
                rBoth = GetBillingOfficeRates((System.Guid)billingOfficeId, (System.Guid)billingRoleId, BillingCurrency, (SmartDate)System.DateTime.Now);
                if (rBoth != null && rBoth.Read() == true)
                {
                    // When the flag is set the entered costs stay on the resource side and the
                    // office rate fills the role side; otherwise the two swap.
                    if (costRateToUse == true)
                    {
                        retValues[0] = costRate;
                        retValues[1] = costCurrency;
                        // Example: billing type D, DailyCostRate 400 and burden 1.2 give 480; with
                        // factor 0.1875 the role overtime cost is 90.
                        retValues[2] = (GetCostRateByBillingType(billingType, rBoth.GetDecimal("DailyCostRate"), rBoth.GetDecimal("HourlyCostRate")) * mBurdenRate);
                        retValues[3] = rBoth.GetString("BillingCurrency");
                        retValues[4] = OTCostRate;
                        retValues[5] = ((decimal)retValues[2] * mConversionFactor);
                    }
                    else
                    {
                        // Same derivation as above, stored on the resource side with the office's
                        // currency.
                        retValues[0] = (GetCostRateByBillingType(billingType, rBoth.GetDecimal("DailyCostRate"), rBoth.GetDecimal("HourlyCostRate")) * mBurdenRate);
                        retValues[1] = rBoth.GetString("BillingCurrency");
                        retValues[2] = costRate;
                        retValues[3] = costCurrency;
                        retValues[4] = ((decimal)retValues[0] * mConversionFactor);
                        retValues[5] = OTCostRate;
                    }
                }
                else
                {
                    if (costRateToUse == true)
                    {
                        retValues[0] = costRate;
                        retValues[1] = costCurrency;
                        // Stored as 0m so Child_Insert's unboxing cast to decimal succeeds; an int
                        // 0 would make that cast throw.
                        retValues[2] = 0m;
                        // With no office rate row, the engagement's billing currency labels the
                        // zero role cost.
                        retValues[3] = BillingCurrency;
                        retValues[4] = OTCostRate;
                        retValues[5] = 0m;
                    }
                    else
                    {
                        retValues[0] = 0m;
                        retValues[1] = BillingCurrency;
                        retValues[2] = costRate;
                        retValues[3] = costCurrency;
                        retValues[4] = 0m;
                        retValues[5] = OTCostRate;
                    }
                }
                // The office reader is closed here because this branch returns early and never
                // reaches the cleanup at the end.
                if (rBoth != null)
                {
                    rBoth.Close();
                    rBoth = null;
                }
                return retValues;
            }

            // Second case: resource profile rates are looked up with no currency filter and the
            // current time, picking the resource's latest active rate.
            rBO = GetResourceProfileRates((System.Guid)resourceId, "", (SmartDate)System.DateTime.Now);
            if (rBO != null && rBO.Read() == true)
            {
                // Without a billing role there is no office rate to consult, so the role side is
                // either the entered costs or zeros.
                if (billingRoleId == null || billingRoleId == new System.Guid(NULLID))
                {
                    // Role columns get zeros with the resource rate's currency, while the resource
                    // side keeps the entered values.
                    if (costRateToUse == true)
                    {
                        retValues[0] = costRate;
                        retValues[1] = costCurrency;
                        retValues[2] = 0m;
                        retValues[3] = rBO.GetString("Currency");
                        retValues[4] = OTCostRate;
                        retValues[5] = 0m;
                    }
                    else
                    {
                        // Resource cost is the daily or hourly resource rate times the burden
                        // multiplier.
                        retValues[0] = (GetCostRateByBillingType(billingType, rBO.GetDecimal("DailyCostRate"), rBO.GetDecimal("HourlyCostRate")) * mBurdenRate);
                        retValues[1] = rBO.GetString("Currency");
                        retValues[2] = costRate;
                        retValues[3] = costCurrency;
                        // Overtime here is the resource's own OverTimeCostRate times burden, not
                        // the conversion factor used for office rates.
                        retValues[4] = (rBO.GetDecimal("OverTimeCostRate") * mBurdenRate);
                        retValues[5] = OTCostRate;
                    }
                }
                else
                {
                    // With both a resource and a role, the office rate for that role is looked up
                    // as well.
                    rBoth = GetBillingOfficeRates((System.Guid)billingOfficeId, (System.Guid)billingRoleId, BillingCurrency, (SmartDate)System.DateTime.Now);
                    if (rBoth != null && rBoth.Read() == true)
                    {
                        // Flag set: resource side keeps the entered values and the role side comes
                        // from the office rate, as in the first case.
                        if (costRateToUse == true)
                        {
                            retValues[0] = costRate;
                            retValues[1] = costCurrency;
                            retValues[2] = (GetCostRateByBillingType(billingType, rBoth.GetDecimal("DailyCostRate"), rBoth.GetDecimal("HourlyCostRate")) * mBurdenRate);
                            retValues[3] = rBoth.GetString("BillingCurrency");
                            retValues[4] = OTCostRate;
                            retValues[5] = ((decimal)retValues[2] * mConversionFactor);
                        }
                        else
                        {
                            // Flag clear: the resource side comes from the resource rate and the
                            // office row is read but not used for any column.
                            retValues[0] = (GetCostRateByBillingType(billingType, rBO.GetDecimal("DailyCostRate"), rBO.GetDecimal("HourlyCostRate")) * mBurdenRate);
                            retValues[1] = rBO.GetString("Currency");
                            retValues[2] = costRate;
                            retValues[3] = costCurrency;
                            retValues[4] = (rBO.GetDecimal("OverTimeCostRate") * mBurdenRate);
                            retValues[5] = OTCostRate;
                        }
                    }
                    else if (costRateToUse == true)
                    {
                        // Office row missing with the flag set: role columns become zeros in the
                        // engagement's billing currency.
                        retValues[0] = costRate;
                        retValues[1] = costCurrency;
                        retValues[2] = 0m;
                        retValues[3] = BillingCurrency;
                        retValues[4] = OTCostRate;
                        retValues[5] = 0m;
                    }
                    else
                    {
                        // Office row missing with the flag clear: same result as the resource-only
                        // branch above.
                        retValues[0] = (GetCostRateByBillingType(billingType, rBO.GetDecimal("DailyCostRate"), rBO.GetDecimal("HourlyCostRate")) * mBurdenRate);
                        retValues[1] = rBO.GetString("Currency");
                        retValues[2] = costRate;
                        retValues[3] = costCurrency;
                        retValues[4] = (rBO.GetDecimal("OverTimeCostRate") * mBurdenRate);
                        retValues[5] = OTCostRate;
                    }
                }
            }
            else
            {
                // With no resource rate row every cost is 0m; the resource currency is the entered
                // cost currency and the role currency the engagement's billing currency.
                retValues[0] = 0m;
                retValues[1] = costCurrency;
                retValues[2] = 0m;
                retValues[3] = BillingCurrency;
                retValues[4] = 0m;
                retValues[5] = 0m;
            }

            // Both readers are closed here because the branches above may have opened either or
            // both.
            if (rBO != null)
            {
                rBO.Close();
                rBO = null;
            }
            if (rBoth != null)
            {
                rBoth.Close();
                rBoth = null;
            }

            // Returned as an object array, so callers cast each element; Child_Insert relies on
            // the fixed index order.
            return retValues;
       }

        /// <summary>
        /// Returns a reader over the single latest active, non-deleted office rate for the office
        /// and role, or null when the role is NULLID; the caller owns the reader and must close it,
        /// as GetCost does.
        /// </summary>
        internal static CPSafeDataReader GetBillingOfficeRates(
                                                                System.Guid billingOfficeId, 
                                                                System.Guid billingRoleId, 
                                                                string BillingCurrency, 
                                                                Csla.SmartDate EffectiveDate)
        {
            bool Add_BillingRoleId_WC = false;
            bool Add_BillingCurrency_WC = false;
            bool Add_EffectiveDate_WC = false;

            // With a NULLID role no query runs and null comes back, which GetCost treats the same
            // as an empty result.
            if (billingRoleId != new System.Guid(NULLID))
            {
                Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase db = CPUtilities.CreateDatabase();
                StringBuilder sbWhereQuery = new StringBuilder();
                // TOP 1 with the descending EffectiveDate order below picks the newest rate that
                // passes every filter.
                sbWhereQuery.Append("SELECT TOP 1 B.Description AS BillingRoleDescription, C.Description AS CurrencyDescription, BO.* " +
                                " FROM BillingOfficeRate BO WITH (NOLOCK) INNER JOIN CurrencyDescription C WITH (NOLOCK) ON BO.BillingCurrency = C.Code " +
                                " INNER JOIN BillingRole B WITH (NOLOCK) ON BO.BillingRoleId = B.BillingRoleId " +
                                " WHERE BO.Deleted = 0 AND BO.Active = 1 AND BO.BillingOfficeId = @BillingOfficeId ");
                if (billingRoleId != new System.Guid(NULLID))
                {
                    Add_BillingRoleId_WC = true;
                    sbWhereQuery.Append(" AND BO.BillingRoleId = @BillingRoleId ");
                }
                // An empty currency adds no currency filter, so any currency may match.
                if (BillingCurrency != "")
                {
                    Add_BillingCurrency_WC = true;
                    sbWhereQuery.Append(" AND BO.BillingCurrency = @BillingCurrency ");
                }
                // The date filter keeps future-dated rates out, so the newest rate already in
                // effect wins.
                if (EffectiveDate != null)
                {
                    Add_EffectiveDate_WC = true;
                    sbWhereQuery.Append(" AND BO.EffectiveDate <= @EffectiveDate ");
                }
                sbWhereQuery.Append(" Order by BO.EffectiveDate DESC");
                using (DbCommand dmdCmd = CPUtilities.GetSqlStringCommand(db, sbWhereQuery.ToString()))
                {
                    // Each optional parameter is added only when its clause was appended, keeping
                    // the SQL text and parameter list in step.
                    db.AddInParameter(dmdCmd, "@BillingOfficeId", DbType.Guid, billingOfficeId);
                    if (Add_BillingRoleId_WC == true) db.AddInParameter(dmdCmd, "@BillingRoleId", DbType.Guid, billingRoleId);
                    if (Add_BillingCurrency_WC == true) db.AddInParameter(dmdCmd, "@BillingCurrency", DbType.String, BillingCurrency);
                    if (Add_EffectiveDate_WC == true) db.AddInParameter(dmdCmd, "@EffectiveDate", DbType.DateTime, EffectiveDate);
                    // The command is disposed when the using block ends, but the reader is
                    // returned open for the caller to read and close.
                    return new CPSafeDataReader(db.ExecuteReader(dmdCmd));
                }
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Returns a reader over the latest active rate of a non-deleted resource, optionally
        /// filtered by currency and date; unlike GetBillingOfficeRates it never returns null.
        /// </summary>
        internal static CPSafeDataReader GetResourceProfileRates(
                                                                    System.Guid resourceId, 
                                                                    string Currency, 
                                                                    Csla.SmartDate EffectiveDate)
        {
            bool Add_Currency_WC = false;
            bool Add_EffectiveDate_WC = false;
            Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sbWhereQuery = new StringBuilder();
            // Tables are joined in the WHERE clause, which also requires the rate's currency to
            // exist in CurrencyDescription.
            sbWhereQuery.Append("SELECT TOP 1 R.Name as ResourceName, C.Description as CurrencyDescription, RR.* " +
                            " FROM Resources R  WITH (NOLOCK), ResourceRate RR  WITH (NOLOCK), CurrencyDescription C WITH (NOLOCK) " +
                            " WHERE R.Deleted = 0 AND RR.Active = 1 AND RR.Currency = C.Code AND R.ResourceId = RR.ResourceId " +
                            " AND RR.ResourceId = @ResourceId ");
            // GetCost passes an empty string, so it gets the resource's latest rate in any
            // currency.
            if (Currency != "")
            {
                Add_Currency_WC = true;
                sbWhereQuery.Append("  AND RR.Currency = @Currency ");
            }
            if (EffectiveDate != null)
            {
                Add_EffectiveDate_WC = true;
                sbWhereQuery.Append(" AND RR.EffectiveDate <= @EffectiveDate ");
            }
            sbWhereQuery.Append(" Order by RR.EffectiveDate DESC");
            using (DbCommand dmdCmd = CPUtilities.GetSqlStringCommand(db, sbWhereQuery.ToString()))
            {
                db.AddInParameter(dmdCmd, "@ResourceId", DbType.Guid, resourceId);
                if (Add_Currency_WC == true) db.AddInParameter(dmdCmd, "@Currency", DbType.String, Currency);
                if (Add_EffectiveDate_WC == true) db.AddInParameter(dmdCmd, "@EffectiveDate", DbType.DateTime, EffectiveDate);
                // The reader stays open after the command is disposed, and the caller must close
                // it.
                return new CPSafeDataReader(db.ExecuteReader(dmdCmd));
            }
        }

        /// <summary>
        /// Picks the daily rate when the billing type contains an uppercase D and the hourly rate
        /// otherwise; for example "D" returns DailyCostRate and an empty type returns
        /// HourlyCostRate.
        /// </summary>
        internal static Decimal GetCostRateByBillingType(string BillingType, decimal DailyCostRate, decimal HourlyCostRate)
        {
            if (BillingType.IndexOf("D") >= 0)
            {
                return DailyCostRate;
            }
            else
            {
                return HourlyCostRate;
            }
        }

        internal static decimal GetHoursPerDay(System.Guid StaffingWorkgroupId)
        {
            // Defaults to 8 hours when the workgroup has no entry; GetCost divides by this value,
            // so it must not be zero.
            decimal retValue = 8;
            Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder query = new StringBuilder();
            // The table function is filtered by EntityId, which here is the engagement's
            // associated workgroup, or NULLID when the engagement row was missing.
            query.Append("SELECT ConversionToDay FROM  dbo.FT_GetConversionToDay() Where EntityId=@StaffingWorkgroupId ");
            using (DbCommand dmdCmd = CPUtilities.GetSqlStringCommand(db, query.ToString()))
            {
                db.AddInParameter(dmdCmd, "@StaffingWorkgroupId", DbType.Guid, StaffingWorkgroupId);
                using (CPSafeDataReader rBO = new CPSafeDataReader(db.ExecuteReader(dmdCmd)))
                {
                    // Only the first row is read; any further rows for the same workgroup are
                    // ignored.
                    if (rBO.Read())
                    {
                        retValue = rBO.GetDecimal("ConversionToDay");
                    }
                }
            }
            return retValue;
        }
        #endregion
    }
}
