namespace Albezo.BusinessServices.Engagement
{
    using Albezo.BusinessServices.Shared;
    using Albezo.BusinessServices.TeamFolder;
    using Albezo.CommonServices.BO;
    using Albezo.CommonServices.BO.DataTypes;
    using Csla;
    using System;

    public partial class EngagementEntity : CPBusinessBase<EngagementEntity>, IPropertyTracking, IChangeTracking, IMetadata
    {
        #region string SystemMetaTags

        /// <summary>
        /// Gets or sets the value of the SystemMetaTags property.
        /// </summary>
        /// <value>The value of the SystemMetaTags property.</value>
        public string SystemMetaTags
        {
            // Every accessor here goes through GetProperty and SetProperty, so CSLA authorization,
            // validation rules, dirty tracking and PropertyChanged all apply to each read and
            // write.
            get { return this.GetProperty<string>(systemMetaTagsProperty); }
            set { this.SetProperty<string>(systemMetaTagsProperty, value); }
        }

        #endregion string SystemMetaTags

        #region bool RequestTimeCapital

        /// <summary>
        /// Gets or sets the value of the RequestTimeCapital property.
        /// </summary>
        /// <value>The value of the RequestTimeCapital property.</value>
        public bool RequestTimeCapital
        {
            get { return this.GetProperty<bool>(requestTimeCapitalProperty); }
            set { this.SetProperty<bool>(requestTimeCapitalProperty, value); }
        }

        #endregion bool RequestTimeCapital

        #region bool EnableAutoUpdateRate

        /// <summary>
        /// Gets or sets the value of the EnableAutoUpdateRate property.
        /// </summary>
        /// <value>The value of the EnableAutoUpdateRate property.</value>
        public bool EnableAutoUpdateRate
        {
            get { return this.GetProperty<bool>(enableAutoUpdateRateProperty); }
            set { this.SetProperty<bool>(enableAutoUpdateRateProperty, value); }
        }

        #endregion bool EnableAutoUpdateRate

        #region bool AllowPrjResourceRequest

        /// <summary>
        /// Gets or sets the value of the AllowPrjResourceRequest property.
        /// </summary>
        /// <value>The value of the AllowPrjResourceRequest property.</value>
        public bool AllowPrjResourceRequest
        {
            get { return this.GetProperty<bool>(allowPrjResourceRequestProperty); }
            set { this.SetProperty<bool>(allowPrjResourceRequestProperty, value); }
        }

        #endregion bool AllowPrjResourceRequest

        #region bool AllowTaskResourceRequest

        /// <summary>
        /// Gets or sets the value of the AllowTaskResourceRequest property.
        /// </summary>
        /// <value>The value of the AllowTaskResourceRequest property.</value>
        public bool AllowTaskResourceRequest
        {
            get { return this.GetProperty<bool>(allowTaskResourceRequestProperty); }
            set { this.SetProperty<bool>(allowTaskResourceRequestProperty, value); }
        }

        #endregion bool AllowTaskResourceRequest

        #region Guid CostCenterId

        /// <summary>
        /// Gets or sets the value of the CostCenterId property.
        /// </summary>
        /// <value>The value of the CostCenterId property.</value>
        public IdentityField<Guid> CostCenterId
        {
            // Wraps a non-nullable Guid, unlike the nullable identity fields further down, so a
            // value is always present.
            get { return this.GetProperty<IdentityField<Guid>>(costCenterIdProperty); }
            set { this.SetProperty<IdentityField<Guid>>(costCenterIdProperty, value); }
        }

        #endregion Guid CostCenterId

        #region bool LockTEXfer

        /// <summary>
        /// Gets or sets the value of the LockTEXfer property.
        /// </summary>
        /// <value>The value of the LockTEXfer property.</value>
        public bool LockTEXfer
        {
            get { return this.GetProperty<bool>(lockTEXferProperty); }
            set { this.SetProperty<bool>(lockTEXferProperty, value); }
        }

        #endregion bool LockTEXfer

        #region bool LockDeSubmitTime

        /// <summary>
        /// Gets or sets the value of the LockDeSubmitTime property.
        /// </summary>
        /// <value>The value of the LockDeSubmitTime property.</value>
        public bool LockDeSubmitTime
        {
            get { return this.GetProperty<bool>(lockDeSubmitTimeProperty); }
            set { this.SetProperty<bool>(lockDeSubmitTimeProperty, value); }
        }

        #endregion bool LockDeSubmitTime

        #region SmartDate RevTentDate

        /// <summary>
        /// Gets or sets the value of the RevTentDate property.
        /// </summary>
        /// <value>The value of the RevTentDate property.</value>
        public SmartDate RevTentDate
        {
            // SmartDate, which may be empty.
            get { return this.GetProperty<SmartDate>(revTentDateProperty); }
            set { this.SetProperty<SmartDate>(revTentDateProperty, value); }
        }

        #endregion SmartDate RevTentDate

        #region bool EnableAutoUpdateCost

        /// <summary>
        /// Gets or sets the value of the EnableAutoUpdateCost property.
        /// </summary>
        /// <value>The value of the EnableAutoUpdateCost property.</value>
        public bool EnableAutoUpdateCost
        {
            get { return this.GetProperty<bool>(enableAutoUpdateCostProperty); }
            set { this.SetProperty<bool>(enableAutoUpdateCostProperty, value); }
        }

        #endregion bool EnableAutoUpdateCost

        #region Guid RemitToAddress

        /// <summary>
        /// Gets or sets the value of the RemitToAddress property.
        /// </summary>
        /// <value>The value of the RemitToAddress property.</value>
        public IdentityField<Guid> RemitToAddress
        {
            get { return this.GetProperty<IdentityField<Guid>>(remitToAddressProperty); }
            set { this.SetProperty<IdentityField<Guid>>(remitToAddressProperty, value); }
        }

        #endregion Guid RemitToAddress

        #region bool TaxOnRecordDate

        /// <summary>
        /// Gets or sets the value of the TaxOnRecordDate property.
        /// </summary>
        /// <value>The value of the TaxOnRecordDate property.</value>
        public bool TaxOnRecordDate
        {
            get { return this.GetProperty<bool>(taxOnRecordDateProperty); }
            set { this.SetProperty<bool>(taxOnRecordDateProperty, value); }
        }

        #endregion bool TaxOnRecordDate

        #region bool ShowMainContact

        /// <summary>
        /// Gets or sets the value of the ShowMainContact property.
        /// </summary>
        /// <value>The value of the ShowMainContact property.</value>
        public bool ShowMainContact
        {
            get { return this.GetProperty<bool>(showMainContactProperty); }
            set { this.SetProperty<bool>(showMainContactProperty, value); }
        }

        #endregion bool ShowMainContact

        #region Guid? RequestId

        /// <summary>
        /// Gets or sets the value of the RequestId property.
        /// </summary>
        /// <value>The value of the RequestId property.</value>
        public IdentityField<Guid?> RequestId
        {
            // Nullable identity field, so it may be unset.
            get { return this.GetProperty<IdentityField<Guid?>>(requestIdProperty); }
            set { this.SetProperty<IdentityField<Guid?>>(requestIdProperty, value); }
        }

        #endregion Guid? RequestId

        #region bool RemoveAllowExpenseOveride

        /// <summary>
        /// Gets or sets the value of the RemoveAllowExpenseOveride property.
        /// </summary>
        /// <value>The value of the RemoveAllowExpenseOveride property.</value>
        public bool RemoveAllowExpenseOveride
        {
            get { return this.GetProperty<bool>(removeAllowExpenseOverideProperty); }
            set { this.SetProperty<bool>(removeAllowExpenseOverideProperty, value); }
        }

        #endregion bool RemoveAllowExpenseOveride

        #region Guid? BillToWorkLocationGroupId

