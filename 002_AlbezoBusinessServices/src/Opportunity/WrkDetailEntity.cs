using System;
using System.Collections.Generic;
using System.Data;
using System.Xml.Serialization;
using Csla;
using Csla.Core;
using Csla.Data;
using System.Resources;
using System.Data.Common;
using System.Text;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.Enumerations;
using Albezo.CommonServices.Logging;
using Albezo.CommonServices.BackgroundJobs;
using System.Security.Principal;
using Albezo.CommonServices.BO.Data;
using System.Data.SqlClient;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.Security;

namespace Albezo.BusinessServices.Opportunity
{
    #region Business Obejct Code

    /// <summary>
    /// This is a generated <see cref="WrkDetailEntity"/> business object.
    /// </summary>
    /// <remarks>
    /// This class is an editable child object.<br/>
    /// It is the item object of the <see cref="WrkViewEntity"/> collection.<br/>
    /// </remarks>
    [Serializable]
    public class WrkDetailEntity : Albezo.CommonServices.BO.CPBusinessBase<WrkDetailEntity>, Albezo.CommonServices.BO.IMetadata
    {
        #region " Fields "

        /// <summary>
        /// Set by PropertyHasChanged. It gates DetailEntityDataChangeRule so that unedited details
        /// skip the fiscal period checks.
        /// </summary>
        private bool changeRule_Changed;

        #endregion

        #region " Properties "

        #region " Public Properties"

        /// <summary>
        /// A new cache instance is built on each read. The lookup key is this class name.
        /// </summary>
        public Albezo.CommonServices.MetaDataV2.MetaDataEntityList MetaData
        {
            get
            {
                MetadataCache cache = new MetadataCache();
                return cache.Get("WrkDetailEntity");
            }
        }