        /// <summary>
        /// Gets or sets the value of the BillToWorkLocationGroupId property.
        /// </summary>
        /// <value>The value of the BillToWorkLocationGroupId property.</value>
        public IdentityField<Guid?> BillToWorkLocationGroupId
        {
            get { return this.GetProperty<IdentityField<Guid?>>(billToWorkLocationGroupIdProperty); }
            set { this.SetProperty<IdentityField<Guid?>>(billToWorkLocationGroupIdProperty, value); }
        }

        #endregion Guid? BillToWorkLocationGroupId

        #region Guid? BillToWorkLocationId

        /// <summary>
        /// Gets or sets the value of the BillToWorkLocationId property.
        /// </summary>
        /// <value>The value of the BillToWorkLocationId property.</value>
        public IdentityField<Guid?> BillToWorkLocationId
        {
            get { return this.GetProperty<IdentityField<Guid?>>(billToWorkLocationIdProperty); }
            set { this.SetProperty<IdentityField<Guid?>>(billToWorkLocationIdProperty, value); }
        }

        #endregion Guid? BillToWorkLocationId

        #region Guid? WorkCodeCategoryId

        /// <summary>
        /// Gets or sets the value of the WorkCodeCategoryId property.
        /// </summary>
        /// <value>The value of the WorkCodeCategoryId property.</value>
        public IdentityField<Guid?> WorkCodeCategoryId
        {
            get { return this.GetProperty<IdentityField<Guid?>>(workCodeCategoryIdProperty); }
            set { this.SetProperty<IdentityField<Guid?>>(workCodeCategoryIdProperty, value); }
        }

        #endregion Guid? WorkCodeCategoryId

        #region Guid? WorkCodeId

        /// <summary>
        /// Gets or sets the value of the WorkCodeId property.
        /// </summary>
        /// <value>The value of the WorkCodeId property.</value>
        public IdentityField<Guid?> WorkCodeId
        {
            get { return this.GetProperty<IdentityField<Guid?>>(workCodeIdProperty); }
            set { this.SetProperty<IdentityField<Guid?>>(workCodeIdProperty, value); }
        }

        #endregion Guid? WorkCodeId

        #region bool UpdateBOs

        /// <summary>
        /// Gets or sets the value of the UpdateBOs property.
        /// </summary>
        /// <value>The value of the UpdateBOs property.</value>
        public bool UpdateBOs
        {
            get { return this.GetProperty<bool>(updateBOsProperty); }
            set { this.SetProperty<bool>(updateBOsProperty, value); }
        }

        #endregion bool UpdateBOs

        #region bool RemoveAllServicesRates

        /// <summary>
        /// Gets or sets the value of the RemoveAllServicesRates property.
        /// </summary>
        /// <value>The value of the RemoveAllServicesRates property.</value>
        public bool RemoveAllServicesRates
        {
            get { return this.GetProperty<bool>(removeAllServicesRatesProperty); }
            set { this.SetProperty<bool>(removeAllServicesRatesProperty, value); }
        }

        #endregion bool RemoveAllServicesRates

        #region bool RemoveAllFixedFee

        /// <summary>
        /// Gets or sets the value of the RemoveAllFixedFee property.
        /// </summary>
        /// <value>The value of the RemoveAllFixedFee property.</value>
        public bool RemoveAllFixedFee
        {
            get { return this.GetProperty<bool>(removeAllFixedFeeProperty); }
            set { this.SetProperty<bool>(removeAllFixedFeeProperty, value); }
        }

        #endregion bool RemoveAllFixedFee

        #region bool RemoveAllProduct

        /// <summary>
        /// Gets or sets the value of the RemoveAllProduct property.
        /// </summary>
        /// <value>The value of the RemoveAllProduct property.</value>
        public bool RemoveAllProduct
        {
            get { return this.GetProperty<bool>(removeAllProductProperty); }
            set { this.SetProperty<bool>(removeAllProductProperty, value); }
        }

        #endregion bool RemoveAllProduct

        #region bool UncheckAllowOverride

        /// <summary>
        /// Gets or sets the value of the UncheckAllowOverride property.
        /// </summary>
        /// <value>The value of the UncheckAllowOverride property.</value>
        public bool UncheckAllowOverride
        {
            get { return this.GetProperty<bool>(uncheckAllowOverrideProperty); }
            set { this.SetProperty<bool>(uncheckAllowOverrideProperty, value); }
        }

        #endregion bool UncheckAllowOverride

        #region bool BillableChanged

        /// <summary>
        /// Gets or sets the value of the BillableChanged property.
        /// </summary>
        /// <value>The value of the BillableChanged property.</value>
        public bool BillableChanged
        {
            get { return this.GetProperty<bool>(billableChangedProperty); }
            set { this.SetProperty<bool>(billableChangedProperty, value); }
        }

        #endregion bool BillableChanged

        #region bool SplitBillingChanged

        /// <summary>
        /// Gets or sets the value of the SplitBillingChanged property.
        /// </summary>
        /// <value>The value of the SplitBillingChanged property.</value>
        public bool SplitBillingChanged
        {
            get { return this.GetProperty<bool>(splitBillingChangedProperty); }
            set { this.SetProperty<bool>(splitBillingChangedProperty, value); }
        }

        #endregion bool SplitBillingChanged

        #region string CreatedFrom

        /// <summary>
        /// Gets or sets the value of the CreatedFrom property.
        /// </summary>
        /// <value>The value of the CreatedFrom property.</value>
        public string CreatedFrom
        {
            get { return this.GetProperty<string>(createdFromProperty); }
            set { this.SetProperty<string>(createdFromProperty, value); }
        }

        #endregion string CreatedFrom

        #region bool CurrencyToUse

        /// <summary>
        /// Gets or sets the value of the CurrencyToUse property.
        /// </summary>
        /// <value>The value of the CurrencyToUse property.</value>
        public bool CurrencyToUse
        {
            // Declared as a bool despite its name, so it holds only two states.
            get { return this.GetProperty<bool>(currencyToUseProperty); }
            set { this.SetProperty<bool>(currencyToUseProperty, value); }
        }

        #endregion bool CurrencyToUse

        #region Int32 BillingRateToUse

        /// <summary>
        /// Gets or sets the value of the BillingRateToUse property.
        /// </summary>
        /// <value>The value of the BillingRateToUse property.</value>
        public int BillingRateToUse
        {
            // Declared as an int, unlike CurrencyToUse and CostRateToUse, which are bools.
            get { return this.GetProperty<int>(billingRateToUseProperty); }
            set { this.SetProperty<int>(billingRateToUseProperty, value); }
        }

        #endregion Int32 BillingRateToUse

        #region string Updates

        /// <summary>
        /// Gets or sets the value of the Updates property.
        /// </summary>
        /// <value>The value of the Updates property.</value>
        public string Updates
        {
            get { return this.GetProperty<string>(UpdatesProperty); }
            set { this.SetProperty<string>(UpdatesProperty, value); }
        }

        #endregion string Updates

        #region bool UseBODailyConversion

        /// <summary>
        /// Gets or sets the value of the UseBODailyConversion property.
        /// </summary>
        /// <value>The value of the UseBODailyConversion property.</value>
        public bool UseBODailyConversion
        {
            get { return this.GetProperty<bool>(UseBODailyConversionProperty); }
            set { this.SetProperty<bool>(UseBODailyConversionProperty, value); }
        }

        #endregion bool UseBODailyConversion

        #region bool GroupByProjectResourceAndRate

        /// <summary>
        /// Gets or sets the value of the GroupByProjectResourceAndRate property.
        /// </summary>
        /// <value>The value of the GroupByProjectResourceAndRate property.</value>
        public bool GroupByProjectResourceAndRate
        {
            get { return this.GetProperty<bool>(GroupByProjectResourceAndRateProperty); }
            set { this.SetProperty<bool>(GroupByProjectResourceAndRateProperty, value); }
        }

        #endregion bool GroupByProjectResourceAndRate

        #region Decimal AllItemsAmountLimit

        /// <summary>
        /// Gets or sets the value of the AllItemsAmountLimit property.
        /// </summary>
        /// <value>The value of the AllItemsAmountLimit property.</value>
        public System.Nullable<decimal> AllItemsAmountLimit
        {
            // Each limit is a nullable decimal paired with Reject and Warn flags. A null limit is
            // a distinct state from zero, so callers must check HasValue before comparing amounts.
            get { return this.GetProperty<System.Nullable<decimal>>(allItemsAmountLimitProperty); }
            set { this.SetProperty<System.Nullable<decimal>>(allItemsAmountLimitProperty, value); }
        }

        #endregion Decimal AllItemsAmountLimit

        #region bool RejectAllItemsAmount

        /// <summary>
        /// Gets or sets the value of the RejectAllItemsAmount property.
        /// </summary>
        /// <value>The value of the RejectAllItemsAmount property.</value>
        public bool RejectAllItemsAmount
        {
            get { return this.GetProperty<bool>(rejectAllItemsAmountProperty); }
            set { this.SetProperty<bool>(rejectAllItemsAmountProperty, value); }
        }

        #endregion bool RejectAllItemsAmount

        #region bool WarnAllItemsAmount

        /// <summary>
        /// Gets or sets the value of the WarnAllItemsAmount property.
        /// </summary>
        /// <value>The value of the WarnAllItemsAmount property.</value>
        public bool WarnAllItemsAmount
        {
            get { return this.GetProperty<bool>(warnAllItemsAmountProperty); }
            set { this.SetProperty<bool>(warnAllItemsAmountProperty, value); }
        }

        #endregion bool WarnAllItemsAmount

        #region Decimal TimeAmountLimit

        /// <summary>
        /// Gets or sets the value of the TimeAmountLimit property.
        /// </summary>
        /// <value>The value of the TimeAmountLimit property.</value>
        public System.Nullable<decimal> TimeAmountLimit
        {
            // Pairs with RejectTimeAmount and WarnTimeAmount. It is nullable like the other
            // limits.
            get { return this.GetProperty<System.Nullable<decimal>>(timeAmountLimitProperty); }
            set { this.SetProperty<System.Nullable<decimal>>(timeAmountLimitProperty, value); }
        }

        #endregion Decimal TimeAmountLimit

        #region bool RejectTimeAmount

        /// <summary>
        /// Gets or sets the value of the RejectTimeAmount property.
        /// </summary>
        /// <value>The value of the RejectTimeAmount property.</value>
        public bool RejectTimeAmount
        {
            get { return this.GetProperty<bool>(rejectTimeAmountProperty); }
            set { this.SetProperty<bool>(rejectTimeAmountProperty, value); }
        }

        #endregion bool RejectTimeAmount

        #region bool WarnTimeAmount

        /// <summary>
        /// Gets or sets the value of the WarnTimeAmount property.
        /// </summary>
        /// <value>The value of the WarnTimeAmount property.</value>
        public bool WarnTimeAmount
        {
            get { return this.GetProperty<bool>(warnTimeAmountProperty); }
            set { this.SetProperty<bool>(warnTimeAmountProperty, value); }
        }

        #endregion bool WarnTimeAmount

        #region Decimal TimeEffortLimit

        /// <summary>
        /// Gets or sets the value of the TimeEffortLimit property.
        /// </summary>
        /// <value>The value of the TimeEffortLimit property.</value>
        public System.Nullable<decimal> TimeEffortLimit
        {
            // This is an effort limit, not an amount limit, so it has its own Reject and Warn
            // pair.
            get { return this.GetProperty<System.Nullable<decimal>>(timeEffortLimitProperty); }
            set { this.SetProperty<System.Nullable<decimal>>(timeEffortLimitProperty, value); }
        }

        #endregion Decimal TimeEffortLimit

        #region bool RejectTimeEffort

        /// <summary>
        /// Gets or sets the value of the RejectTimeEffort property.
        /// </summary>
        /// <value>The value of the RejectTimeEffort property.</value>
        public bool RejectTimeEffort
        {
            get { return this.GetProperty<bool>(rejectTimeEffortProperty); }
            set { this.SetProperty<bool>(rejectTimeEffortProperty, value); }
        }

        #endregion bool RejectTimeEffort

        #region bool WarnTimeEffort

        /// <summary>
        /// Gets or sets the value of the WarnTimeEffort property.
        /// </summary>
        /// <value>The value of the WarnTimeEffort property.</value>
        public bool WarnTimeEffort
        {
            get { return this.GetProperty<bool>(warnTimeEffortProperty); }
            set { this.SetProperty<bool>(warnTimeEffortProperty, value); }
        }

        #endregion bool WarnTimeEffort

        #region Decimal RequestTimeAmountLimit

        /// <summary>
        /// Gets or sets the value of the RequestTimeAmountLimit property.
        /// </summary>
        /// <value>The value of the RequestTimeAmountLimit property.</value>
        public System.Nullable<decimal> RequestTimeAmountLimit
        {
            // The request-time limits are separate from the time limits, with their own flags.
            get { return this.GetProperty<System.Nullable<decimal>>(requestTimeAmountLimitProperty); }
            set { this.SetProperty<System.Nullable<decimal>>(requestTimeAmountLimitProperty, value); }
        }

        #endregion Decimal RequestTimeAmountLimit

        #region bool RejectRequestTimeAmount

        /// <summary>
        /// Gets or sets the value of the RejectRequestTimeAmount property.
        /// </summary>
        /// <value>The value of the RejectRequestTimeAmount property.</value>
        public bool RejectRequestTimeAmount
        {
            get { return this.GetProperty<bool>(rejectRequestTimeAmountProperty); }
            set { this.SetProperty<bool>(rejectRequestTimeAmountProperty, value); }
        }

        #endregion bool RejectRequestTimeAmount

        #region bool WarnRequestTimeAmount

        /// <summary>
        /// Gets or sets the value of the WarnRequestTimeAmount property.
        /// </summary>
        /// <value>The value of the WarnRequestTimeAmount property.</value>
        public bool WarnRequestTimeAmount
        {
            get { return this.GetProperty<bool>(warnRequestTimeAmountProperty); }
            set { this.SetProperty<bool>(warnRequestTimeAmountProperty, value); }
        }

        #endregion bool WarnRequestTimeAmount

        #region Decimal RequestTimeEffortLimit

        /// <summary>
        /// Gets or sets the value of the RequestTimeEffortLimit property.
        /// </summary>
        /// <value>The value of the RequestTimeEffortLimit property.</value>
        public System.Nullable<decimal> RequestTimeEffortLimit
        {
            get { return this.GetProperty<System.Nullable<decimal>>(requestTimeEffortLimitProperty); }
            set { this.SetProperty<System.Nullable<decimal>>(requestTimeEffortLimitProperty, value); }
        }

        #endregion Decimal RequestTimeEffortLimit

        #region bool RejectRequestTimeEffort

        /// <summary>
        /// Gets or sets the value of the RejectRequestTimeEffort property.
        /// </summary>
        /// <value>The value of the RejectRequestTimeEffort property.</value>
        public bool RejectRequestTimeEffort
        {
            get { return this.GetProperty<bool>(rejectRequestTimeEffortProperty); }
            set { this.SetProperty<bool>(rejectRequestTimeEffortProperty, value); }
        }

        #endregion bool RejectRequestTimeEffort

        #region bool WarnRequestTimeEffort