        /// <summary>
        /// Maintains metadata about <see cref="CurrentStartDate"/> property.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> CurrentStartDateProperty = RegisterProperty<SmartDate>(c => c.CurrentStartDate);
        /// <summary>
        /// Gets the Current start date.
        /// </summary>
        /// <value>The Current start date.</value>
        public SmartDate CurrentStartDate
        {
            get { return GetProperty(CurrentStartDateProperty); }
            set { SetProperty(CurrentStartDateProperty, value); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="EditPastFiscal"/> property.
        /// </summary>
        public static readonly PropertyInfo<bool> EditPastFiscalProperty = RegisterProperty<bool>(c => c.EditPastFiscal);
        /// <summary>
        /// Gets whether past fiscal periods may be edited.
        /// </summary>
        /// <value>Whether past fiscal periods may be edited.</value>
        public bool EditPastFiscal
        {
            get { return GetProperty(EditPastFiscalProperty); }
            set { SetProperty(EditPastFiscalProperty, value); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="BillingOfficeStartDate"/> property.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> BillingOfficeStartDateProperty = RegisterProperty<SmartDate>(c => c.BillingOfficeStartDate);
        /// <summary>
        /// Gets the Billing office start date.
        /// </summary>
        /// <value>The Billing office start date.</value>
        public SmartDate BillingOfficeStartDate
        {
            get { return GetProperty(BillingOfficeStartDateProperty); }
            set { SetProperty(BillingOfficeStartDateProperty, value); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="OriginalDetailEntity"/> property.
        /// </summary>
        public static readonly PropertyInfo<WrkDetailEntity> OriginalDetailEntityProperty = RegisterProperty<WrkDetailEntity>(c => c.OriginalDetailEntity);
        /// <summary>
        /// Gets the Original Detail Entity
        /// </summary>
        /// <value>The Original Detail Entity.</value>
        public WrkDetailEntity OriginalDetailEntity
        {
            get { return GetProperty(OriginalDetailEntityProperty); }
            set { SetProperty(OriginalDetailEntityProperty, value); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="SaveFiscalPeriod"/> property.
        /// </summary>
        public static readonly PropertyInfo<bool> SaveFiscalPeriodProperty = RegisterProperty<bool>(c => c.SaveFiscalPeriod, string.Empty, true);
        /// <summary>
        /// Gets whether the fiscal periods are saved.
        /// </summary>
        /// <value>Whether the fiscal periods are saved.</value>
        public bool SaveFiscalPeriod
        {
            get { return GetProperty(SaveFiscalPeriodProperty); }
            set { SetProperty(SaveFiscalPeriodProperty, value); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="FPBillingOfficeId"/> property.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> FPBillingOfficeIdProperty = RegisterProperty<IdentityField<Guid?>>(c => c.FPBillingOfficeId);
        /// <summary>
        /// Gets the fiscal period billing office unique identifier.
        /// </summary>
        /// <value>The fiscal period billing office unique identifier.</value>
        public IdentityField<Guid?> FPBillingOfficeId
        {
            get { return GetProperty(FPBillingOfficeIdProperty); }
            set { SetProperty(FPBillingOfficeIdProperty, value); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="OpportunityDetailId"/> property.
        /// </summary>
        public static readonly PropertyInfo<Guid> OpportunityDetailIdProperty = RegisterProperty<Guid>(p => p.OpportunityDetailId);
        /// <summary>
        /// Gets the Opportunity detail unique identifier.
        /// </summary>
        /// <value>The Opportunity detail unique identifier.</value>
        public Guid OpportunityDetailId
        {
            get { return GetProperty(OpportunityDetailIdProperty); }
            set { SetProperty(OpportunityDetailIdProperty, value); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="OpportunityId"/> property.
        /// </summary>
        public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(p => p.OpportunityId);
        /// <summary>
        /// Gets the Opportunity unique identifier.
        /// </summary>
        /// <value>The Opportunity unique identifier.</value>
        public Guid OpportunityId
        {
            get { return GetProperty(OpportunityIdProperty); }
            set { SetProperty(OpportunityIdProperty, value); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="ProductId"/> property.
        /// </summary>
        public static readonly PropertyInfo<Guid> ProductIdProperty = RegisterProperty<Guid>(p => p.ProductId);
        /// <summary>
        /// Gets the Product unique identifier.
        /// </summary>
        /// <value>The Product unique identifier.</value>
        public Guid ProductId
        {
            get { return GetProperty(ProductIdProperty); }
            set { SetProperty(ProductIdProperty, value); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="ProductName"/> property.
        /// </summary>
        public static readonly PropertyInfo<string> ProductNameProperty = RegisterProperty<string>(p => p.ProductName);
        /// <summary>
        /// Gets the Product Name value.
        /// </summary>
        /// <value>The Product Name value.</value>
        public string ProductName
        {
            get { return GetProperty(ProductNameProperty); }
            set { SetProperty(ProductNameProperty, value); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="DetailDate"/> property.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> DetailDateProperty = RegisterProperty<SmartDate>(p => p.DetailDate);
        /// <summary>
        /// Gets the Detail date.
        /// </summary>
        /// <value>The Detail date.</value>
        public SmartDate DetailDate
        {
            get { return GetProperty(DetailDateProperty); }
            set { SetProperty(DetailDateProperty, value); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="Qty"/> property.
        /// </summary>
        public static readonly PropertyInfo<decimal> QtyProperty = RegisterProperty<decimal>(p => p.Qty);
        /// <summary>
        /// Gets the Qty.
        /// </summary>
        /// <value>The Qty.</value>
        public decimal Qty
        {
            get { return GetProperty(QtyProperty); }
            set { SetProperty(QtyProperty, value); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="Price"/> property.
        /// </summary>
        public static readonly PropertyInfo<decimal> PriceProperty = RegisterProperty<decimal>(p => p.Price);
        /// <summary>
        /// Gets the Price.
        /// </summary>
        /// <value>The Price.</value>
        public decimal Price
        {
            get { return GetProperty(PriceProperty); }
            set { SetProperty(PriceProperty, value); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="AdjustedPrice"/> property.
        /// </summary>
        public static readonly PropertyInfo<decimal> AdjustedPriceProperty = RegisterProperty<decimal>(p => p.AdjustedPrice);
        /// <summary>
        /// Gets the Adjusted price.
        /// </summary>
        /// <value>The Adjusted price.</value>
        public decimal AdjustedPrice
        {
            get { return GetProperty(AdjustedPriceProperty); }
            set { SetProperty(AdjustedPriceProperty, value); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="Cost"/> property.
        /// </summary>
        public static readonly PropertyInfo<decimal> CostProperty = RegisterProperty<decimal>(p => p.Cost);
        /// <summary>
        /// Gets the Cost.
        /// </summary>
        /// <value>The Cost.</value>
        public decimal Cost
        {
            get { return GetProperty(CostProperty); }
            set { SetProperty(CostProperty, value); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="NegotiatedCost"/> property.
        /// </summary>
        public static readonly PropertyInfo<decimal> NegotiatedCostProperty = RegisterProperty<decimal>(p => p.NegotiatedCost);
        /// <summary>
        /// Gets the Negotiated cost.
        /// </summary>
        /// <value>The Negotiated cost.</value>
        public decimal NegotiatedCost
        {
            get { return GetProperty(NegotiatedCostProperty); }
            set { SetProperty(NegotiatedCostProperty, value); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="Capital"/> property.
        /// </summary>
        public static readonly PropertyInfo<bool> CapitalProperty = RegisterProperty<bool>(p => p.Capital);
        /// <summary>
        /// Gets the Capital value.
        /// </summary>
        /// <value>The Capital value.</value>
        public bool Capital
        {
            get { return GetProperty(CapitalProperty); }
            set { SetProperty(CapitalProperty, value); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="Discount"/> property.
        /// </summary>
        public static readonly PropertyInfo<decimal> DiscountProperty = RegisterProperty<decimal>(p => p.Discount);
        /// <summary>
        /// Gets the Discount.
        /// </summary>
        /// <value>The Discount.</value>
        public decimal Discount
        {
            get { return GetProperty(DiscountProperty); }
            set { SetProperty(DiscountProperty, value); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="ManualRecord"/> property.
        /// </summary>
        public static readonly PropertyInfo<bool> ManualRecordProperty = RegisterProperty<bool>(p => p.ManualRecord);
        /// <summary>
        /// Gets the manual record.
        /// </summary>
        /// <value>The manual record.</value>
        public bool ManualRecord
        {
            get { return GetProperty(ManualRecordProperty); }
            set { SetProperty(ManualRecordProperty, value); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="DistributeEvenly"/> property.
        /// </summary>
        public static readonly PropertyInfo<bool> DistributeEvenlyProperty = RegisterProperty<bool>(p => p.DistributeEvenly);
        /// <summary>
        /// Gets the Distribute Evenly.
        /// </summary>
        /// <value>The Distribute Evenly.</value>
        public bool DistributeEvenly
        {
            get { return GetProperty(DistributeEvenlyProperty); }
            set { SetProperty(DistributeEvenlyProperty, value); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="UserAction"/> property.
        /// </summary>
        public static readonly PropertyInfo<string> UserActionProperty = RegisterProperty<string>(p => p.UserAction);
        /// <summary>
        /// Gets the User action.
        /// </summary>
        /// <value>The User action.</value>
        public string UserAction
        {
            get { return GetProperty(UserActionProperty); }
            set { SetProperty(UserActionProperty, value); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="UserResourceId"/> property.
        /// </summary>
        public static readonly PropertyInfo<Guid> UserResourceIdProperty = RegisterProperty<Guid>(p => p.UserResourceId);
        /// <summary>
        /// Gets the Product detail user resource unique identifier.
        /// </summary>
        /// <value>The Product detail user resource unique identifier.</value>
        public Guid UserResourceId
        {
            get { return GetProperty(UserResourceIdProperty); }
            set { SetProperty(UserResourceIdProperty, value); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="RowNum"/> property.
        /// </summary>
        public static readonly PropertyInfo<int> RowNumProperty = RegisterProperty<int>(p => p.RowNum);
        /// <summary>
        /// Gets the Row number.
        /// </summary>
        /// <value>The Row number.</value>
        public int RowNum
        {
            get { return GetProperty(RowNumProperty); }
            set { SetProperty(RowNumProperty, value); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="Comments"/> property.
        /// </summary>
        public static readonly PropertyInfo<string> CommentsProperty = RegisterProperty<string>(p => p.Comments);
        /// <summary>
        /// Gets the Comments.
        /// </summary>
        /// <value>The Comments.</value>
        public string Comments
        {
            get { return GetProperty(CommentsProperty); }
            set { SetProperty(CommentsProperty, value); }
        }

        /// <summary>
        /// Maintains metadata about <see cref="IsLinkedToFundingSource"/> property.
        /// </summary>
        public static readonly PropertyInfo<bool> IsLinkedToFundingSourceProperty = RegisterProperty<bool>(p => p.IsLinkedToFundingSource);
        /// <summary>
        /// Gets the Is linked to funding source.
        /// </summary>
        /// <value>The Is linked to funding source.</value>
        public bool IsLinkedToFundingSource
        {
            get { return GetProperty(IsLinkedToFundingSourceProperty); }
            set { SetProperty(IsLinkedToFundingSourceProperty, value); }
        }

        #endregion

        #endregion

        #region " Validation Rules "

        /// <summary>
        /// Add the validation rules that have been created for this object.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();

            // The rule captions are loaded for this page content id. The same id is used for the
            // caption of the Comments special-character rule.
            MobileList<string> pageContentIds = new MobileList<string>();
            pageContentIds.Add("98201");
            var loadRules = BusinessRulesLoaderCommand.Execute(pageContentIds, "WrkDetailEntity");
            AddRules(loadRules.PageContent, loadRules.MetaData);
        }

        /// <summary>
        /// Applies the business rules (CPI and custom).
        /// </summary>
        /// <param name="pc">The page content.</param>
        /// <param name="metaData">The meta data.</param>
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            // Either part may be missing. Each set of rules is added only when its source was
            // loaded.
            if (metaData != null)
            {
                metaData.AddMetaDataRules(BusinessRules, FieldManager, CPMetadataMode.EntityEditor);
            }
            if (pc != null)
            {

                BusinessRules.AddRule(new GuidRequiredRule(OpportunityDetailIdProperty, pc.GetPageContentValue("X-OpportunityDetailId"), "60055", (int)CPAPIResults.X_ParamRequired));
                BusinessRules.AddRule(new GuidRequiredRule(OpportunityIdProperty, pc.GetPageContentValue("X-OpportunityId"), "60055", (int)CPAPIResults.X_ParamRequired));
                BusinessRules.AddRule(new GuidRequiredRule(ProductIdProperty, string.Empty, "91995")); //Product needs to selected]
                BusinessRules.AddRule(new DateRequiredRule(DetailDateProperty, string.Empty, "65041")); //Date is require field
                BusinessRules.AddRule(new ValidateSpecialCharRule(CommentsProperty, pc.GetPageContentValue("98201"), "96211", (int)CPAPIResults.X_ParamRequired));
                // Discount may go as low as -99999999.99 but no higher than 100. Above 100 the
                // discounted price would turn negative.
                BusinessRules.AddRule(new ValidateDecimalValueRule(DiscountProperty, string.Empty, "90767", -99999999.99m, 100.00m, (int)CPAPIResults.X_ParamRequired));
                // The quantity bounds have two decimal places. The cost and price bounds below
                // have four, matching the maximum checked in StandardPriceAndDiscountRule.
                BusinessRules.AddRule(new ValidateDecimalValueRule(QtyProperty, string.Empty, "97401", -9999999.99m, 9999999.99m, (int)CPAPIResults.X_ParamRequired));
                BusinessRules.AddRule(new ValidateDecimalValueRule(NegotiatedCostProperty, string.Empty, "70256", -999999999999.9999m, 999999999999.9999m, (int)CPAPIResults.X_ParamRequired));
                BusinessRules.AddRule(new ValidateDecimalValueRule(AdjustedPriceProperty, string.Empty, "70255", -999999999999.9999m, 999999999999.9999m, (int)CPAPIResults.X_ParamRequired));
                // This rule calls OpportunityCommand each time it runs, so each check of the
                // detail date queries the billing office dates.
                BusinessRules.AddRule(new DetailDateWithinBODateRangeRule(DetailDateProperty, string.Empty));
                // A null primary property makes this an object-level rule. Its error is not tied
                // to a single field.
                BusinessRules.AddRule(new StandardPriceAndDiscountRule(null, string.Empty)); //Price after discount cannot exceed the maximum value
                BusinessRules.AddRule(new QuantityAndCostPriceRule(null, string.Empty)); //Cost and Qty both cannot be less than 0
                // This rule only fires after a tracked property changes. See PropertyHasChanged.
                BusinessRules.AddRule(new DetailEntityDataChangeRule(null, string.Empty)); //Details in a past fiscal period cannot be changed

            }
        }

        #endregion

        #region " Business Rule Classes "

        /// <summary>
        /// Detail Entity data change error check.
        /// </summary>
        private class DetailEntityDataChangeRule : CPBusinessRule
        {
            private const string DEFAULT_PAGECONTENTID = "71242";

            /// <summary>DetailEntityDataChangeRule required constructor
            /// </summary>
            /// <param name="primaryProperty">PropertyInfo value</param>
            /// <param name="fieldCaption">field caption</param>
            public DetailEntityDataChangeRule(IPropertyInfo primaryProperty, string fieldCaption)
                : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, (int)CPAPIResults.X_ParamRequired)
            {
            }

            public DetailEntityDataChangeRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
            }

            /// <summary>
            /// Compares the live values with the snapshot taken at fetch time. Returns false and
            /// sets pageContentId to the message to show. A detail created through Create or
            /// Child_Fetch has no snapshot, so it always passes here.
            /// </summary>
            private bool CheckDates(WrkDetailEntity obj, ref string pageContentId)
            {
                SmartDate currentStartDate = obj.CurrentStartDate;

                if (obj.OriginalDetailEntity == null)
                    return true;

                // If the detail was originally dated before the current fiscal start date, this
                // fails before any field is compared. So whenever the change flag is set, a
                // past-period detail cannot pass this rule unless EditPastFiscal is true, even if
                // the edited values equal the originals.
                if(obj.OriginalDetailEntity.DetailDate < currentStartDate && !obj.EditPastFiscal)
                {
                    pageContentId = "70257"; // Cannot modify or delete a detail in a past fiscal period.
                    return false;
                }

                // Only the six amount and date fields count as a change here. Product, comments,
                // discount and flags are not compared with the snapshot.
                if (obj.Qty != obj.OriginalDetailEntity.Qty 
                || obj.AdjustedPrice != obj.OriginalDetailEntity.AdjustedPrice
                || obj.Cost != obj.OriginalDetailEntity.Cost
                || obj.DetailDate != obj.OriginalDetailEntity.DetailDate
                || obj.NegotiatedCost != obj.OriginalDetailEntity.NegotiatedCost
                || obj.Price != obj.OriginalDetailEntity.Price)
                {
                    if(obj.OriginalDetailEntity.DetailDate < currentStartDate && !obj.EditPastFiscal)
                    {
                        pageContentId = "70257"; // Cannot modify or delete a detail in a past fiscal period.
                        return false;
                    }

                    if(obj.DetailDate != obj.OriginalDetailEntity.DetailDate && obj.OriginalDetailEntity.DetailDate < currentStartDate && !obj.EditPastFiscal)
                    {
                        pageContentId = "70258"; // Cannot change the detail date of a detail in a past fiscal period.
                        return false;
                    }

                    // This blocks moving a detail into a past period as well as out of one.
                    // Example: the current start is 1 July, the detail moves from 15 August to 20
                    // June, and EditPastFiscal is false, so this fails.
                    if(obj.DetailDate < currentStartDate && !obj.EditPastFiscal)
                    {
                        pageContentId = "70258"; // Cannot change the detail date of a detail in a past fiscal period.
                        return false;
                    }
                }

                return true;
            }

            /// <summary>
            /// Execute rule
            /// </summary>
            /// <param name="context">context</param>
            protected override void Execute(global::Csla.Rules.IRuleContext context)
            {
                WrkDetailEntity target = (WrkDetailEntity) context.Target;
                // The rule does nothing until one of the properties listed in PropertyHasChanged
                // has been set. A freshly fetched detail with no edits is never rejected here.
                // Nothing in this class clears the flag once it is set.
                if (target.changeRule_Changed)
                {
                    //Only do the validation if the user has changed the data
                    string messId = string.Empty;
                    if (!CheckDates(target, ref messId))
                    {
                        var message = PageContentNameValueList.GetStrings(messId)
                                                      .GetPageContentValue(messId);
                        context.AddErrorResult(message);
                    }
                }
            }
        }

        /// <summary>
        /// Detail Date Check Within BillingOffice Range Error Check Rule.
        /// </summary>
        private class DetailDateWithinBODateRangeRule : CPBusinessRule
        {
            private const string DEFAULT_PAGECONTENTID = "99909";

            /// <summary>DetailDateWithinBODateRangeRule required consutrctor
            /// </summary>
            /// <param name="primaryProperty">PropertyInfo value</param>
            /// <param name="fieldCaption">field caption</param>
            public DetailDateWithinBODateRangeRule(IPropertyInfo primaryProperty, string fieldCaption)
                : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, (int)CPAPIResults.X_ParamRequired)
            {
                InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            /// <summary>
            /// Detail Date Check Within BillingOffice Range constructor
            /// </summary>
            /// <param name="primaryProperty">The primary property.</param>
            /// <param name="pageContentId">The page content identifier.</param>
            /// <param name="fieldCaption">The field caption.</param>
            /// <param name="apiErrorCode">The API error code.</param>
            public DetailDateWithinBODateRangeRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
                InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            /// <summary>
            /// Execute rule
            /// </summary>
            /// <param name="context">context</param>
            protected override void Execute(global::Csla.Rules.IRuleContext context)
            {
                WrkDetailEntity target = (WrkDetailEntity)context.Target;
                bool valid = false;
                // With no fiscal period billing office there is no range to check, so the date is
                // accepted.
                if (target.FPBillingOfficeId.IsEmpty == false)
                {
                    OpportunityCommand cmd = OpportunityCommand.GetBillingOfficeDates(target.FPBillingOfficeId.Id.Value);
                    SmartDate boStartDate = cmd.StartDate;
                    SmartDate boEndDate = cmd.EndDate;
                    // The primary property is read through InputPropertyValues, which
                    // InputProperties declares in both constructors. Without that declaration the
                    // lookup would have no entry.
                    string detaildate = context.InputPropertyValues[this.PrimaryProperty].ToString();
                    DateTime dtDetailDate;

                    //Validation only when user input detaildate
                    if (!string.IsNullOrEmpty(detaildate))
                    {
                        valid = DateTime.TryParse(detaildate, out dtDetailDate);
                        // The check is inclusive at both ends. Example: for an office range of 1
                        // Jan to 31 Dec, both 1 Jan and 31 Dec pass.
                        valid = new SmartDate(dtDetailDate) >= boStartDate && new SmartDate(dtDetailDate) <= boEndDate;
                    }
                    else
                    {
                        valid = false;
                    }
                }
                else
                {
                    valid = true;
                }

                if (!valid)
                {
                    var message = PageContentNameValueList.GetStrings(this.PageContentId)
                                     .GetPageContentValue(this.PageContentId);
                    context.AddErrorResult(this.PrimaryProperty,message);
                    context.Complete();
                }
            }
        }

        /// <summary>
        /// Price after discount cannot exceed the maximum value Error Check Rule.
        /// </summary>
        private class StandardPriceAndDiscountRule : CPBusinessRule
        {
            private const string DEFAULT_PAGECONTENTID = "94938";

            /// <summary>StandardPriceAndDiscountRule required consutrctor
            /// </summary>
            /// <param name="primaryProperty">PropertyInfo value</param>
            /// <param name="fieldCaption">field caption</param>
            public StandardPriceAndDiscountRule(IPropertyInfo primaryProperty, string fieldCaption)
                : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, (int)CPAPIResults.X_ParamRequired)
            {
            }

            /// <summary>
            /// Price after discount cannot exceed the maximum value constructor
            /// </summary>
            /// <param name="primaryProperty">The primary property.</param>
            /// <param name="pageContentId">The page content identifier.</param>
            /// <param name="fieldCaption">The field caption.</param>
            /// <param name="apiErrorCode">The API error code.</param>
            public StandardPriceAndDiscountRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
            }

            /// <summary>
            /// Execute rule
            /// </summary>
            /// <param name="context">context</param>
            protected override void Execute(global::Csla.Rules.IRuleContext context)
            {
                WrkDetailEntity target = (WrkDetailEntity)context.Target;

                string messId = string.Empty;
                decimal currentMaximumValue = 999999999999.9999m;
                // Discount is a percentage. Example: Discount 10 gives 0.10, and Price 100 becomes
                // 100 × 0.90 = 90. Discount is capped at 100, which gives 0. A negative discount
                // raises the price, so only a negative discount can push a price under the maximum
                // above it.
                decimal discountPercent = target.Discount / 100;

                //Validation
                if ((target.Price * (1 - discountPercent)) > currentMaximumValue)
                {
                    var message = PageContentNameValueList.GetStrings(this.PageContentId).GetPageContentValue(messId, new string[] { currentMaximumValue.ToString() });
                    context.AddErrorResult(message);
                }
            }
        }

        /// <summary>
        /// Quantity And Cost Price BOTH cannot be less than 0 Error Check Rule.
        /// </summary>
        private class QuantityAndCostPriceRule : CPBusinessRule
        {
            private const string DEFAULT_PAGECONTENTID = "70451";

            /// <summary>QuantityAndCostPriceRule required consutrctor
            /// </summary>
            /// <param name="primaryProperty">PropertyInfo value</param>
            /// <param name="fieldCaption">field caption</param>
            public QuantityAndCostPriceRule(IPropertyInfo primaryProperty, string fieldCaption)
                : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, (int)CPAPIResults.X_ParamRequired)
            {
            }

            /// <summary>
            /// Quantity And Cost Price BOTH cannot be less than 0 constructor.
            /// </summary>
            /// <param name="primaryProperty">The primary property.</param>
            /// <param name="pageContentId">The page content identifier.</param>
            /// <param name="fieldCaption">The field caption.</param>
            /// <param name="apiErrorCode">The API error code.</param>
            public QuantityAndCostPriceRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
            }

            /// <summary>
            /// Execute rule
            /// </summary>
            /// <param name="context">context</param>
            protected override void Execute(global::Csla.Rules.IRuleContext context)
            {
                WrkDetailEntity target = (WrkDetailEntity)context.Target;
                bool valid = true;
                string messId = string.Empty;

                // A negative quantity is allowed on its own. It is only rejected together with a
                // negative negotiated cost or a negative adjusted price.
                if (target.Qty < 0 && target.NegotiatedCost < 0)
                {
                    valid = false; // Cost Price/Qty negative not allowed Error
                    messId = DEFAULT_PAGECONTENTID;
                }

                // If both conditions hold, this message replaces the previous one. Only one error
                // is added, and it is the adjusted price message.
                if (target.Qty < 0 && target.AdjustedPrice < 0)
                {
                    valid = false; // Price Adj/Qty negative not allowed Error
                    messId = "70447"; 
                }

                if (!valid)
                {
                    // The strings are looked up by this rule's own PageContentId, but the value is
                    // read by messId, which may be a different id.
                    var message = PageContentNameValueList.GetStrings(this.PageContentId).GetPageContentValue(messId);
                    context.AddErrorResult(message);
                }
            }
        }
        #endregion

        #region " Constructors "

        /// <summary>
        /// Initializes a new instance of the <see cref="WrkDetailEntity"/> class.
        /// </summary>
        /// <remarks> Do not use to create a Csla object. Use factory methods
        /// instead.</remarks>
        public WrkDetailEntity()
        {
            // Use factory methods and do not use direct creation.

            // disable IEditableObject because that is handled in the parent
            DisableIEditableObject = true;
        }

        #endregion

        #region " Factory Methods "

        /// <summary>
        /// Loads a WrkDetailEntity object from the given SafeDataReader.
        /// </summary>
        /// <param name="reader">The SafeDataReader to use.</param>
        /// <returns>A WrkDetailEntity object.</returns>
        internal static WrkDetailEntity GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<WrkDetailEntity>(reader);
        }

        //COPY
        /// <summary>
        /// Factory method used to create a new
        /// <see cref="WrkDetailEntity"/> object.
        /// </summary>
        public static WrkDetailEntity NewWrkDetail(Guid opportunityId)
        {
                // A new GUID is generated for the detail here. Use the other overload to supply
                // it.
                return DataPortal.Create<WrkDetailEntity>(new CriteriaCreateDetailEntity(opportunityId, Guid.NewGuid()));
        }

        public static WrkDetailEntity NewWrkDetail(Guid opportunityId, Guid newWrkDetailId)
        {
                return DataPortal.Create<WrkDetailEntity>(new CriteriaCreateDetailEntity(opportunityId, newWrkDetailId));
        }

        /// <summary>
        /// Factory method used to copy an existing for a specific opp and user
        /// <see cref="WrkDetailEntity"/> object.
        /// </summary>
        public static WrkDetailEntity CopyWrkDetail(Guid opportunityId, Guid ffEntityId, Guid updatedBy, Guid newFFEntityId, int irowNum, Guid fpBillingOfficeId, bool copyAssociation)
        {
                // updatedBy is stored on the criteria but not used in the copy. The user is taken
                // from LoggedInUser instead.
                return  DataPortal.Create<WrkDetailEntity>(new CriteriaCopyDetail(opportunityId, ffEntityId, updatedBy, newFFEntityId, irowNum, fpBillingOfficeId, copyAssociation));
        }

        /// <summary>
        /// Factory method used to load a 
        /// <see cref="WrkDetailEntity"/> object.
        /// </summary>
        /// <param name="id">A Albezo.GlobalConstants.Opportunity.IOpportunityDetailKeys.OpportunityDetailId value indicating which item to retrieve.</param>
        /// <returns>A reference to the fetched <see cref="WrkDetailEntity"/> object.</returns>
        public static WrkDetailEntity GetWrkDetail(Guid id)
        {
            return DataPortal.Fetch<WrkDetailEntity>(new SingleCriteria<WrkDetailEntity, Guid>(id));
        }

        /// <summary>
        /// Factory method used to delete a <see cref="WrkDetailEntity"/> object.
        /// </summary>
        /// <param name="opportunityId">The opportunity unique identifier.</param>
        /// <param name="detailId">The opportunity detail unique identifier.</param>
        /// <param name="userId">The user resource unique identifier.</param>
        public static void DeleteWrkDetail(Guid opportunityId, Guid detailId, Guid userId )
        {
            DataPortal.Delete<WrkDetailEntity>(new CriteriaDeleteDetail(opportunityId, detailId, userId));
        }

        #endregion

        #region " Child Data Access "

        /// <summary>
        /// Initialize the lists for this object.
        /// </summary>
        protected void InitializeLists()
        {
        }

        /// <summary>
        /// Creates a child from an opportunity entity with a fresh detail id. Nothing is read from
        /// the database.
        /// </summary>
        [RunLocal()]
        protected void Child_Create(SingleCriteria<WrkDetailEntity, OpportunityEntity> criteria)
        {
            this.InitializeIdentityFields();
            InitializeLists();
            LoadProperty(OpportunityDetailIdProperty, System.Guid.NewGuid());
            LoadProperty(OpportunityIdProperty, criteria.Value.OpportunityId);

            BusinessRules.CheckRules();
        }

        //COPY
        private void SaveDetailFiscalPeriods(DbTransaction tx, CriteriaCopyDetail criteria)
        {
            Database db = CPUtilities.CreateDatabase();

            using (DbCommand command = CPUtilities.GetStoredProcCommand(db, "Opp_CopyItemsTmpFiscalPeriods"))
            {
                command.Connection = tx.Connection;
                command.Transaction = tx;
                db.AddInParameter(command, "@OpportunityId", DbType.Guid, criteria.OpportunityId);
                db.AddInParameter(command, "@SourceItemId", DbType.Guid, criteria.WrkDetailEntityId);
                db.AddInParameter(command, "@NewItemId", DbType.Guid, criteria.NewWrkDetailEntityId);
                // "P" is the item type passed for detail lines. CopyDetailAssociation passes the
                // same value.
                db.AddInParameter(command, "@ItemType", DbType.String, "P");
                command.ExecuteNonQuery();
            }
        }

        private void SaveDetailFiscalPeriods(DbTransaction tx)
        {
            Database db = CPUtilities.CreateDatabase();

            using (DbCommand command = CPUtilities.GetStoredProcCommand(db, "Opp_SaveTmpDetFiscalPeriods"))
            {
                command.Connection = tx.Connection;
                command.Transaction = tx;
                db.AddInParameter(command, "@OpportunityId", DbType.Guid, this.ReadProperty(OpportunityIdProperty));
                db.AddInParameter(command, "@OpportunityDetailId", DbType.Guid, this.ReadProperty(OpportunityDetailIdProperty));
                // DBValue lets an empty billing office reach the procedure as a database null.
                db.AddInParameter(command, "@FPBillingOfficeId", DbType.Guid, this.ReadProperty(FPBillingOfficeIdProperty).DBValue);
                db.AddInParameter(command, "@ResourceId", DbType.Guid, this.ReadProperty(UserResourceIdProperty));
                // The flag is sent as an Int32, so true becomes 1 and false becomes 0.
                db.AddInParameter(command, "@bAddPastFP", DbType.Int32, this.ReadProperty(EditPastFiscalProperty));
                command.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// The detail id comes from the criteria, so a caller can fix the new id in advance through
        /// the second NewWrkDetail overload.
        /// </summary>
        [RunLocal()]
        protected void DataPortal_Create(CriteriaCreateDetailEntity criteria)
        {
            this.InitializeIdentityFields();
            InitializeLists();

            LoadProperty(OpportunityIdProperty, criteria.OpportunityId);
            LoadProperty(OpportunityDetailIdProperty, criteria.OpportunityDetailId);

            BusinessRules.CheckRules();
        }

        //COPY
        private void CopyOpportunityWrkDetail(DbTransaction tx, CriteriaCopyDetail criteria)
        {
            Database db = CPUtilities.CreateDatabase();

            StringBuilder builder = new StringBuilder();
            builder.Append("INSERT INTO OpportunityWrkDetails ");
            builder.Append("    (OpportunityDetailId, OpportunityId, ProductId, DetailDate, ");
            builder.Append("        Qty, Price, AdjustedPrice, Cost, NegotiatedCost, ");
            builder.Append("        Capital, Discount, ManualRecord, DistributeEvenly, UserAction, ");
            builder.Append("        UserResourceId, RowNum, Comments) ");
            builder.Append("            SELECT @NewOpportunityDetailId, OpportunityId, ProductId, DetailDate, Qty, ");
            builder.Append("               Price, AdjustedPrice, Cost, NegotiatedCost, ");
            // The copy always starts as an inserted row ('I') with ManualRecord and
            // DistributeEvenly cleared. Qty, amounts, discount and comments are carried over
            // unchanged.
            builder.Append("               Capital, Discount, 0, 0, 'I', UserResourceId, @RowNum, Comments ");
            builder.Append("    FROM OpportunityWrkDetails with(nolock) ");
            // The source row is read only from the logged-in user's working rows. If that user has
            // no row for this detail, nothing is inserted and no error is raised.
            builder.Append("    WHERE OpportunityDetailId = @OpportunityDetailId AND UserResourceId = @UserResourceId");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(db, builder.ToString()))
            {
                command.Connection = tx.Connection;
                command.Transaction = tx;
                db.AddInParameter(command, "@NewOpportunityDetailId", DbType.Guid, criteria.NewWrkDetailEntityId);
                db.AddInParameter(command, "@RowNum", DbType.Int32, criteria.iRowNum);
                db.AddInParameter(command, "@OpportunityDetailId", DbType.Guid, criteria.WrkDetailEntityId);
                db.AddInParameter(command, "@UserResourceId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                command.ExecuteNonQuery();
            }
        }

        //COPY
        private void CopyDetailAssociation(DbTransaction tx, CriteriaCopyDetail criteria)
        {
            Database db = CPUtilities.CreateDatabase();

            using (DbCommand command = CPUtilities.GetStoredProcCommand(db, "IP_CopyOppItemsAssociation"))
            {
                command.Connection = tx.Connection;
                command.Transaction = tx;
                db.AddInParameter(command, "@OldId", DbType.Guid, criteria.WrkDetailEntityId);
                db.AddInParameter(command, "@NewId", DbType.Guid, criteria.NewWrkDetailEntityId);
                db.AddInParameter(command, "@Item", DbType.String, "P");
                command.ExecuteNonQuery();
            }
        }

        //COPY
        protected void DataPortal_Create(CriteriaCopyDetail criteria)
        {
            this.InitializeIdentityFields();
            InitializeLists();

            Database db = CPUtilities.CreateDatabase();
            using (SqlConnection connection = (SqlConnection)db.CreateConnection())
            {
                connection.Open();
                DbTransaction tx = connection.BeginTransaction();
                try
                {
                    StringBuilder builder = new StringBuilder();
                    // Opens a gap for the copy. Example: rows 1–5 exist and iRowNum is 3, so rows
                    // 3, 4 and 5 become 4, 5 and 6, and the copy is then inserted at 3.
                    builder.Append("UPDATE OpportunityWrkDetails SET RowNum = RowNum + 1 ");
                    builder.Append("FROM  OpportunityWrkDetails od ");
                    // Only the logged-in user's working rows are shifted. Each user keeps a
                    // separate row order.
                    builder.Append("WHERE UserResourceId = @UserResourceId AND RowNum >= @RowNum ");
                    builder.Append("    AND EXISTS(SELECT TOP 1 1 FROM OpportunityWrkDetails od1 ");
                    // The opportunity is taken from the source detail's own row rather than from
                    // the criteria. This limits the shift to rows of the opportunity that owns the
                    // source detail.
                    builder.Append("            WHERE od1.OpportunityDetailId = @OpportunityDetailId AND od.OpportunityId = od1.OpportunityId)"); // Detail from same Opp

                    using (DbCommand command = CPUtilities.GetSqlStringCommand(db, builder.ToString()))
                    {
                        command.Connection = tx.Connection;
                        command.Transaction = tx;
                        db.AddInParameter(command, "@OpportunityDetailId", DbType.Guid, criteria.WrkDetailEntityId);
                        // The LoggedInUser value in the global context must be a GUID string. If
                        // it is missing, this throws before anything is written and the
                        // transaction is rolled back.
                        db.AddInParameter(command, "@UserResourceId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                        db.AddInParameter(command, "@RowNum", DbType.Int32, criteria.iRowNum);
                        command.ExecuteNonQuery();
                    }

                    // The shift must run before the insert. Otherwise the new row at iRowNum would
                    // itself be moved up by one.
                    CopyOpportunityWrkDetail(tx, criteria);

                    // Fiscal periods are copied only when a billing office is given. Guid.Empty
                    // means there is none.
                    if (!(Guid.Equals(criteria.FPBillingOfficeId, Guid.Empty)))
                    {
                        SaveDetailFiscalPeriods(tx, criteria);
                    }
                    if (criteria.CopyAssociation)
                    {
                        CopyDetailAssociation(tx, criteria);
                    }

                    // The shift, the copy, the fiscal periods and the associations commit or roll
                    // back together. A failure in any step leaves the row order unchanged.
                    tx.Commit();
                }
                catch (System.Exception)
                {
                    tx.Rollback();
                    throw;
                }
                connection.Close();
            }

            // Rules are checked on the object as created. No properties are loaded from the copied
            // row, so only the identity fields are set.
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Loads a <see cref="WrkDetailEntity"/> object from the given SafeDataReader.
        /// </summary>
        /// <param name="reader">The SafeDataReader to use.</param>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            this.InitializeIdentityFields();
            InitializeLists();
            // Rules are checked after loading. The child fetch loads no fiscal dates and no
            // snapshot, so the past-period checks see defaults.
            Fetch(reader);
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Loads a <see cref="WrkDetailEntity"/> object from the given SafeDataReader.
        /// </summary>
        /// <param name="reader">The SafeDataReader to use.</param>
        private void Fetch(CPSafeDataReader reader)
        {
            this.LoadProperty(OpportunityDetailIdProperty, reader.GetGuid("OpportunityDetailId"));
            this.LoadProperty(OpportunityIdProperty, reader.GetGuid("OpportunityId"));
            this.LoadProperty(ProductIdProperty, reader.GetGuid("ProductId"));
            this.LoadProperty(ProductNameProperty, reader.GetString("ProductName"));
            this.LoadProperty(DetailDateProperty, reader.GetSmartDate("DetailDate"));
            this.LoadProperty(QtyProperty, reader.GetDecimal("Qty"));
            this.LoadProperty(PriceProperty, reader.GetDecimal("Price"));
            this.LoadProperty(AdjustedPriceProperty, reader.GetDecimal("AdjustedPrice"));
            this.LoadProperty(CostProperty, reader.GetDecimal("Cost"));
            this.LoadProperty(NegotiatedCostProperty, reader.GetDecimal("NegotiatedCost"));
            this.LoadProperty(CapitalProperty, reader.GetBoolean("Capital"));
            this.LoadProperty(DiscountProperty, reader.GetDecimal("Discount"));
            this.LoadProperty(ManualRecordProperty, reader.GetBoolean("ManualRecord"));
            this.LoadProperty(DistributeEvenlyProperty, reader.GetBoolean("DistributeEvenly"));
            this.LoadProperty(UserActionProperty, reader.GetString("UserAction"));
            this.LoadProperty(UserResourceIdProperty, reader.GetGuid("UserResourceId"));
            this.LoadProperty(RowNumProperty, reader.GetInt32("RowNum"));
            this.LoadProperty(CommentsProperty, reader.GetString("Comments"));
            this.LoadProperty(IsLinkedToFundingSourceProperty, reader.GetBoolean("IsLinkedToFundingSource"));
            // The billing office comes from the opportunity join and may be null. Using the
            // nullable reader keeps an empty identity instead of failing.
            this.LoadProperty(FPBillingOfficeIdProperty, reader.GetNullableIdentityField("FPBillingOfficeId"));
        }

    
        /// <summary>
        /// Loads a <see cref="WrkDetailEntity"/> object from the database.
        /// </summary>
        /// <param name="criteria">An SingleCriteria DTO indicating which <see cref="WrkDetailEntity"/> object to load.</param>
        protected void DataPortal_Fetch(SingleCriteria<WrkDetailEntity, Guid> criteria)
        {
            this.InitializeIdentityFields();
            InitializeLists();

            Database db = CPUtilities.CreateDatabase();

            StringBuilder builder = new StringBuilder();
            builder.Append("SELECT d.OpportunityDetailId, ");
            builder.Append("			d.OpportunityId, ");
            builder.Append("			d.ProductId, ");
            builder.Append("            p.ProductName, ");
            builder.Append("			d.DetailDate, ");
            builder.Append("			d.Qty, ");
            builder.Append("			d.Price, ");
            builder.Append("			d.AdjustedPrice, ");
            builder.Append("			d.Cost, ");
            builder.Append("			d.NegotiatedCost, ");
            builder.Append("			d.Capital, ");
            builder.Append("			d.Discount, ");
            builder.Append("			d.ManualRecord, ");
            builder.Append("			d.DistributeEvenly, ");
            builder.Append("			d.UserAction, ");
            builder.Append("			d.UserResourceId, ");
            builder.Append("			d.RowNum, ");
            builder.Append("			d.Comments, ");
            builder.Append("			d.IsLinkedToFundingSource, ");
            builder.Append("            o.FPBillingOfficeId ");
            builder.Append("FROM OpportunityWrkDetails d WITH(NOLOCK) ");
            // Outer joins keep the detail when the opportunity or product row is missing.
            // FPBillingOfficeId and ProductName then come back as null.
            builder.Append("LEFT OUTER JOIN Opportunity o WITH(NOLOCK) ON d.OpportunityId = o.OpportunityId ");
            builder.Append("LEFT OUTER JOIN Product p WITH (NOLOCK) ON d.ProductId = p.ProductId ");
            builder.Append("WHERE d.OpportunityDetailId = @OpportunityDetailId  ");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(db, builder.ToString()))
            {
                db.AddInParameter(command, "@OpportunityDetailId", DbType.Guid, criteria.Value);
                using (var reader = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    // Only the first row is read. When the detail id matches no row,
                    // RecordNotFoundException is thrown and no rules are run.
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

            // This must run after Fetch, because it needs FPBillingOfficeId from the reader. It
            // must also run before CheckRules, so the date rules see CurrentStartDate.
            LoadCurrentStartDate();

            BusinessRules.CheckRules();
            // The clone is taken after the data and the fiscal dates are loaded. It becomes the
            // baseline that DetailEntityDataChangeRule compares against. Taking it before
            // LoadCurrentStartDate would leave the snapshot without those dates.
            LoadProperty(OriginalDetailEntityProperty, this.Clone());

        }

        //Get the current fiscal start date based on the BillingOffice
        private void LoadCurrentStartDate()
        {
           // This reads FPBillingOfficeId.Id.Value without checking it. The fetch expects the
           // opportunity joined at fetch time to carry a billing office.
           LoadProperty(BillingOfficeStartDateProperty, OpportunityCommand.GetBillingOfficeDates(this.FPBillingOfficeId.Id.Value).StartDate);
            // With EditPastFiscal set, the effective start moves back to the billing office start.
            // That lets every period the office has be edited. Otherwise only periods from the
            // current fiscal period onward can be edited.
            if (ReadProperty(EditPastFiscalProperty))
            {
                LoadProperty(CurrentStartDateProperty, ReadProperty(BillingOfficeStartDateProperty));
            }
            else
            {
                LoadProperty(CurrentStartDateProperty, OpportunityCommand.GetCurrentFiscalDates(this.FPBillingOfficeId.Id.Value).CurrentFPStartDate);
            }
        }

        /// <summary>
        /// Insert a <see cref="WrkDetailEntity"/> object in database using a transaction.
        /// </summary>
        /// <param name="tx">A transaction within which this
        /// command will run, if the data access uses a
        /// transactional model that allows this.</param>
        protected void Child_Insert(DbTransaction tx)
        {
            //For copying purpose we need to check if the row num has to be incremented. ( eg. copy a entire line, and insert in a position between existing details )
            Database db = CPUtilities.CreateDatabase();

            // Shifts the same user's rows of this opportunity, from this RowNum up, by one, so the
            // new row can take RowNum without a duplicate. Appending at the end moves nothing.
            StringBuilder builder = new StringBuilder();
            builder.Append("UPDATE OpportunityWrkDetails SET RowNum = RowNum+1 ");
            builder.Append("WHERE OpportunityId= @OpportunityId AND UserResourceId = @UserResourceId AND RowNum >= @RowNum ");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(db, builder.ToString()))
            {
                command.Connection = tx.Connection;
                command.Transaction = tx;
                db.AddInParameter(command, "@OpportunityId", DbType.Guid, ReadProperty(OpportunityIdProperty));
                db.AddInParameter(command, "@UserResourceId", DbType.Guid, ReadProperty(UserResourceIdProperty));
                db.AddInParameter(command, "@RowNum", DbType.Int32, ReadProperty(RowNumProperty));
                command.ExecuteNonQuery();
            }

            //Insert row
            InsertOpportunityWrkDetail(tx);

            //Save the Fiscal period
            if (ReadProperty<IdentityField<Guid?>>(FPBillingOfficeIdProperty).IsEmpty == false && ReadProperty(DistributeEvenlyProperty) && ReadProperty(SaveFiscalPeriodProperty))
            {
                //next we need to save the fiscal period, they will be inserted into the temp table
                SaveDetailFiscalPeriods(tx);
            }

            // flush all pending data operations
            this.FieldManager.UpdateChildren(tx);
        }

        private void InsertOpportunityWrkDetail(DbTransaction tx)
        {
            Database db = CPUtilities.CreateDatabase();
            StringBuilder builder = new StringBuilder();
            builder.Append("INSERT INTO  [OpportunityWrkDetails] (");
            builder.Append("             OpportunityDetailId ");
            builder.Append("            ,OpportunityId ");
            builder.Append("            ,ProductId ");
            builder.Append("            ,DetailDate ");
            builder.Append("            ,Qty ");
            builder.Append("            ,Price ");
            builder.Append("            ,AdjustedPrice ");
            builder.Append("            ,Cost ");
            builder.Append("            ,NegotiatedCost ");
            builder.Append("            ,Capital ");
            builder.Append("            ,Discount ");
            builder.Append("            ,ManualRecord ");
            builder.Append("            ,DistributeEvenly ");
            builder.Append("            ,UserAction ");
            builder.Append("            ,UserResourceId ");
            builder.Append("            ,RowNum ");
            builder.Append("            ,Comments ");
            builder.Append("            ,IsLinkedToFundingSource ");
            builder.Append(") VALUES (");
            builder.Append("             @OpportunityDetailId ");
            builder.Append("            ,@OpportunityId ");
            builder.Append("            ,@ProductId ");
            builder.Append("            ,@DetailDate ");
            builder.Append("            ,@Qty ");
            builder.Append("            ,@Price ");
            builder.Append("            ,@AdjustedPrice ");
            builder.Append("            ,@Cost ");
            builder.Append("            ,@NegotiatedCost ");
            builder.Append("            ,@Capital ");
            builder.Append("            ,@Discount ");
            builder.Append("            ,@ManualRecord ");
            builder.Append("            ,@DistributeEvenly ");
            builder.Append("            ,@UserAction ");
            builder.Append("            ,@UserResourceId ");
            builder.Append("            ,@RowNum ");
            builder.Append("            ,@Comments ");
            builder.Append("            ,@IsLinkedToFundingSource ");
            builder.Append(")");

                using (DbCommand command = CPUtilities.GetSqlStringCommand(db, builder.ToString()))
                {
                    command.Connection = tx.Connection;
                    command.Transaction = tx;
                    db.AddInParameter(command, "@OpportunityDetailId", DbType.Guid, ReadProperty(OpportunityDetailIdProperty));
                    db.AddInParameter(command, "@OpportunityId", DbType.Guid, ReadProperty(OpportunityIdProperty));
                    db.AddInParameter(command, "@ProductId", DbType.Guid, ReadProperty(ProductIdProperty));
                    db.AddInParameter(command, "@DetailDate", DbType.DateTime, ReadProperty(DetailDateProperty).DBValue);
                    db.AddInParameter(command, "@Qty", DbType.Decimal, ReadProperty(QtyProperty));
                    // Price and NegotiatedCost go out as Currency, while the other amounts go out
                    // as Decimal.
                    db.AddInParameter(command, "@Price", DbType.Currency, ReadProperty(PriceProperty));
                    db.AddInParameter(command, "@AdjustedPrice", DbType.Decimal, ReadProperty(AdjustedPriceProperty));
                    db.AddInParameter(command, "@Cost", DbType.Decimal, ReadProperty(CostProperty));
                    db.AddInParameter(command, "@NegotiatedCost", DbType.Currency, ReadProperty(NegotiatedCostProperty));
                    db.AddInParameter(command, "@Capital", DbType.Boolean, ReadProperty(CapitalProperty));
                    db.AddInParameter(command, "@Discount", DbType.Decimal, ReadProperty(DiscountProperty));
                    db.AddInParameter(command, "@ManualRecord", DbType.Boolean, ReadProperty(ManualRecordProperty));
                    db.AddInParameter(command, "@DistributeEvenly", DbType.Boolean, ReadProperty(DistributeEvenlyProperty));
                    // New rows are always stored with UserAction 'I', whatever the UserAction
                    // property holds. Child_Update writes the property value instead.
                    db.AddInParameter(command, "@UserAction", DbType.AnsiString, "I");
                    db.AddInParameter(command, "@UserResourceId", DbType.Guid, ReadProperty(UserResourceIdProperty));
                    db.AddInParameter(command, "@RowNum", DbType.Int32, ReadProperty(RowNumProperty));
                    db.AddInParameter(command, "@Comments", DbType.String, ReadProperty(CommentsProperty));
                    db.AddInParameter(command, "@IsLinkedToFundingSource", DbType.Boolean, ReadProperty(IsLinkedToFundingSourceProperty));
                    command.ExecuteNonQuery();
                }
        }

        

        /// <summary>
        /// Insert a <see cref="WrkDetailEntity"/> object into database.
        /// </summary>
        protected override void DataPortal_Insert()
        {
            using (SqlConnection connection = (SqlConnection)CPUtilities.CreateDatabase().CreateConnection())
            {
                connection.Open();
                // A fresh connection and transaction wrap the insert. Any exception rolls back
                // both the RowNum shift and the insert, then propagates.
                DbTransaction tx = connection.BeginTransaction();
                try
                {
                    Child_Insert(tx);
                    tx.Commit();
                }
                catch (System.Exception)
                {
                    tx.Rollback();
                    throw;
                }
                connection.Close();
            }

        }

        /// <summary>
        /// Update a <see cref="WrkDetailEntity"/> object in database using a transaction.
        /// </summary>
        /// <param name="tx">A transaction within which this
        /// command will run, if the data access uses a
        /// transactional model that allows this.</param>
        protected void Child_Update(DbTransaction tx)
        {
            Database db = CPUtilities.CreateDatabase();

            StringBuilder builder = new StringBuilder();
            builder.Append("UPDATE  [OpportunityWrkDetails] ");
            builder.Append("SET     OpportunityId = @OpportunityId ");
            builder.Append("       ,ProductId = @ProductId ");
            builder.Append("       ,DetailDate = @DetailDate ");
            builder.Append("       ,Qty = @Qty ");
            builder.Append("       ,Price = @Price ");
            builder.Append("       ,AdjustedPrice = @AdjustedPrice ");
            builder.Append("       ,Cost = @Cost ");
            builder.Append("       ,NegotiatedCost = @NegotiatedCost ");
            builder.Append("       ,Capital = @Capital ");
            builder.Append("       ,Discount = @Discount ");
            builder.Append("       ,ManualRecord = @ManualRecord ");
            builder.Append("       ,DistributeEvenly = @DistributeEvenly ");
            builder.Append("       ,UserAction = @UserAction ");
            // RowNum is written as it stands. Unlike insert, no other rows are shifted, so keeping
            // the order unique on update is the caller's job.
            builder.Append("       ,RowNum = @RowNum ");
            builder.Append("       ,Comments = @Comments ");
            builder.Append("       ,IsLinkedToFundingSource = @IsLinkedToFundingSource ");
            builder.Append("WHERE   OpportunityDetailId = @OpportunityDetailId ");
            // The row is matched by detail id and user. Updating another user's working copy
            // changes no rows and raises no error.
            builder.Append("AND     UserResourceId = @UserResourceId ");

                using (DbCommand command = CPUtilities.GetSqlStringCommand(db, builder.ToString()))
                {
                    command.Connection = tx.Connection;
                    command.Transaction = tx;
                    db.AddInParameter(command, "@OpportunityDetailId", DbType.Guid, ReadProperty(OpportunityDetailIdProperty));
                    db.AddInParameter(command, "@OpportunityId", DbType.Guid, ReadProperty(OpportunityIdProperty));
                    db.AddInParameter(command, "@ProductId", DbType.Guid, ReadProperty(ProductIdProperty));
                    db.AddInParameter(command, "@DetailDate", DbType.DateTime, ReadProperty(DetailDateProperty).DBValue);
                    db.AddInParameter(command, "@Qty", DbType.Decimal, ReadProperty(QtyProperty));
                    db.AddInParameter(command, "@Price", DbType.Currency, ReadProperty(PriceProperty));
                    db.AddInParameter(command, "@AdjustedPrice", DbType.Decimal, ReadProperty(AdjustedPriceProperty));
                    db.AddInParameter(command, "@Cost", DbType.Decimal, ReadProperty(CostProperty));
                    db.AddInParameter(command, "@NegotiatedCost", DbType.Currency, ReadProperty(NegotiatedCostProperty));
                    db.AddInParameter(command, "@Capital", DbType.Boolean, ReadProperty(CapitalProperty));
                    db.AddInParameter(command, "@Discount", DbType.Decimal, ReadProperty(DiscountProperty));
                    db.AddInParameter(command, "@ManualRecord", DbType.Boolean, ReadProperty(ManualRecordProperty));
                    db.AddInParameter(command, "@DistributeEvenly", DbType.Boolean, ReadProperty(DistributeEvenlyProperty));
                    db.AddInParameter(command, "@UserAction", DbType.AnsiString, ReadProperty(UserActionProperty));
                    db.AddInParameter(command, "@UserResourceId", DbType.Guid, ReadProperty(UserResourceIdProperty));
                    db.AddInParameter(command, "@RowNum", DbType.Int32, ReadProperty(RowNumProperty));
                    db.AddInParameter(command, "@Comments", DbType.String, ReadProperty(CommentsProperty));
                    db.AddInParameter(command, "@IsLinkedToFundingSource", DbType.Boolean, ReadProperty(IsLinkedToFundingSourceProperty));
                    command.ExecuteNonQuery();
                }

            // This uses the same three conditions as on insert. The fiscal periods are written
            // after the row, inside the caller's transaction.
            if (ReadProperty<IdentityField<Guid?>>(FPBillingOfficeIdProperty).IsEmpty == false && ReadProperty(DistributeEvenlyProperty) && ReadProperty(SaveFiscalPeriodProperty))
            {
                //next we need to save the fiscal period, they will be inserted into the temp table
                SaveDetailFiscalPeriods(tx);
            }

            // flush all pending data operations
            FieldManager.UpdateChildren(tx);
        }

        /// <summary>
        /// Update a <see cref="WrkDetailEntity"/> object in the database.
        /// </summary>
        protected override void DataPortal_Update()
        {
            using (SqlConnection connection = (SqlConnection)CPUtilities.CreateDatabase().CreateConnection())
            {
                connection.Open();
                // This follows the same pattern as insert: one transaction for the row update and
                // the fiscal period save.
                DbTransaction tx = connection.BeginTransaction();
                try
                {
                    Child_Update(tx);
                    tx.Commit();
                }
                catch (System.Exception)
                {
                    tx.Rollback();
                    throw;
                }
                connection.Close();
            }

        }

        /// <summary>
        /// Self deletes the <see cref="WrkDetailEntity"/> object from database.
        /// </summary>
        /// <param name="tx">A transaction within which this
        /// command will run, if the data access uses a
        /// transactional model that allows this.</param>
        protected void Child_DeleteSelf(DbTransaction tx)
        {

            Database db = CPUtilities.CreateDatabase();

                // The procedure is given the opportunity, the detail and the user. It deletes by
                // those keys only, so the object needs no other loaded data.
                using (DbCommand command = CPUtilities.GetStoredProcCommand(db, "Opp_DeleteTmpDetailsTables"))
                {
                    command.Connection = tx.Connection;
                    command.Transaction = tx;
                    db.AddInParameter(command, "@OpportunityId", DbType.Guid, this.ReadProperty(OpportunityIdProperty));
                    db.AddInParameter(command, "@OpportunityDetailId", DbType.Guid, this.ReadProperty(OpportunityDetailIdProperty));
                    db.AddInParameter(command, "@UserId", DbType.Guid, this.ReadProperty(UserResourceIdProperty));
                    command.ExecuteNonQuery();
                }

        }

        /// <summary>
        /// Self deletes the <see cref="WrkDetailEntity"/> object from database.
        /// </summary>
        protected override void DataPortal_DeleteSelf()
        {
            using (SqlConnection connection = (SqlConnection)CPUtilities.CreateDatabase().CreateConnection())
            {
                connection.Open();
                DbTransaction tx = connection.BeginTransaction();
                try
                {
                    Child_DeleteSelf(tx);
                    tx.Commit();
                }
                catch (System.Exception)
                {
                    tx.Rollback();
                    throw;
                }
                connection.Close();
            }
        }

        /// <summary>
        /// Delete a <see cref="WrkDetailEntity"/> object in the database.
        /// </summary>
        /// <param name="criteria">A criteria object indicating which <see cref="WrkDetailEntity"/> object to delete.</param>
        protected void DataPortal_Delete(CriteriaDeleteDetail criteria)
        {
            // Only the three keys used by Child_DeleteSelf are loaded before the delete.
            LoadProperty(OpportunityIdProperty, criteria.OpportunityId);
            LoadProperty(OpportunityDetailIdProperty, criteria.DetailId);
            LoadProperty(UserResourceIdProperty, criteria.UserId);
            // This opens its own connection and transaction. The delete does not join a caller's
            // transaction.
            DataPortal_DeleteSelf();
        }

        #endregion

        #region " Other "

        /// <summary>
        /// Method call when any property has been changed on
        /// the object. Overrides the same method on
        /// CPBusinessBase so that we can set a flag when
        /// certain properties are modified so that 
        /// certain rules may be skipped.
        /// </summary>
        /// <param name="property">The property that would be changed.</param>
        protected override void PropertyHasChanged(IPropertyInfo property)
        {
            // The base call comes first, so the usual change handling runs before the flag is set.
            base.PropertyHasChanged(property);

            switch(property.Name)
            {
                // These are the properties whose change arms DetailEntityDataChangeRule. Cost,
                // Discount and EditPastFiscal are included here, though CheckDates does not
                // compare Discount.
                case "Qty":
                case "Cost":
                case "Price":
                case "Discount":
                case "DetailDate":
                case "EditPastFiscal":
                case "AdjustedPrice":
                case "NegotiatedCost":
                    changeRule_Changed = true;
                    break;
                default:
                    break;
            }
        }
        #endregion

        #region " Criteria "

        /// <summary>
        /// Criteria used to copy an existing detail.
        /// </summary>
        [Serializable]
        protected internal class CriteriaCopyDetail : CPCriteriaBase<CriteriaCopyDetail>
        {
            public static readonly PropertyInfo<Guid> WrkDetailEntityIdProperty = RegisterProperty<Guid>(c => c.WrkDetailEntityId);
            internal Guid WrkDetailEntityId
            {
                get { return ReadProperty(WrkDetailEntityIdProperty); }
                set { LoadProperty(WrkDetailEntityIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(c => c.OpportunityId);
            internal Guid OpportunityId
            {
                get { return ReadProperty(OpportunityIdProperty); }
                set { LoadProperty(OpportunityIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> NewWrkDetailEntityIdProperty = RegisterProperty<Guid>(c => c.NewWrkDetailEntityId);
            internal Guid NewWrkDetailEntityId
            {
                get { return ReadProperty(NewWrkDetailEntityIdProperty); }
                set { LoadProperty(NewWrkDetailEntityIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> UpdatedByProperty = RegisterProperty<Guid>(c => c.UpdatedBy);
            internal Guid UpdatedBy
            {
                get { return ReadProperty(UpdatedByProperty); }
                set { LoadProperty(UpdatedByProperty, value); }
            }

            public static readonly PropertyInfo<Guid> FPBillingOfficeIdProperty = RegisterProperty<Guid>(c => c.FPBillingOfficeId);
            internal Guid FPBillingOfficeId
            {
                get { return ReadProperty(FPBillingOfficeIdProperty); }
                set { LoadProperty(FPBillingOfficeIdProperty, value); }
            }

            public static readonly PropertyInfo<int> iRowNumProperty = RegisterProperty<int>(c => c.iRowNum);
            internal int iRowNum
            {
                get { return ReadProperty(iRowNumProperty); }
                set { LoadProperty(iRowNumProperty, value); }
            }

            public static readonly PropertyInfo<bool> CopyAssociationProperty = RegisterProperty<bool>(c => c.CopyAssociation);
            internal bool CopyAssociation
            {
                get { return ReadProperty(CopyAssociationProperty); }
                set { LoadProperty(CopyAssociationProperty, value); }
            }

            /// <summary>
            /// This parameterless constructor is here for serialization. Use the full constructor
            /// when building a copy request.
            /// </summary>
            internal CriteriaCopyDetail()
            {
            }

            /// <summary>
            /// detailEntityId is the source row, and newdetailEntityId is the id the copy is
            /// inserted under.
            /// </summary>
            internal CriteriaCopyDetail(Guid opportunityId, Guid detailEntityId, Guid updatedBy, Guid newdetailEntityId, int irowNum, Guid fpBillingOfficeId, bool copyAssociation)
            {
                OpportunityId = opportunityId;
                WrkDetailEntityId = detailEntityId;
                UpdatedBy = updatedBy;
                NewWrkDetailEntityId = newdetailEntityId;
                iRowNum = irowNum;
                FPBillingOfficeId = fpBillingOfficeId;
                CopyAssociation = copyAssociation;
            }
        }

        /// <summary>
        /// Criteria used to create a new detail.
        /// </summary>
        [Serializable]
        protected internal class CriteriaCreateDetailEntity : CPCriteriaBase<CriteriaCreateDetailEntity>
        {
            public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(c => c.OpportunityId);
            internal Guid OpportunityId
            {
                get { return ReadProperty(OpportunityIdProperty); }
                set { LoadProperty(OpportunityIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> OpportunityDetailIdProperty = RegisterProperty<Guid>(c => c.OpportunityDetailId);
            internal Guid OpportunityDetailId
            {
                get { return ReadProperty(OpportunityDetailIdProperty); }
                set { LoadProperty(OpportunityDetailIdProperty, value); }
            }

            internal CriteriaCreateDetailEntity()
            {
            }

            internal CriteriaCreateDetailEntity(Guid opportunityId, Guid opportunityDetailId)
            {
                OpportunityId = opportunityId;
                OpportunityDetailId = opportunityDetailId;
            }
        }

        /// <summary>
        /// Criteria used to delete a detail.
        /// </summary>
        [Serializable]
        protected internal class CriteriaDeleteDetail : CPCriteriaBase<CriteriaDeleteDetail>
        {
            public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(c => c.OpportunityId);
            internal Guid OpportunityId
            {
                get { return ReadProperty(OpportunityIdProperty); }
                set { LoadProperty(OpportunityIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> DetailIdProperty = RegisterProperty<Guid>(c => c.DetailId);
            internal Guid DetailId
            {
                get { return ReadProperty(DetailIdProperty); }
                set { LoadProperty(DetailIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> UserIdProperty = RegisterProperty<Guid>(c => c.UserId);
            internal Guid UserId
            {
                get { return ReadProperty(UserIdProperty); }
                set { LoadProperty(UserIdProperty, value); }
            }

            internal CriteriaDeleteDetail()
            {
            }

            internal CriteriaDeleteDetail(Guid opportunityId, Guid detailId, Guid userId)
            {
                OpportunityId = opportunityId;
                DetailId = detailId;
                UserId = userId;
            }
        }

        #endregion

    }
    #endregion
}