        /// <summary>
        /// Gets or sets the value of the WarnRequestTimeEffort property.
        /// </summary>
        /// <value>The value of the WarnRequestTimeEffort property.</value>
        public bool WarnRequestTimeEffort
        {
            get { return this.GetProperty<bool>(warnRequestTimeEffortProperty); }
            set { this.SetProperty<bool>(warnRequestTimeEffortProperty, value); }
        }

        #endregion bool WarnRequestTimeEffort

        #region Decimal ProductAmountLimit

        /// <summary>
        /// Gets or sets the value of the ProductAmountLimit property.
        /// </summary>
        /// <value>The value of the ProductAmountLimit property.</value>
        public System.Nullable<decimal> ProductAmountLimit
        {
            get { return this.GetProperty<System.Nullable<decimal>>(productAmountLimitProperty); }
            set { this.SetProperty<System.Nullable<decimal>>(productAmountLimitProperty, value); }
        }

        #endregion Decimal ProductAmountLimit

        #region bool RejectProductAmount

        /// <summary>
        /// Gets or sets the value of the RejectProductAmount property.
        /// </summary>
        /// <value>The value of the RejectProductAmount property.</value>
        public bool RejectProductAmount
        {
            get { return this.GetProperty<bool>(rejectProductAmountProperty); }
            set { this.SetProperty<bool>(rejectProductAmountProperty, value); }
        }

        #endregion bool RejectProductAmount

        #region bool WarnProductAmount

        /// <summary>
        /// Gets or sets the value of the WarnProductAmount property.
        /// </summary>
        /// <value>The value of the WarnProductAmount property.</value>
        public bool WarnProductAmount
        {
            get { return this.GetProperty<bool>(warnProductAmountProperty); }
            set { this.SetProperty<bool>(warnProductAmountProperty, value); }
        }

        #endregion bool WarnProductAmount

        #region Decimal ProductQuantityLimit

        /// <summary>
        /// Gets or sets the value of the ProductQuantityLimit property.
        /// </summary>
        /// <value>The value of the ProductQuantityLimit property.</value>
        public System.Nullable<decimal> ProductQuantityLimit
        {
            // A quantity limit, kept separate from ProductAmountLimit.
            get { return this.GetProperty<System.Nullable<decimal>>(productQuantityLimitProperty); }
            set { this.SetProperty<System.Nullable<decimal>>(productQuantityLimitProperty, value); }
        }

        #endregion Decimal ProductQuantityLimit

        #region bool RejectProductQuantity

        /// <summary>
        /// Gets or sets the value of the RejectProductQuantity property.
        /// </summary>
        /// <value>The value of the RejectProductQuantity property.</value>
        public bool RejectProductQuantity
        {
            get { return this.GetProperty<bool>(rejectProductQuantityProperty); }
            set { this.SetProperty<bool>(rejectProductQuantityProperty, value); }
        }

        #endregion bool RejectProductQuantity

        #region bool WarnProductQuantity

        /// <summary>
        /// Gets or sets the value of the WarnProductQuantity property.
        /// </summary>
        /// <value>The value of the WarnProductQuantity property.</value>
        public bool WarnProductQuantity
        {
            get { return this.GetProperty<bool>(warnProductQuantityProperty); }
            set { this.SetProperty<bool>(warnProductQuantityProperty, value); }
        }

        #endregion bool WarnProductQuantity

        #region Decimal ExpenseAmountLimit

        /// <summary>
        /// Gets or sets the value of the ExpenseAmountLimit property.
        /// </summary>
        /// <value>The value of the ExpenseAmountLimit property.</value>
        public System.Nullable<decimal> ExpenseAmountLimit
        {
            get { return this.GetProperty<System.Nullable<decimal>>(expenseAmountLimitProperty); }
            set { this.SetProperty<System.Nullable<decimal>>(expenseAmountLimitProperty, value); }
        }

        #endregion Decimal ExpenseAmountLimit

        #region bool RejectExpenseAmount

        /// <summary>
        /// Gets or sets the value of the RejectExpenseAmount property.
        /// </summary>
        /// <value>The value of the RejectExpenseAmount property.</value>
        public bool RejectExpenseAmount
        {
            get { return this.GetProperty<bool>(rejectExpenseAmountProperty); }
            set { this.SetProperty<bool>(rejectExpenseAmountProperty, value); }
        }

        #endregion bool RejectExpenseAmount

        #region bool WarnExpenseAmount

        /// <summary>
        /// Gets or sets the value of the WarnExpenseAmount property.
        /// </summary>
        /// <value>The value of the WarnExpenseAmount property.</value>
        public bool WarnExpenseAmount
        {
            get { return this.GetProperty<bool>(warnExpenseAmountProperty); }
            set { this.SetProperty<bool>(warnExpenseAmountProperty, value); }
        }

        #endregion bool WarnExpenseAmount

        #region Decimal ExpenseQuantityLimit

        /// <summary>
        /// Gets or sets the value of the ExpenseQuantityLimit property.
        /// </summary>
        /// <value>The value of the ExpenseQuantityLimit property.</value>
        public System.Nullable<decimal> ExpenseQuantityLimit
        {
            // A quantity limit, kept separate from ExpenseAmountLimit.
            get { return this.GetProperty<System.Nullable<decimal>>(expenseQuantityLimitProperty); }
            set { this.SetProperty<System.Nullable<decimal>>(expenseQuantityLimitProperty, value); }
        }

        #endregion Decimal ExpenseQuantityLimit

        #region bool RejectExpenseQuantity

        /// <summary>
        /// Gets or sets the value of the RejectExpenseQuantity property.
        /// </summary>
        /// <value>The value of the RejectExpenseQuantity property.</value>
        public bool RejectExpenseQuantity
        {
            get { return this.GetProperty<bool>(rejectExpenseQuantityProperty); }
            set { this.SetProperty<bool>(rejectExpenseQuantityProperty, value); }
        }

        #endregion bool RejectExpenseQuantity

        #region bool WarnExpenseQuantity

        /// <summary>
        /// Gets or sets the value of the WarnExpenseQuantity property.
        /// </summary>
        /// <value>The value of the WarnExpenseQuantity property.</value>
        public bool WarnExpenseQuantity
        {
            get { return this.GetProperty<bool>(warnExpenseQuantityProperty); }
            set { this.SetProperty<bool>(warnExpenseQuantityProperty, value); }
        }

        #endregion bool WarnExpenseQuantity

        #region Decimal FixedFeeAmountLimit

        /// <summary>
        /// Gets or sets the value of the FixedFeeAmountLimit property.
        /// </summary>
        /// <value>The value of the FixedFeeAmountLimit property.</value>
        public System.Nullable<decimal> FixedFeeAmountLimit
        {
            get { return this.GetProperty<System.Nullable<decimal>>(fixedFeeAmountLimitProperty); }
            set { this.SetProperty<System.Nullable<decimal>>(fixedFeeAmountLimitProperty, value); }
        }

        #endregion Decimal FixedFeeAmountLimit

        #region bool RejectFixedFeeAmount

        /// <summary>
        /// Gets or sets the value of the RejectFixedFeeAmount property.
        /// </summary>
        /// <value>The value of the RejectFixedFeeAmount property.</value>
        public bool RejectFixedFeeAmount
        {
            get { return this.GetProperty<bool>(rejectFixedFeeAmountProperty); }
            set { this.SetProperty<bool>(rejectFixedFeeAmountProperty, value); }
        }

        #endregion bool RejectFixedFeeAmount

        #region bool WarnFixedFeeAmount

        /// <summary>
        /// Gets or sets the value of the WarnFixedFeeAmount property.
        /// </summary>
        /// <value>The value of the WarnFixedFeeAmount property.</value>
        public bool WarnFixedFeeAmount
        {
            get { return this.GetProperty<bool>(warnFixedFeeAmountProperty); }
            set { this.SetProperty<bool>(warnFixedFeeAmountProperty, value); }
        }

        #endregion bool WarnFixedFeeAmount

        #region Decimal AdditionalItemsAmountLimit

        /// <summary>
        /// Gets or sets the value of the AdditionalItemsAmountLimit property.
        /// </summary>
        /// <value>The value of the AdditionalItemsAmountLimit property.</value>
        public System.Nullable<decimal> AdditionalItemsAmountLimit
        {
            get { return this.GetProperty<System.Nullable<decimal>>(additionalItemsAmountLimitProperty); }
            set { this.SetProperty<System.Nullable<decimal>>(additionalItemsAmountLimitProperty, value); }
        }

        #endregion Decimal AdditionalItemsAmountLimit

        #region bool RejectAdditionalItemsAmount

        /// <summary>
        /// Gets or sets the value of the RejectAdditionalItemsAmount property.
        /// </summary>
        /// <value>The value of the RejectAdditionalItemsAmount property.</value>
        public bool RejectAdditionalItemsAmount
        {
            get { return this.GetProperty<bool>(rejectAdditionalItemsAmountProperty); }
            set { this.SetProperty<bool>(rejectAdditionalItemsAmountProperty, value); }
        }

        #endregion bool RejectAdditionalItemsAmount

        #region bool WarnAdditionalItemsAmount

        /// <summary>
        /// Gets or sets the value of the WarnAdditionalItemsAmount property.
        /// </summary>
        /// <value>The value of the WarnAdditionalItemsAmount property.</value>
        public bool WarnAdditionalItemsAmount
        {
            get { return this.GetProperty<bool>(warnAdditionalItemsAmountProperty); }
            set { this.SetProperty<bool>(warnAdditionalItemsAmountProperty, value); }
        }

        #endregion bool WarnAdditionalItemsAmount

        #region Guid? TimeGLAId

        /// <summary>
        /// Gets or sets the value of the TimeGLAId property.
        /// </summary>
        /// <value>The value of the TimeGLAId property.</value>
        public IdentityField<Guid?> TimeGLAId
        {
            // General-ledger account keys are nullable identity fields, so an account may be left
            // unset.
            get { return this.GetProperty<IdentityField<Guid?>>(timeGLAIdProperty); }
            set { this.SetProperty<IdentityField<Guid?>>(timeGLAIdProperty, value); }
        }

        #endregion Guid? TimeGLAId

        #region Guid? RequestTimeGLAId

        /// <summary>
        /// Gets or sets the value of the RequestTimeGLAId property.
        /// </summary>
        /// <value>The value of the RequestTimeGLAId property.</value>
        public IdentityField<Guid?> RequestTimeGLAId
        {
            get { return this.GetProperty<IdentityField<Guid?>>(requestTimeGLAIdProperty); }
            set { this.SetProperty<IdentityField<Guid?>>(requestTimeGLAIdProperty, value); }
        }

        #endregion Guid? RequestTimeGLAId

        #region Guid? ExpenseGLAId

        /// <summary>
        /// Gets or sets the value of the ExpenseGLAId property.
        /// </summary>
        /// <value>The value of the ExpenseGLAId property.</value>
        public IdentityField<Guid?> ExpenseGLAId
        {
            get { return this.GetProperty<IdentityField<Guid?>>(expenseGLAIdProperty); }
            set { this.SetProperty<IdentityField<Guid?>>(expenseGLAIdProperty, value); }
        }

        #endregion Guid? ExpenseGLAId

        #region Guid? RequestProductGLAId

        /// <summary>
        /// Gets or sets the value of the RequestProductGLAId property.
        /// </summary>
        /// <value>The value of the RequestProductGLAId property.</value>
        public IdentityField<Guid?> RequestProductGLAId
        {
            get { return this.GetProperty<IdentityField<Guid?>>(requestProductGLAIdProperty); }
            set { this.SetProperty<IdentityField<Guid?>>(requestProductGLAIdProperty, value); }
        }

        #endregion Guid? RequestProductGLAId

        #region Guid? AdditionalItemsGLAId

        /// <summary>
        /// Gets or sets the value of the AdditionalItemsGLAId property.
        /// </summary>
        /// <value>The value of the AdditionalItemsGLAId property.</value>
        public IdentityField<Guid?> AdditionalItemsGLAId
        {
            get { return this.GetProperty<IdentityField<Guid?>>(additionalItemsGLAIdProperty); }
            set { this.SetProperty<IdentityField<Guid?>>(additionalItemsGLAIdProperty, value); }
        }

        #endregion Guid? AdditionalItemsGLAId


        #region bool bAssociate

        /// <summary>
        /// Gets or sets the value of the bAssociate property.
        /// </summary>
        /// <value>The value of the bAssociate property.</value>
        public bool bAssociate
        {
            get { return this.GetProperty<bool>(bAssociateProperty); }
            set { this.SetProperty<bool>(bAssociateProperty, value); }
        }

        #endregion bool bAssociate

        #region bool bCategory

        /// <summary>
        /// Gets or sets the value of the bCategory property.
        /// </summary>
        /// <value>The value of the bCategory property.</value>
        public bool bCategory
        {
            get { return this.GetProperty<bool>(bCategoryProperty); }
            set { this.SetProperty<bool>(bCategoryProperty, value); }
        }

        #endregion bool bCategory

        #region bool bTwoLevel

        /// <summary>
        /// Gets or sets the value of the bTwoLevel property.
        /// </summary>
        /// <value>The value of the bTwoLevel property.</value>
        public bool bTwoLevel
        {
            get { return this.GetProperty<bool>(bTwoLevelProperty); }
            set { this.SetProperty<bool>(bTwoLevelProperty, value); }
        }

        #endregion bool bTwoLevel

        #region bool bContractNumber

        /// <summary>
        /// Gets or sets the value of the bContractNumber property.
        /// </summary>
        /// <value>The value of the bContractNumber property.</value>
        public bool bContractNumber
        {
            get { return this.GetProperty<bool>(bContractNumberProperty); }
            set { this.SetProperty<bool>(bContractNumberProperty, value); }
        }

        #endregion bool bContractNumber

        #region bool bContractAmount

        /// <summary>
        /// Gets or sets the value of the bContractAmount property.
        /// </summary>
        /// <value>The value of the bContractAmount property.</value>
        public bool bContractAmount
        {
            get { return this.GetProperty<bool>(bContractAmountProperty); }
            set { this.SetProperty<bool>(bContractAmountProperty, value); }
        }

        #endregion bool bContractAmount

        #region bool bContractType

        /// <summary>
        /// Gets or sets the value of the bContractType property.
        /// </summary>
        /// <value>The value of the bContractType property.</value>
        public bool bContractType
        {
            get { return this.GetProperty<bool>(bContractTypeProperty); }
            set { this.SetProperty<bool>(bContractTypeProperty, value); }
        }

        #endregion bool bContractType

        #region bool bAllowPMTA

        /// <summary>
        /// Gets or sets the value of the bAllowPMTA property.
        /// </summary>
        /// <value>The value of the bAllowPMTA property.</value>
        public bool bAllowPMTA
        {
            get { return this.GetProperty<bool>(bAllowPMTAProperty); }
            set { this.SetProperty<bool>(bAllowPMTAProperty, value); }
        }

        #endregion bool bAllowPMTA

        #region bool bExpenseGLA

        /// <summary>
        /// Gets or sets the value of the bExpenseGLA property.
        /// </summary>
        /// <value>The value of the bExpenseGLA property.</value>
        public bool bExpenseGLA
        {
            get { return this.GetProperty<bool>(bExpenseGLAProperty); }
            set { this.SetProperty<bool>(bExpenseGLAProperty, value); }
        }

        #endregion bool bExpenseGLA

        #region bool bAccess

        /// <summary>
        /// Gets or sets the value of the bAccess property.
        /// </summary>
        /// <value>The value of the bAccess property.</value>
        public bool bAccess
        {
            get { return this.GetProperty<bool>(bAccessProperty); }
            set { this.SetProperty<bool>(bAccessProperty, value); }
        }

        #endregion bool bAccess

        #region bool bTax

        /// <summary>
        /// Gets or sets the value of the bTax property.
        /// </summary>
        /// <value>The value of the bTax property.</value>
        public bool bTax
        {
            get { return this.GetProperty<bool>(bTaxProperty); }
            set { this.SetProperty<bool>(bTaxProperty, value); }
        }

        #endregion bool bTax

        #region bool bBillingRates

        /// <summary>
        /// Gets or sets the value of the bBillingRates property.
        /// </summary>
        /// <value>The value of the bBillingRates property.</value>
        public bool bBillingRates
        {
            get { return this.GetProperty<bool>(bBillingRatesProperty); }
            set { this.SetProperty<bool>(bBillingRatesProperty, value); }
        }

        #endregion bool bBillingRates

        #region bool bBOOverride

        /// <summary>
        /// Gets or sets the value of the bBOOverride property.
        /// </summary>
        /// <value>The value of the bBOOverride property.</value>
        public bool bBOOverride
        {
            get { return this.GetProperty<bool>(bBOOverrideProperty); }
            set { this.SetProperty<bool>(bBOOverrideProperty, value); }
        }

        #endregion bool bBOOverride

        #region bool bFixedFee

        /// <summary>
        /// Gets or sets the value of the bFixedFee property.
        /// </summary>
        /// <value>The value of the bFixedFee property.</value>
        public bool bFixedFee
        {
            get { return this.GetProperty<bool>(bFixedFeeProperty); }
            set { this.SetProperty<bool>(bFixedFeeProperty, value); }
        }

        #endregion bool bFixedFee

        #region SmartDate FFStartDate

        /// <summary>
        /// Gets or sets the value of the FFStartDate property.
        /// </summary>
        /// <value>The value of the FFStartDate property.</value>
        public SmartDate FFStartDate
        {
            // SmartDate can hold an empty date, so callers should check for empty before comparing
            // dates.
            get { return this.GetProperty<SmartDate>(FFStartDateProperty); }
            set { this.SetProperty<SmartDate>(FFStartDateProperty, value); }
        }

        #endregion SmartDate FFStartDate

        #region bool bScheduleItems

        /// <summary>
        /// Gets or sets the value of the bScheduleItems property.
        /// </summary>
        /// <value>The value of the bScheduleItems property.</value>
        public bool bScheduleItems
        {
            get { return this.GetProperty<bool>(bScheduleItemsProperty); }
            set { this.SetProperty<bool>(bScheduleItemsProperty, value); }
        }

        #endregion bool bScheduleItems

        #region bool bReqBRule

        /// <summary>
        /// Gets or sets the value of the bReqBRule property.
        /// </summary>
        /// <value>The value of the bReqBRule property.</value>
        public bool bReqBRule
        {
            get { return this.GetProperty<bool>(bReqBRuleProperty); }
            set { this.SetProperty<bool>(bReqBRuleProperty, value); }
        }

        #endregion bool bReqBRule

        #region bool bProduct

        /// <summary>
        /// Gets or sets the value of the bProduct property.
        /// </summary>
        /// <value>The value of the bProduct property.</value>
        public bool bProduct
        {
            get { return this.GetProperty<bool>(bProductProperty); }
            set { this.SetProperty<bool>(bProductProperty, value); }
        }

        #endregion bool bProduct

        #region SmartDate ExpStartDate

        /// <summary>
        /// Gets or sets the value of the ExpStartDate property.
        /// </summary>
        /// <value>The value of the ExpStartDate property.</value>
        public SmartDate ExpStartDate
        {
            // SmartDate, which may be empty.
            get { return this.GetProperty<SmartDate>(ExpStartDateProperty); }
            set { this.SetProperty<SmartDate>(ExpStartDateProperty, value); }
        }

        #endregion SmartDate ExpStartDate

        #region bool bResource

        /// <summary>
        /// Gets or sets the value of the bResource property.
        /// </summary>
        /// <value>The value of the bResource property.</value>
        public bool bResource
        {
            get { return this.GetProperty<bool>(bResourceProperty); }
            set { this.SetProperty<bool>(bResourceProperty, value); }
        }

        #endregion bool bResource

        #region SmartDate ResStartDate

        /// <summary>
        /// Gets or sets the value of the ResStartDate property.
        /// </summary>
        /// <value>The value of the ResStartDate property.</value>
        public SmartDate ResStartDate
        {
            // SmartDate, which may be empty.
            get { return this.GetProperty<SmartDate>(ResStartDateProperty); }
            set { this.SetProperty<SmartDate>(ResStartDateProperty, value); }
        }

        #endregion SmartDate ResStartDate

        #region bool bSupport

        /// <summary>
        /// Gets or sets the value of the bSupport property.
        /// </summary>
        /// <value>The value of the bSupport property.</value>
        public bool bSupport
        {
            get { return this.GetProperty<bool>(bSupportProperty); }
            set { this.SetProperty<bool>(bSupportProperty, value); }
        }

        #endregion bool bSupport

        #region bool bCustomerText

        /// <summary>
        /// Gets or sets the value of the bCustomerText property.
        /// </summary>
        /// <value>The value of the bCustomerText property.</value>
        public bool bCustomerText
        {
            get { return this.GetProperty<bool>(bCustomerTextProperty); }
            set { this.SetProperty<bool>(bCustomerTextProperty, value); }
        }

        #endregion bool bCustomerText

        #region string InvoiceEmailTo

        /// <summary>
        /// Gets or sets the value of the InvoiceEmailTo property.
        /// </summary>
        /// <value>The value of the InvoiceEmailTo property.</value>
        public string InvoiceEmailTo
        {
            get { return this.GetProperty<string>(InvoiceEmailToProperty); }
            set { this.SetProperty<string>(InvoiceEmailToProperty, value); }
        }

        #endregion string InvoiceEmailTo

        #region string InvoiceEmailCc

        /// <summary>
        /// Gets or sets the value of the InvoiceEmailCc property.
        /// </summary>
        /// <value>The value of the InvoiceEmailCc property.</value>
        public string InvoiceEmailCc
        {
            get { return this.GetProperty<string>(InvoiceEmailCcProperty); }
            set { this.SetProperty<string>(InvoiceEmailCcProperty, value); }
        }

        #endregion string InvoiceEmailCc

        #region string InvoiceEmailSubject

        /// <summary>
        /// Gets or sets the value of the InvoiceEmailSubject property.
        /// </summary>
        /// <value>The value of the InvoiceEmailSubject property.</value>
        public string InvoiceEmailSubject
        {
            get { return this.GetProperty<string>(InvoiceEmailSubjectProperty); }
            set { this.SetProperty<string>(InvoiceEmailSubjectProperty, value); }
        }

        #endregion string InvoiceEmailSubject

        #region string InvoiceEmailComment

        /// <summary>
        /// Gets or sets the value of the InvoiceEmailComment property.
        /// </summary>
        /// <value>The value of the InvoiceEmailComment property.</value>
        public string InvoiceEmailComment
        {
            get { return this.GetProperty<string>(InvoiceEmailCommentProperty); }
            set { this.SetProperty<string>(InvoiceEmailCommentProperty, value); }
        }

        #endregion string InvoiceEmailComment

        #region string MainContactPrefix

        /// <summary>
        /// Gets the value of the MainContactPrefix property.
        /// </summary>
        /// <value>The value of the MainContactPrefix property.</value>
        public string MainContactPrefix
        {
            // Read-only. Contact details have no setter here, so they can only be filled through
            // the entity's own loading code and never by a caller.
            get { return this.GetProperty<string>(MainContactPrefixProperty); }
        }

        #endregion string MainContactPrefix

        #region string MainContactSuffix

        /// <summary>
        /// Gets the value of the MainContactSuffix property.
        /// </summary>
        /// <value>The value of the MainContactSuffix property.</value>
        public string MainContactSuffix
        {
            get { return this.GetProperty<string>(MainContactSuffixProperty); }
        }

        #endregion string MainContactSuffix

        #region string MainContactPrimaryPhone

        /// <summary>
        /// Gets the value of the MainContactPrimaryPhone property.
        /// </summary>
        /// <value>The value of the MainContactPrimaryPhone property.</value>
        public string MainContactPrimaryPhone
        {
            get { return this.GetProperty<string>(MainContactPrimaryPhoneProperty); }
        }

        #endregion string MainContactPrimaryPhone

        #region string ClientMainPhone

        /// <summary>
        /// Gets the value of the ClientMainPhone property.
        /// </summary>
        /// <value>The value of the ClientMainPhone property.</value>
        public string ClientMainPhone
        {
            // Read-only, like the main-contact fields.
            get { return this.GetProperty<string>(ClientMainPhoneProperty); }
        }

        #endregion string ClientMainPhone

        #region bool CustAccess

        /// <summary>
        /// Gets the value of the CustAccess property.
        /// </summary>
        /// <value>The value of the CustAccess property.</value>
        public bool CustAccess
        {
            // Read-only. Callers cannot change it through this entity.
            get { return this.GetProperty<bool>(CustAccessProperty); }
        }

        #endregion bool CustAccess

        #region bool MainContactAvailable

        /// <summary>
        /// Gets the value of the MainContactAvailable property.
        /// </summary>
        /// <value>The value of the MainContactAvailable property.</value>
        public bool MainContactAvailable
        {
            get { return this.GetProperty<bool>(MainContactAvailableProperty); }
        }

        #endregion bool MainContactAvailable

        #region Int32 AssociatedEngagementAvailable

        /// <summary>
        /// Gets the value of the AssociatedEngagementAvailable property.
        /// </summary>
        /// <value>The value of the AssociatedEngagementAvailable property.</value>
        public int AssociatedEngagementAvailable
        {
            // An int rather than a bool, so callers should not treat it as a simple on/off switch.
            get { return this.GetProperty<int>(AssociatedEngagementAvailableProperty); }
        }

        #endregion Int32 AssociatedEngagementAvailable

        #region Int32 MainEngagementAccess

        /// <summary>
        /// Gets the value of the MainEngagementAccess property.
        /// </summary>
        /// <value>The value of the MainEngagementAccess property.</value>
        public int MainEngagementAccess
        {
            // An int rather than a bool, unlike the other access flags.
            get { return this.GetProperty<int>(MainEngagementAccessProperty); }
        }

        #endregion Int32 MainEngagementAccess

        #region bool WorkPerformedforAccess

        /// <summary>
        /// Gets the value of the WorkPerformedforAccess property.
        /// </summary>
        /// <value>The value of the WorkPerformedforAccess property.</value>
        public bool WorkPerformedforAccess
        {
            get { return this.GetProperty<bool>(WorkPerformedforAccessProperty); }
        }

        #endregion bool WorkPerformedforAccess

        #region Decimal SplitPercent

        /// <summary>
        /// Gets the value of the SplitPercent property.
        /// </summary>
        /// <value>The value of the SplitPercent property.</value>
        public System.Nullable<decimal> SplitPercent
        {
            // Nullable and read-only. A null value is possible and must be handled by callers.
            get { return this.GetProperty<System.Nullable<decimal>>(SplitPercentProperty); }
        }

        #endregion Decimal SplitPercent

        #region bool OpportunityAccess

        /// <summary>
        /// Gets the value of the OpportunityAccess property.
        /// </summary>
        /// <value>The value of the OpportunityAccess property.</value>
        public bool OpportunityAccess
        {
            get { return this.GetProperty<bool>(OpportunityAccessProperty); }
        }

        #endregion bool OpportunityAccess

        #region Guid? BudgetId

        /// <summary>
        /// Gets the value of the BudgetId property.
        /// </summary>
        /// <value>The value of the BudgetId property.</value>
        public System.Nullable<Guid> BudgetId
        {
            // The budget fields are read-only and nullable, so every one of them may be null when
            // no value was loaded.
            get { return this.GetProperty<System.Nullable<Guid>>(BudgetIdProperty); }
        }

        #endregion Guid? BudgetId

        #region bool? BudgetAllowEditToAll

        /// <summary>
        /// Gets the value of the BudgetAllowEditToAll property.
        /// </summary>
        /// <value>The value of the BudgetAllowEditToAll property.</value>
        public System.Nullable<bool> BudgetAllowEditToAll
        {
            // A nullable bool. Callers must treat null separately from false.
            get { return this.GetProperty<System.Nullable<bool>>(BudgetAllowEditToAllProperty); }
        }

        #endregion bool? BudgetAllowEditToAll

        #region bool? BudgetAvailableToAll

        /// <summary>
        /// Gets the value of the BudgetAvailableToAll property.
        /// </summary>
        /// <value>The value of the BudgetAvailableToAll property.</value>
        public System.Nullable<bool> BudgetAvailableToAll
        {
            get { return this.GetProperty<System.Nullable<bool>>(BudgetAvailableToAllProperty); }
        }

        #endregion bool? BudgetAvailableToAll

        #region Guid? BudgetCreator

        /// <summary>
        /// Gets the value of the BudgetCreator property.
        /// </summary>
        /// <value>The value of the BudgetCreator property.</value>
        public System.Nullable<Guid> BudgetCreator
        {
            get { return this.GetProperty<System.Nullable<Guid>>(BudgetCreatorProperty); }
        }

        #endregion Guid? BudgetCreator

        #region bool CostRateToUse

        /// <summary>
        /// Gets or sets the value of the CostRateToUse property.
        /// </summary>
        /// <value>The value of the CostRateToUse property.</value>
        public bool CostRateToUse
        {
            // A bool, while BillingRateToUse is an int. The two are not interchangeable.
            get { return this.GetProperty<bool>(CostRateToUseProperty); }
            set { this.SetProperty<bool>(CostRateToUseProperty, value); }
        }

        #endregion bool CostRateToUse

        #region bool RecognizeRevenue

        /// <summary>
        /// Gets or sets the value of the RecognizeRevenue property.
        /// </summary>
        /// <value>The value of the RecognizeRevenue property.</value>
        public bool RecognizeRevenue
        {
            get { return this.GetProperty<bool>(RecognizeRevenueProperty); }
            set { this.SetProperty<bool>(RecognizeRevenueProperty, value); }
        }

        #endregion bool RecognizeRevenue

        #region EngagementAvailableToEntityList EngagementAvailableTo

        /// <summary>
        /// Gets or sets the value of the EngagementAvailableTo property.
        /// </summary>
        /// <value>The value of the EngagementAvailableTo property.</value>
        public EngagementAvailableToEntityList EngagementAvailableTo
        {
            // Child lists assigned through SetProperty go through CSLA's rule, authorization and
            // dirty tracking, unlike the lazily loaded lists below, which are read-only.
            get { return this.GetProperty<EngagementAvailableToEntityList>(EngagementAvailableToProperty); }
            set { this.SetProperty<EngagementAvailableToEntityList>(EngagementAvailableToProperty, value); }
        }

        #endregion EngagementAvailableToEntityList EngagementAvailableTo

        #region EngagementAvailableToEntityList EngagementAllowEditTo

        /// <summary>
        /// Gets or sets the value of the EngagementAllowEditTo property.
        /// </summary>
        /// <value>The value of the EngagementAllowEditTo property.</value>
        public EngagementAvailableToEntityList EngagementAllowEditTo
        {
            // Uses the same list type as EngagementAvailableTo but a separate backing property, so
            // the two lists are held and saved independently.
            get { return this.GetProperty<EngagementAvailableToEntityList>(EngagementAllowEditToProperty); }
            set { this.SetProperty<EngagementAvailableToEntityList>(EngagementAllowEditToProperty, value); }
        }

        #endregion EngagementAvailableToEntityList EngagementAllowEditTo

        #region EngagementTaxationEntity EngagementTaxation

        /// <summary>
        /// Gets or sets the value of the EngagementTaxation property.
        /// </summary>
        /// <value>The value of the EngagementTaxation property.</value>
        public EngagementTaxationEntity EngagementTaxation
        {
            // A single child entity, not a list. Replacing it through the setter marks the
            // engagement changed.
            get { return this.GetProperty<EngagementTaxationEntity>(EngagementTaxationProperty); }
            set { this.SetProperty<EngagementTaxationEntity>(EngagementTaxationProperty, value); }
        }

        #endregion EngagementTaxationEntity EngagementTaxation

        #region EngagementAuditEntityList EngagementAudit

        /// <summary>
        /// Gets or sets the value of the EngagementAudit property.
        /// </summary>
        /// <value>The value of the EngagementAudit property.</value>
        public EngagementAuditEntityList EngagementAudit
        {
            get { return this.GetProperty<EngagementAuditEntityList>(EngagementAuditProperty); }
            set { this.SetProperty<EngagementAuditEntityList>(EngagementAuditProperty, value); }
        }

        #endregion EngagementAuditEntityList EngagementAudit

        #region KnowledgeManagementAttachmentList EngagementAttachments

        /// <summary>
        /// Gets the value of the EngagementAttachments property.
        /// </summary>
        /// <value>The value of the EngagementAttachments property.</value>
        public KnowledgeManagementAttachmentList EngagementAttachments
        {
            get
            {
                // The list is fetched only the first time this getter runs. After LoadProperty the
                // field exists, so later reads return the same instance without another fetch.
                if (!FieldManager.FieldExists(AttachmentsProperty))
                {
                    // LoadProperty stores the list without running business rules or authorization
                    // and without marking the entity dirty, so a first read does not turn a clean
                    // engagement into a changed one. ReadProperty fetches the key without an
                    // authorization check, so the load never fails on a read permission for the id
                    // itself.
                    LoadProperty(AttachmentsProperty, KnowledgeManagementAttachmentList.GetKnowledgeManagementAttachments("ENGAGEMENT", ReadProperty<Guid>(engagementIdProperty)));
                    // Raised by hand because LoadProperty does not notify. Without it, bound views
                    // would not learn that the list has appeared.
                    OnPropertyChanged(AttachmentsProperty);
                }

                // Reading through GetProperty keeps the normal read authorization on the list,
                // even on the call that loaded it.
                return this.GetProperty<KnowledgeManagementAttachmentList>(AttachmentsProperty);
            }
        }

        #endregion KnowledgeManagementAttachmentList EngagementAttachments

        #region EngagementAndParentArchivedList EngagementAndParentArchived

        /// <summary>
        /// Gets the value of the EngagementAndParentArchived property.
        /// </summary>
        /// <value>The value of the EngagementAndParentArchived property.</value>
        public EngagementAndParentArchivedList EngagementAndParentArchived
        {
            get
            {
                // Loaded on first access only, in the same way as the attachments. The field stays
                // absent until then, so nothing is fetched for callers who never read it.
                if (!FieldManager.FieldExists(EngagementAndParentArchivedProperty))
                {
                    // Both keys are read with ReadProperty, which skips the authorization check.
                    // The customer key is unwrapped through .Id, so a missing customer identity
                    // field would fail here on the first read.
                    LoadProperty(EngagementAndParentArchivedProperty, EngagementAndParentArchivedList.GetItems(ReadProperty<Guid>(engagementIdProperty), ReadProperty<IdentityField<Guid>>(customerIdProperty).Id));
                    // LoadProperty is silent, so change notification is raised explicitly for
                    // bindings.
                    OnPropertyChanged(EngagementAndParentArchivedProperty);
                }

                // Later reads return the cached list. Reloading it means clearing the field so
                // that FieldExists returns false again.
                return this.GetProperty<EngagementAndParentArchivedList>(EngagementAndParentArchivedProperty);
            }
        }

        #endregion EngagementAndParentArchivedList EngagementAndParentArchived

        #region TeamFolderEntityList TeamFolders

        /// <summary>
        /// Gets the value of the TeamFolders property.
        /// </summary>
        /// <value>The value of the TeamFolders property.</value>
        public TeamFolderEntityList TeamFolders
        {
            get
            {
                // Team folders are fetched once per entity instance, on first read.
                if (!FieldManager.FieldExists(TeamFoldersProperty))
                {
                    // The list is keyed by the "ENG" entity code plus the engagement id. The
                    // attachments getter uses "ENGAGEMENT" instead, so each lookup must keep its
                    // own code.
                    LoadProperty(TeamFoldersProperty, TeamFolderEntityList.GetTeamFoldersByEntity("ENG", ReadProperty<Guid>(engagementIdProperty)));
                    // Raised explicitly because loading through LoadProperty does not notify bound
                    // views.
                    OnPropertyChanged(TeamFoldersProperty);
                }

                return this.GetProperty<TeamFolderEntityList>(TeamFoldersProperty);
            }
        }

        #endregion TeamFolderEntityList TeamFolders

        #region SplitBillingRuleEntityList SplitBillingRule

        /// <summary>
        /// Gets or sets the value of the SplitBillingRule property.
        /// </summary>
        /// <value>The value of the SplitBillingRule property.</value>
        public SplitBillingRuleEntityList SplitBillingRule
        {
            get { return this.GetProperty<SplitBillingRuleEntityList>(SplitBillingRuleProperty); }
            set { this.SetProperty<SplitBillingRuleEntityList>(SplitBillingRuleProperty, value); }
        }

        #endregion SplitBillingRuleEntityList SplitBillingRule

        #region SLAEntityList SLA

        /// <summary>
        /// Gets or sets the value of the SLA property.
        /// </summary>
        /// <value>The value of the SLA property.</value>
        public SLAEntityList SLA
        {
            get { return this.GetProperty<SLAEntityList>(SLAProperty); }
            set { this.SetProperty<SLAEntityList>(SLAProperty, value); }
        }

        #endregion SLAEntityList SLA

        #region RequestBillingRuleEntityList RequestBillingRule

        /// <summary>
        /// Gets or sets the value of the RequestBillingRule property.
        /// </summary>
        /// <value>The value of the RequestBillingRule property.</value>
        public RequestBillingRuleEntityList RequestBillingRule
        {
            get { return this.GetProperty<RequestBillingRuleEntityList>(RequestBillingRuleProperty); }
            set { this.SetProperty<RequestBillingRuleEntityList>(RequestBillingRuleProperty, value); }
        }

        #endregion RequestBillingRuleEntityList RequestBillingRule

        #region ProjectedResourceEntityList ProjectedResource

        /// <summary>
        /// Gets or sets the value of the ProjectedResource property.
        /// </summary>
        /// <value>The value of the ProjectedResource property.</value>
        public ProjectedResourceEntityList ProjectedResource
        {
            get { return this.GetProperty<ProjectedResourceEntityList>(ProjectedResourceProperty); }
            set { this.SetProperty<ProjectedResourceEntityList>(ProjectedResourceProperty, value); }
        }

        #endregion ProjectedResourceEntityList ProjectedResource
    }
}
