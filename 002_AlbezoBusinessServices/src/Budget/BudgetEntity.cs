/*
 * Defines a CSLA business object for one row of the Budget table. It holds registered properties
 * for the budget's identity, its customer, engagement and project links, its access flags and its
 * cost and billing totals, plus a child list of per-resource access entries. Static factories call
 * the CSLA data portal, which picks the DataPortal_Create, DataPortal_Fetch or DataPortal_Delete
 * overload by criteria type, and most factories can first run PrepareEnvironment to set up temp-db
 * objects for the logged-in user. Create and fetch read through stored procedures, while Save
 * writes the row with inline SQL in a transaction that also saves the children. Validation
 * messages come from texts loaded by page content key, and the lock methods keep RecordLock in
 * step with RecordLockEntity.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Linq;
using System.Text;
using Albezo.CommonServices;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.DbCache;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.MetaDataV2;
using Csla;
using Csla.Core;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.Locking;
using Albezo.CommonServices.Shared.CommandObjects;
using static Albezo.CommonServices.Extensions.TempDbUtility;

namespace Albezo.BusinessServices.Budget
{
    /// <summary>
    /// Represents the Budget table in the database.
    /// </summary>
    [Serializable()]
    public class BudgetEntity : CPBusinessBase<BudgetEntity>, IMetadata
    {
        #region Business Methods
        /// <summary>
        /// Maintains metadata about properties and their behaviors
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> CustomerIdProperty = RegisterProperty(p => p.CustomerId);
        /// <summary>
        /// Public setters go through SetProperty, which in CSLA runs the property's rules and marks
        /// the object dirty. The data access methods below use LoadProperty instead, so values
        /// loaded from the database neither fire rules one by one nor mark the object as changed.
        /// </summary>
        public IdentityField<Guid> CustomerId
        {
            get { return GetProperty(CustomerIdProperty); }
            set { SetProperty(CustomerIdProperty, value); }
        }


        /// <summary>
        /// Maintains metadata about properties and their behaviors
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> EngagementIdProperty = RegisterProperty(p => p.EngagementId);
        /// <summary>
        /// Loaded from daBudget_Create on both create-from paths and from the row on fetch, always
        /// together with its name columns. Insert writes its DBValue, and Update never changes it.
        /// </summary>
        public IdentityField<Guid> EngagementId
        {
            get { return GetProperty(EngagementIdProperty); }
            set { SetProperty(EngagementIdProperty, value); }
        }


        /// <summary>
        /// Maintains metadata about properties and their behaviors
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> ProjectIdProperty = RegisterProperty(p => p.ProjectId);
        /// <summary>
        /// Nullable because the engagement create path never loads it, so on that path it keeps its
        /// initial value. The project create path and Fetch read it with GetNullableIdentityField,
        /// and Insert sends its DBValue.
        /// </summary>
        public IdentityField<Guid?> ProjectId
        {
            get { return GetProperty(ProjectIdProperty); }
            set { SetProperty(ProjectIdProperty, value); }
        }


        /// <summary>
        /// Maintains metadata about properties and their behaviors
        /// </summary>
        public static readonly PropertyInfo<Guid> BudgetIdProperty = RegisterProperty(p => p.BudgetId);
        /// <summary>
        /// Primary key. It is set from the criteria on create and from the row on fetch. It is the
        /// WHERE key in Update, the id DeleteSelf passes on, and the id used by the instance lock
        /// methods.
        /// </summary>
        public Guid BudgetId
        {
            get { return GetProperty(BudgetIdProperty); }
            set { SetProperty(BudgetIdProperty, value); }
        }


        /// <summary>
        /// Maintains metadata about properties and their behaviors
        /// </summary>
        public static readonly PropertyInfo<string> BudgetNameProperty = RegisterProperty(p => p.BudgetName);
        /// <summary>
        /// AddRules limits this to 255 characters and adds a special-character check. AquireLock
        /// also passes it to RecordLockEntity.LockRecord, so it should be set before a lock is
        /// taken.
        /// </summary>
        public string BudgetName
        {
            get { return GetProperty(BudgetNameProperty); }
            set { SetProperty(BudgetNameProperty, value); }
        }


        /// <summary>
        /// Maintains metadata about properties and their behaviors
        /// </summary>
        public static readonly PropertyInfo<IdentityField<string>> CurrencyProperty = RegisterProperty(p => p.Currency);
        /// <summary>
        /// Read with GetCodeField, from BillingCurrency on the create paths and from Currency on
        /// fetch. AddRules limits it to 3 characters, and Insert and Update send its DBValue.
        /// </summary>
        public IdentityField<string> Currency
        {
            get { return GetProperty(CurrencyProperty); }
            set { SetProperty(CurrencyProperty, value); }
        }


        /// <summary>
        /// Maintains metadata about properties and their behaviors
        /// </summary>
        public static readonly PropertyInfo<bool> AvailableToAllProperty = RegisterProperty(p => p.AvailableToAll);
        /// <summary>
        /// When false, ValidateAvailableToRule requires at least one AccessList entry with
        /// AllowViewTo set. The plain and engagement/project create paths start it at true.
        /// </summary>
        public bool AvailableToAll
        {
            get { return GetProperty(AvailableToAllProperty); }
            set { SetProperty(AvailableToAllProperty, value); }
        }


        /// <summary>
        /// Maintains metadata about properties and their behaviors
        /// </summary>
        public static readonly PropertyInfo<bool> AllowEditToAllProperty = RegisterProperty(p => p.AllowEditToAll);
        /// <summary>
        /// When false, ValidateAllowEditToRule requires at least one AccessList entry with
        /// AllowEditTo set. The plain and engagement/project create paths start it at true.
        /// </summary>
        public bool AllowEditToAll
        {
            get { return GetProperty(AllowEditToAllProperty); }
            set { SetProperty(AllowEditToAllProperty, value); }
        }


        /// <summary>
        /// Maintains metadata about properties and their behaviors
        /// </summary>
        public static readonly PropertyInfo<decimal> TotalDeliverableAmtProperty = RegisterProperty(p => p.TotalDeliverableAmt);
        /// <summary>
        /// This total and the other Total*Ext* amounts below are loaded on fetch, written by both
        /// Insert and Update, and each carries an upper cap from a MaxValueRule in AddRules.
        /// </summary>
        public decimal TotalDeliverableAmt
        {
            get { return GetProperty(TotalDeliverableAmtProperty); }
            set { SetProperty(TotalDeliverableAmtProperty, value); }
        }


        /// <summary>
        /// Maintains metadata about properties and their behaviors
        /// </summary>
        public static readonly PropertyInfo<decimal> TotalServiceExtCostProperty = RegisterProperty(p => p.TotalServiceExtCost);
        public decimal TotalServiceExtCost
        {
            get { return GetProperty(TotalServiceExtCostProperty); }
            set { SetProperty(TotalServiceExtCostProperty, value); }
        }


        /// <summary>
        /// Maintains metadata about properties and their behaviors
        /// </summary>
        public static readonly PropertyInfo<decimal> TotalServiceExtBillingAmtProperty = RegisterProperty(p => p.TotalServiceExtBillingAmt);
        public decimal TotalServiceExtBillingAmt
        {
            get { return GetProperty(TotalServiceExtBillingAmtProperty); }
            set { SetProperty(TotalServiceExtBillingAmtProperty, value); }
        }


        /// <summary>
        /// Maintains metadata about properties and their behaviors
        /// </summary>
        public static readonly PropertyInfo<decimal> TotalExpenseExtCostProperty = RegisterProperty(p => p.TotalExpenseExtCost);
        public decimal TotalExpenseExtCost
        {
            get { return GetProperty(TotalExpenseExtCostProperty); }
            set { SetProperty(TotalExpenseExtCostProperty, value); }
        }


        /// <summary>
        /// Maintains metadata about properties and their behaviors
        /// </summary>
        public static readonly PropertyInfo<decimal> TotalExpenseExtBillingAmtProperty = RegisterProperty(p => p.TotalExpenseExtBillingAmt);
        public decimal TotalExpenseExtBillingAmt
        {
            get { return GetProperty(TotalExpenseExtBillingAmtProperty); }
            set { SetProperty(TotalExpenseExtBillingAmtProperty, value); }
        }


        /// <summary>
        /// Maintains metadata about properties and their behaviors
        /// </summary>
        public static readonly PropertyInfo<decimal> TotalProductExtCostProperty = RegisterProperty(p => p.TotalProductExtCost);
        public decimal TotalProductExtCost
        {
            get { return GetProperty(TotalProductExtCostProperty); }
            set { SetProperty(TotalProductExtCostProperty, value); }
        }


        /// <summary>
        /// Maintains metadata about properties and their behaviors
        /// </summary>
        public static readonly PropertyInfo<decimal> TotalProductExtBillingAmtProperty = RegisterProperty(p => p.TotalProductExtBillingAmt);
        public decimal TotalProductExtBillingAmt
        {
            get { return GetProperty(TotalProductExtBillingAmtProperty); }
            set { SetProperty(TotalProductExtBillingAmtProperty, value); }
        }


        /// <summary>
        /// Maintains metadata about properties and their behaviors
        /// </summary>
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty(p => p.CreatedOn);
        /// <summary>
        /// Only Fetch fills this. Insert stores GetDate() from the server instead of this value, so
        /// a freshly inserted object keeps its earlier CreatedOn until it is fetched again.
        /// </summary>
        public SmartDate CreatedOn
        {
            get { return GetProperty(CreatedOnProperty); }
            set { SetProperty(CreatedOnProperty, value); }
        }


        /// <summary>
        /// Maintains metadata about properties and their behaviors
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty(p => p.CreatedBy);
        /// <summary>
        /// DataPortal_Insert overwrites this with the logged-in user before building its SQL.
        /// Update never writes the column.
        /// </summary>
        public IdentityField<Guid> CreatedBy
        {
            get { return GetProperty(CreatedByProperty); }
            set { SetProperty(CreatedByProperty, value); }
        }


        /// <summary>
        /// Maintains metadata about properties and their behaviors
        /// </summary>
        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty(p => p.UpdatedOn);
        /// <summary>
        /// The Update statement sets this column from the server's GetDate(), so the in-memory
        /// value changes only when the object is fetched.
        /// </summary>
        public SmartDate UpdatedOn
        {
            get { return GetProperty(UpdatedOnProperty); }
            set { SetProperty(UpdatedOnProperty, value); }
        }


        /// <summary>
        /// Maintains metadata about properties and their behaviors
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> UpdatedByProperty = RegisterProperty(p => p.UpdatedBy);
        public IdentityField<Guid?> UpdatedBy
        {
            get { return GetProperty(UpdatedByProperty); }
            set { SetProperty(UpdatedByProperty, value); }
        }


        /// <summary>
        /// Maintains metadata about properties and their behaviors
        /// </summary>
        public static readonly PropertyInfo<bool> DeletedProperty = RegisterProperty(p => p.Deleted);
        public bool Deleted
        {
            get { return GetProperty(DeletedProperty); }
            set { SetProperty(DeletedProperty, value); }
        }


        /// <summary>
        /// Maintains metadata about properties and their behaviors
        /// </summary>
        public static readonly PropertyInfo<decimal> TotalServiceExtResCostProperty = RegisterProperty(p => p.TotalServiceExtResCost);
        public decimal TotalServiceExtResCost
        {
            get { return GetProperty(TotalServiceExtResCostProperty); }
            set { SetProperty(TotalServiceExtResCostProperty, value); }
        }


        /// <summary>
        /// Maintains metadata about properties and their behaviors
        /// </summary>
        public static readonly PropertyInfo<decimal> ContingencyProperty = RegisterProperty(p => p.Contingency);
        /// <summary>
        /// The rules in AddRules restrict this to the symmetric range from
        /// -9999999999999999999999999.99 to 9999999999999999999999999.99, which fits within the
        /// precision of the decimal type.
        /// </summary>
        public decimal Contingency
        {
            get { return GetProperty(ContingencyProperty); }
            set { SetProperty(ContingencyProperty, value); }
        }


        /// <summary>
        /// Maintains metadata about properties and their behaviors
        /// </summary>
        public static readonly PropertyInfo<decimal> TotalTandERevenueProperty = RegisterProperty(p => p.TotalTandERevenue);
        public decimal TotalTandERevenue
        {
            get { return GetProperty(TotalTandERevenueProperty); }
            set { SetProperty(TotalTandERevenueProperty, value); }
        }


        /// <summary>
        /// Maintains metadata about properties and their behaviors
        /// </summary>
        public static readonly PropertyInfo<decimal> TotalTimeRecognizedProperty = RegisterProperty(p => p.TotalTimeRecognized);
        public decimal TotalTimeRecognized
        {
            get { return GetProperty(TotalTimeRecognizedProperty); }
            set { SetProperty(TotalTimeRecognizedProperty, value); }
        }


        /// <summary>
        /// Maintains metadata about properties and their behaviors
        /// </summary>
        public static readonly PropertyInfo<decimal> TotalExpenseRecognizedProperty = RegisterProperty(p => p.TotalExpenseRecognized);
        public decimal TotalExpenseRecognized
        {
            get { return GetProperty(TotalExpenseRecognizedProperty); }
            set { SetProperty(TotalExpenseRecognizedProperty, value); }
        }

        /// <summary>
        /// Has no public setter. Only AquireLock and ReadLock replace it, through LoadProperty, so
        /// it holds whichever lock state was last acquired or read; Save and Fetch do not refresh
        /// it.
        /// </summary>
        public static readonly Csla.PropertyInfo<RecordLockEntity> RecordLockProperty = RegisterProperty(p => p.RecordLock);
        public RecordLockEntity RecordLock
        {
            get { return GetProperty(RecordLockProperty); }
        }


        /// <summary>
        /// Maintains metadata about properties and their behaviors
        /// </summary>
        public static readonly PropertyInfo<SmartDate> LastRunDateProperty = RegisterProperty(p => p.LastRunDate);
        public SmartDate LastRunDate
        {
            get { return GetProperty(LastRunDateProperty); }
            set { SetProperty(LastRunDateProperty, value); }
        }


        /// <summary>
        /// Maintains metadata about properties and their behaviors
        /// </summary>
        public static readonly PropertyInfo<bool> FreezeBudgetProperty = RegisterProperty(p => p.FreezeBudget);
        public bool FreezeBudget
        {
            get { return GetProperty(FreezeBudgetProperty); }
            set { SetProperty(FreezeBudgetProperty, value); }
        }


        /// <summary>
        /// Maintains metadata about properties and their behaviors
        /// </summary>
        public static readonly PropertyInfo<bool> bEditPastPeriodsProperty = RegisterProperty(c => c.bEditPastPeriods);
        public bool bEditPastPeriods
        {
            get { return GetProperty(bEditPastPeriodsProperty); }
            set { SetProperty(bEditPastPeriodsProperty, value); }
        }


        /// <summary>
        /// Maintains metadata about properties and their behaviors
        /// </summary>
        public static readonly PropertyInfo<string> BillingTypeProperty = RegisterProperty(p => p.BillingType);
        /// <summary>
        /// Read as a plain string from daBudget_Create on the create-from paths and from the row on
        /// fetch. Insert and Update both write it.
        /// </summary>
        public string BillingType
        {
            get { return GetProperty(BillingTypeProperty); }
            set { SetProperty(BillingTypeProperty, value); }
        }


        /// <summary>
        /// Maintains metadata about properties and their behaviors
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> BillingOfficeIdProperty = RegisterProperty(p => p.BillingOfficeId);
        /// <summary>
        /// The description column differs by path: Description on the engagement path, Description
        /// or FPBillOffice on the project path, and BillOffice on fetch.
        /// </summary>
        public IdentityField<Guid> BillingOfficeId
        {
            get { return GetProperty(BillingOfficeIdProperty); }
            set { SetProperty(BillingOfficeIdProperty, value); }
        }


        /// <summary>
        /// Maintains metadata about properties and their behaviors
        /// </summary>
        public static readonly PropertyInfo<decimal> ExpenseBillingPercentageProperty = RegisterProperty(p => p.ExpenseBillingPercentage);
        /// <summary>
        /// Loaded on the create-from paths and on fetch from the ExpenseBillingPercentage column.
        /// No rule in this class bounds it.
        /// </summary>
        public decimal ExpenseBillingPercentage
        {
            get { return GetProperty(ExpenseBillingPercentageProperty); }
            set { SetProperty(ExpenseBillingPercentageProperty, value); }
        }


        /// <summary>
        /// Maintains metadata about properties and their behaviors
        /// </summary>
        public static readonly PropertyInfo<Guid?> LastRevisionIdProperty = RegisterProperty(p => p.LastRevisionId);
        /// <summary>
        /// Read with the reader's GetGuid into this nullable property, and sent unchanged as a Guid
        /// parameter by both Insert and Update.
        /// </summary>
        public Guid? LastRevisionId
        {
            get { return GetProperty(LastRevisionIdProperty); }
            set { SetProperty(LastRevisionIdProperty, value); }
        }


        /// <summary>
        /// Maintains metadata about properties and their behaviors
        /// </summary>
        public static readonly PropertyInfo<Guid?> LastFrozenRevisionIdProperty = RegisterProperty(p => p.LastFrozenRevisionId);
        /// <summary>
        /// Handled the same way as LastRevisionId: read with GetGuid on fetch and written by both
        /// Insert and Update.
        /// </summary>
        public Guid? LastFrozenRevisionId
        {
            get { return GetProperty(LastFrozenRevisionIdProperty); }
            set { SetProperty(LastFrozenRevisionIdProperty, value); }
        }


        /// <summary>
        /// Maintains metadata about property relationships.
        /// </summary>
        public static readonly PropertyInfo<BudgetAccessEntityList> AccessListProperty = RegisterProperty(c => c.AccessList);

        /// <summary>
        /// Gets and sets the Budget child collection.
        /// </summary>
        public BudgetAccessEntityList AccessList
        {
            // A child list of per-resource access entries. InitializeLists creates it empty, Fetch
            // replaces it from the second result set, and FieldManager.UpdateChildren saves it
            // inside the Insert and Update transactions. Both access rules count its entries.
            get { return GetProperty(AccessListProperty); }
            set { SetProperty(AccessListProperty, value); }
        }


        /// <summary>
        /// Each read builds a new MetadataCache and looks up the BudgetEntity entry, so repeated
        /// reads repeat the lookup.
        /// </summary>
        public MetaDataEntityList MetaData { get { return new MetadataCache().Get("BudgetEntity"); } }
        #endregion

        #region Validation Rules

        /// <summary>
        /// Add any shared business rules that may be used both when adding and when updating an object.
        /// </summary>
        protected override void AddBusinessRules()
        {
            // The base rules are registered first, so the budget's own rules are added on top of
            // them.
            base.AddBusinessRules();

            #region Fetch PageContents
            // Page content keys whose texts the rule messages use. They are sent together in one
            // BusinessRulesLoaderCommand call, so the texts come back alongside the entity
            // metadata instead of needing one lookup per rule.
            MobileList<string> listRequestedPageContentIds = new MobileList<string>();
            listRequestedPageContentIds.Add("91982");                 // 1
            listRequestedPageContentIds.Add("80297");
            listRequestedPageContentIds.Add("96211");
            listRequestedPageContentIds.Add("90728");
            listRequestedPageContentIds.Add("95818");       // 5
            listRequestedPageContentIds.Add("95817");
            listRequestedPageContentIds.Add("90634");
            listRequestedPageContentIds.Add("91987");
            listRequestedPageContentIds.Add("97389");
            listRequestedPageContentIds.Add("97390");
            listRequestedPageContentIds.Add("97391");
            listRequestedPageContentIds.Add("97392");
            listRequestedPageContentIds.Add("97393");
            listRequestedPageContentIds.Add("97394");
            listRequestedPageContentIds.Add("97395");
            // Runs with the key list and the entity name. AddRules checks each part of the result
            // for null and skips the matching group of rules.
            BusinessRulesLoaderCommand businessRulesResult = BusinessRulesLoaderCommand.Execute(listRequestedPageContentIds, "BudgetEntity");
            AddRules(businessRulesResult.PageContent, businessRulesResult.MetaData);
            #endregion Fetch PageContents;
        }

        /// <summary>
        /// Add any shared business rules that may be used both when adding and when updating an object.
        /// </summary>
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            // Budget.BudgetName: Length <= 255.
            const int MaximumBudgetNameLength = 255;

            // Budget.Currency: Length <= 3.
            const int MaximumCurrencyLength = 3;

            // The metadata list registers its own rules and is given BusinessRules and
            // FieldManager for that purpose.
            if (metaData != null)
                metaData.AddMetaDataRules(BusinessRules, FieldManager);

            // Every rule in this block is added only when page content was loaded, including the
            // GUID check and the two access rules, which read no page content. With pc null the
            // object gets the metadata rules alone.
            if (pc != null)
            {
                BusinessRules.AddRule(new GuidRequiredRule(BudgetIdProperty, BudgetIdProperty.Name, "60055", -9));
                // The special-character check on BudgetName takes two page content texts, where
                // the length rule on the next line takes one.
                BusinessRules.AddRule(new ValidateSpecialCharRule(BudgetNameProperty, pc.GetPageContentValue("80297"), pc.GetPageContentValue("96211"), -1));
                BusinessRules.AddRule(new StringMaxLengthRule(BudgetNameProperty, pc.GetPageContentValue("91982"), MaximumBudgetNameLength));
                BusinessRules.AddRule(new StringMaxLengthRule(CurrencyProperty, pc.GetPageContentValue("64275"), MaximumCurrencyLength));
                BusinessRules.AddRule(new ValidateDecimalValueRule(ContingencyProperty, string.Empty, pc.GetPageContentValue("90728"), -9999999999999999999999999.99m, 9999999999999999999999999.99m, -9));
                // The two access rules are bound to the flag properties. Their messages are
                // fetched when the rule runs, not from pc.
                BusinessRules.AddRule(new ValidateAvailableToRule(AvailableToAllProperty));
                BusinessRules.AddRule(new ValidateAllowEditToRule(AllowEditToAllProperty));
                // Upper caps on the totals: 10^21 for product cost, product billing, service cost
                // and service billing; 10^14 for deliverables; 10^18 for expense cost; and 10^25
                // for expense billing. For example, an expense cost of 2×10^18 breaks its rule,
                // while the same value as a product cost passes.
                BusinessRules.AddRule(new MaxValueRule<decimal>(TotalProductExtCostProperty, pc.GetPageContentValue("97389"), 1000000000000000000000m));
                BusinessRules.AddRule(new MaxValueRule<decimal>(TotalProductExtBillingAmtProperty, pc.GetPageContentValue("97390"), 1000000000000000000000m));
                BusinessRules.AddRule(new MaxValueRule<decimal>(TotalDeliverableAmtProperty, pc.GetPageContentValue("97391"), 100000000000000m));
                BusinessRules.AddRule(new MaxValueRule<decimal>(TotalServiceExtCostProperty, pc.GetPageContentValue("97392"), 1000000000000000000000m));
                BusinessRules.AddRule(new MaxValueRule<decimal>(TotalServiceExtBillingAmtProperty, pc.GetPageContentValue("97393"), 1000000000000000000000m));
                BusinessRules.AddRule(new MaxValueRule<decimal>(TotalExpenseExtCostProperty, pc.GetPageContentValue("97394"), 1000000000000000000m));
                BusinessRules.AddRule(new MaxValueRule<decimal>(TotalExpenseExtBillingAmtProperty, pc.GetPageContentValue("97395"), 10000000000000000000000000m));
            }

        }

        /// <summary>
        /// Fails when the budget is not open to all and no access entry grants view rights. Its
        /// only input property is AvailableToAll, so it reruns when that flag changes or when all
        /// rules are checked, not when AccessList entries change.
        /// </summary>
        private class ValidateAvailableToRule : CPBusinessRule
        {
            public ValidateAvailableToRule(IPropertyInfo primaryProperty)
            : base(primaryProperty, string.Empty, string.Empty, -9)
            {
                InputProperties = new System.Collections.Generic.List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                BudgetEntity target = (BudgetEntity)context.Target;
                // Starts from the list count and narrows it to entries with AllowViewTo set only
                // when the list is not empty. The Select projects ResourceId but does not
                // deduplicate, so two entries for one resource count twice.
                int iNumberSelected = target.AccessList.Count;
                if (iNumberSelected > 0)
                    iNumberSelected = target.AccessList.Where(item => item.AllowViewTo).Select(item => item.ResourceId).Count();
                // Worked example: with AvailableToAll false and three entries whose AllowViewTo
                // values are false, false, false, the count is 0 and an error is reported. One
                // true entry gives 1 and no error. With AvailableToAll true, the rule never
                // errors, whatever the list holds.
                if (target.AvailableToAll.Equals(false) && iNumberSelected == 0)
                {
                    // Fetches the message text for its key, uses it as a template filled with the
                    // singular caption for Resource, and attaches the result to AvailableToAll as
                    // an error.
                    var pageContent = PageContentNameValueList.GetStrings(new string[] { "95818" });     // 1
                    GetDescriptionCommand csrName = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Resource");
                    var ruleError = pageContent.GetPageContentValue(pageContent.GetPageContentValue("95818"), new[] { csrName.Description });
                    context.AddErrorResult(PrimaryProperty, ruleError);
                }
            }
        }

        /// <summary>
        /// Mirror of the view rule for edit rights. It is bound to AllowEditToAll and reruns when
        /// that flag changes or when all rules are checked.
        /// </summary>
        private class ValidateAllowEditToRule : CPBusinessRule
        {
            public ValidateAllowEditToRule(IPropertyInfo primaryProperty)
            : base(primaryProperty, string.Empty, string.Empty, -9)
            {
                InputProperties = new System.Collections.Generic.List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(Csla.Rules.IRuleContext context)
            {
                BudgetEntity target = (BudgetEntity)context.Target;
                // Counts only entries with AllowEditTo set, and only when the list is not empty.
                // Duplicate ResourceIds are each counted.
                int iNumberSelected = target.AccessList.Count;
                if (iNumberSelected > 0)
                    iNumberSelected = target.AccessList.Where(item => item.AllowEditTo).Select(item => item.ResourceId).Count();
                // Worked example: with AllowEditToAll false, an entry that allows viewing but not
                // editing still gives a count of 0 and an error. The view rule would pass for that
                // same entry.
                if (target.AllowEditToAll.Equals(false) && iNumberSelected == 0)
                {
                    // Same message building as the view rule, but with this rule's own page
                    // content key, and the error is attached to AllowEditToAll.
                    var pageContent = PageContentNameValueList.GetStrings(new string[] { "95817" });     // 1
                    GetDescriptionCommand csrName = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Resource");
                    var ruleError = pageContent.GetPageContentValue(pageContent.GetPageContentValue("95817"), new[] { csrName.Description });
                    context.AddErrorResult(PrimaryProperty, ruleError);
                }
            }
        }
        #endregion

        #region Factory Methods


        /// <summary>
        /// Used for instantiating a new Budget
        /// </summary>
        public BudgetEntity()
        {
            // The data portal constructs the object through this constructor before running a
            // create or fetch method. Turning off IEditableObject stops data binding from driving
            // BeginEdit and CancelEdit on it.
            DisableIEditableObject = true;
        }


        public static BudgetEntity NewBudget(bool prepareEnv)
        {
            // Generates a fresh GUID for the new budget and delegates to the overload below.
            return NewBudget(Guid.NewGuid(), prepareEnv);
        }

        public static BudgetEntity NewBudget(Guid newBudgetId, bool prepareEnv)
        {
            // PrepareEnvironment runs before the data portal call, so the temp-db setup is done
            // before the create method runs. Passing false skips it entirely.
            if (prepareEnv)
                PrepareEnvironment(newBudgetId);
            // SingleCriteria selects the DataPortal_Create overload that only sets defaults and
            // reads no database row.
            return DataPortal.Create<BudgetEntity>(new SingleCriteria<BudgetEntity, Guid>(newBudgetId));
        }


        public static BudgetEntity NewBudgetFromEngagement(Guid newBudgetId, Guid engagementId, bool prepareEnv)
        {
            if (prepareEnv)
                PrepareEnvironment(newBudgetId);
            // The criteria type routes the call to the overload that reads the customer, billing
            // office, billing type, currency and expense percentage for the engagement.
            return DataPortal.Create<BudgetEntity>(new CriteriaCreateFromEngagement(newBudgetId, engagementId));
        }

        public static BudgetEntity NewBudgetFromProject(Guid newBudgetId, Guid projectId, bool prepareEnv)
        {
            if (prepareEnv)
                PrepareEnvironment(newBudgetId);
            // Routes to the project overload, which also loads ProjectId and can choose a
            // different billing office.
            return DataPortal.Create<BudgetEntity>(new CriteriaCreateFromProject(newBudgetId, projectId));
        }

        public static BudgetEntity CopyBudget(Guid newBudgetId, Guid originalBudgetId, Guid engagementId, Guid projectId)
        {
            // Unlike the other factories, this one has no prepareEnv flag and never calls
            // PrepareEnvironment. The criteria carries the new and original budget ids plus the
            // engagement and project.
            return DataPortal.Create<BudgetEntity>(new CriteriaCopyBudget(newBudgetId, originalBudgetId, engagementId, projectId));
        }

        public static BudgetEntity GetBudget(Guid id, bool prepareEnv)
        {
            if (prepareEnv)
                PrepareEnvironment(id);
                    // DataPortal_Fetch raises RecordNotFoundException when daBudget_GetPK returns
                    // no budget row.
                    return DataPortal.Fetch<BudgetEntity>(new SingleCriteria<BudgetEntity, Guid>(id));
        }

        /// <summary>
        /// Used for deleting a Budget without fetching it first.
        /// </summary>
        /// <param name="id">Primary key to delete</param>
        public static void DeleteBudget(Guid id)
        {
            // Goes straight to DataPortal_Delete with the id, so nothing is fetched first and the
            // DeleteBudget procedure decides whether the delete succeeds.
            DataPortal.Delete<BudgetEntity>(new SingleCriteria<BudgetEntity, Guid>(id));  //SCR61332 OT issue
        }

        /// <summary>
        /// Begin initialization of any lists that are to be child objects
        /// </summary>
        protected void InitializeLists()
        {

            // Every create and fetch path calls this, so AccessList is never null when the rules
            // or UpdateChildren read it. Fetch later replaces this empty list.
            LoadProperty(AccessListProperty, BudgetAccessEntityList.NewList());

        }

        protected void DataPortal_Create(SingleCriteria<BudgetEntity, Guid> criteria)
        {
            // Runs first in every create and fetch path, before any property is loaded from
            // criteria or the database.
            InitializeIdentityFields();
            InitializeLists();
            LoadProperty(BudgetIdProperty, criteria.Value);
            // Both flags start true because the new access list is empty. With either flag false,
            // the matching access rule would find zero entries and report an error as soon as
            // CheckRules runs.
            LoadProperty(AllowEditToAllProperty, true);
            LoadProperty(AvailableToAllProperty, true);
            // Runs every rule, so the new object's broken-rule state is known before it is
            // returned.
            BusinessRules.CheckRules();
        }

        protected void DataPortal_Create(CriteriaCreateFromEngagement criteria)
        {
            InitializeIdentityFields();
            InitializeLists();

            LoadProperty(BudgetIdProperty, criteria.NewBudgetId);
            LoadProperty(AvailableToAllProperty, true);
            LoadProperty(AllowEditToAllProperty, true);

            SqlDatabase db = CPUtilities.CreateDatabase();
            // daBudget_Create serves both create-from paths. This one passes the engagement with
            // an empty project GUID, and the project path does the reverse.
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "daBudget_Create"))
            {
                // LoggedInUser in the global context must be present and parse as a GUID, or the
                // Guid constructor throws before the procedure runs. Language is sent as a string.
                db.AddInParameter(cmd, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                db.AddInParameter(cmd, "@Language", DbType.String, ApplicationContext.GlobalContext["Language"].ToString());

                db.AddInParameter(cmd, "@EngagementId", DbType.Guid, criteria.EngagementId);
                db.AddInParameter(cmd, "@ProjectId", DbType.Guid, System.Guid.Empty);

                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    // Only the first row is read, and any further rows are ignored.
                    if (dr.Read())
                    {
                        // Identity fields are read together with their name and alternate-name
                        // columns, so the row must carry those columns as well as the ids.
                        LoadProperty(CustomerIdProperty, dr.GetIdentityField("CustomerId", "CustomerName", "AltCustomer"));
                        LoadProperty(EngagementIdProperty, dr.GetIdentityField("EngagementId", "EngagementName", "AltEngagement"));
                        LoadProperty(BillingOfficeIdProperty, dr.GetIdentityField("BillingOfficeId", "Description"));   //CR33435 b - Billing office only
                        LoadProperty(BillingTypeProperty, dr.GetString("BillingType"));
                        LoadProperty(CurrencyProperty, dr.GetCodeField("BillingCurrency", "CurrencyDescription"));
                        LoadProperty(ExpenseBillingPercentageProperty, dr.GetDecimal("ExpenseBillingPercentage"));
                    }
                    else
                    {
                        // With no row for the engagement, the create fails outright rather than
                        // returning an object without its customer and billing defaults.
                        throw new RecordNotFoundException();
                    }
                }
            }
            BusinessRules.CheckRules();
        }

        protected void DataPortal_Create(CriteriaCreateFromProject criteria)
        {
            InitializeIdentityFields();
            InitializeLists();

            // Same defaults as the engagement path: the new id comes from the criteria and both
            // access flags start true, so an empty access list passes the rules.
            LoadProperty(BudgetIdProperty, criteria.NewBudgetId);
            LoadProperty(AvailableToAllProperty, true);
            LoadProperty(AllowEditToAllProperty, true);

            SqlDatabase db = CPUtilities.CreateDatabase();
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "daBudget_Create"))
            {
                db.AddInParameter(cmd, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                db.AddInParameter(cmd, "@Language", DbType.String, ApplicationContext.GlobalContext["Language"].ToString());

                db.AddInParameter(cmd, "@EngagementId", DbType.Guid, System.Guid.Empty);
                // The engagement GUID is empty here, so the procedure works from the project
                // alone. The row still returns CustomerId and EngagementId, which are loaded
                // below.
                db.AddInParameter(cmd, "@ProjectId", DbType.Guid, criteria.ProjectId);
                
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    if (dr.Read())
                    {
                        LoadProperty(CustomerIdProperty, dr.GetIdentityField("CustomerId", "CustomerName", "AltCustomer"));
                        LoadProperty(EngagementIdProperty, dr.GetIdentityField("EngagementId", "EngagementName", "AltEngagement"));
                        LoadProperty(ProjectIdProperty, dr.GetNullableIdentityField("ProjectId", "ProjectName", "AltProject"));
                        if (dr.GetGuid("FPBillingOfficeId") == Guid.Empty)    //FP Billing office will be null if Expense widget has not been saved in Fixed Price Billing
                        {
                            LoadProperty(BillingOfficeIdProperty, dr.GetIdentityField("BillingOfficeId", "Description")); //CR33435 b
                        }
                        else
                        {
                            // When the FP billing office column holds a real GUID, it and its
                            // FPBillOffice description take precedence over the default billing
                            // office.
                            LoadProperty(BillingOfficeIdProperty, dr.GetIdentityField("FPBillingOfficeId", "FPBillOffice"));  //CR33435 b
                        }
                        LoadProperty(BillingTypeProperty, dr.GetString("BillingType"));
                        LoadProperty(CurrencyProperty, dr.GetCodeField("BillingCurrency", "CurrencyDescription"));
                        LoadProperty(ExpenseBillingPercentageProperty, dr.GetDecimal("ExpenseBillingPercentage"));
                    }
                    else
                    {
                        throw new RecordNotFoundException();
                    }
                }
            }
            BusinessRules.CheckRules();
        }
        
        protected void DataPortal_Create(CriteriaCopyBudget criteria)
        {
            // Starts like the other create paths, with identity fields and an empty access list.
            // This path does not load the two access flags, which the other create paths set to
            // true.
            InitializeIdentityFields();
            InitializeLists();

            LoadProperty(BudgetIdProperty, criteria.NewBudgetId);

            SqlDatabase db = CPUtilities.CreateDatabase();
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "daBudget_Copy"))
            {
                db.AddInParameter(cmd, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                db.AddInParameter(cmd, "@Language", DbType.String, ApplicationContext.GlobalContext["Language"].ToString());
            } 
            // Rules run before returning, as on every create path.
            BusinessRules.CheckRules();
        }

        protected void DataPortal_Fetch(SingleCriteria<BudgetEntity, Guid> criteria)
        {
            InitializeIdentityFields();
            InitializeLists();

            SqlDatabase db = CPUtilities.CreateDatabase();
            // daBudget_GetPK returns two result sets: the budget row first, then its access
            // entries. The reads below follow that order.
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "daBudget_GetPK"))
            {
                db.AddInParameter(cmd, "@BudgetId", DbType.Guid, criteria.Value);
                db.AddInParameter(cmd, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));//Portal
                db.AddInParameter(cmd, "@Language", DbType.String, ApplicationContext.GlobalContext["Language"].ToString());//PortalEnhancement


                //CR29817 - LoadBudgetAccess 
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    // Fetch maps the single budget row. A missing row ends the fetch with
                    // RecordNotFoundException before any access entries are read.
                    if (dr.Read())
                        Fetch(dr);
                    else
                        throw new RecordNotFoundException();
                    // NextResult has to follow the row read. The access list loader then reads the
                    // second result set through the same reader.
                    dr.NextResult();
                    LoadProperty(AccessListProperty, BudgetAccessEntityList.GetBudgetAccessEntityList(dr));
                }
            }
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Maps one budget row onto the properties with LoadProperty, so nothing is marked dirty
        /// and no rule fires per property. Identity columns are read together with their name
        /// columns.
        /// </summary>
        private void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(CustomerIdProperty, reader.GetIdentityField("CustomerId", "CustomerName", "AltCustomer"));
            LoadProperty(EngagementIdProperty, reader.GetIdentityField("EngagementId", "EngagementName", "AltEngagement"));
            LoadProperty(ProjectIdProperty, reader.GetNullableIdentityField("ProjectId", "ProjectName", "AltProject"));
            LoadProperty(BudgetIdProperty, reader.GetGuid("BudgetId"));
            // BudgetName and the other plain columns load directly. The identity and code fields
            // use the reader helpers so that the id and its descriptions arrive together.
            LoadProperty(BudgetNameProperty, reader.GetString("BudgetName"));
            LoadProperty(CurrencyProperty, reader.GetCodeField("Currency", "CurrencyDescription"));
            LoadProperty(BillingOfficeIdProperty, reader.GetIdentityField("BillingOfficeId", "BillOffice"));
            LoadProperty(BillingTypeProperty, reader.GetString("BillingType"));
            LoadProperty(ExpenseBillingPercentageProperty, reader.GetDecimal("ExpenseBillingPercentage"));
            // The stored access flags replace the true defaults used at creation. A saved false
            // flag combined with an empty access list therefore breaks the matching rule after
            // CheckRules.
            LoadProperty(AvailableToAllProperty, reader.GetBoolean("AvailableToAll"));
            LoadProperty(AllowEditToAllProperty, reader.GetBoolean("AllowEditToAll"));
            LoadProperty(TotalDeliverableAmtProperty, reader.GetDecimal("TotalDeliverableAmt"));
            LoadProperty(TotalServiceExtCostProperty, reader.GetDecimal("TotalServiceExtCost"));
            LoadProperty(TotalServiceExtBillingAmtProperty, reader.GetDecimal("TotalServiceExtBillingAmt"));
            LoadProperty(TotalExpenseExtCostProperty, reader.GetDecimal("TotalExpenseExtCost"));
            LoadProperty(TotalExpenseExtBillingAmtProperty, reader.GetDecimal("TotalExpenseExtBillingAmt"));
            LoadProperty(TotalProductExtCostProperty, reader.GetDecimal("TotalProductExtCost"));
            LoadProperty(TotalProductExtBillingAmtProperty, reader.GetDecimal("TotalProductExtBillingAmt"));
            LoadProperty(LastRunDateProperty, reader.GetSmartDate("LastRunDate"));
            LoadProperty(ContingencyProperty, reader.GetDecimal("Contingency"));
            LoadProperty(LastRevisionIdProperty, reader.GetGuid("LastRevisionId"));
            LoadProperty(LastFrozenRevisionIdProperty, reader.GetGuid("LastFrozenRevisionId"));
            // Audit fields come from the row. CreatedBy is never null here, while UpdatedBy is
            // read as nullable.
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            LoadProperty(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
            LoadProperty(DeletedProperty, reader.GetBoolean("Deleted"));
        }
        protected override void DataPortal_Insert()
        {
            // CreatedBy is stamped with the logged-in user before the SQL is built, so @CreatedBy
            // carries the current user rather than any earlier value.
            LoadProperty(CreatedByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            SqlDatabase db = CPUtilities.CreateDatabase();
            // The statement lists 25 columns and 25 values in matching order. CreatedOn takes the
            // server's GetDate(), so 24 parameters are added below; a new column needs an entry in
            // both lists and a parameter.
            StringBuilder sqlCommand = new StringBuilder();
            sqlCommand.Append("INSERT INTO  [Budget] (");
            sqlCommand.Append("             CustomerId ");
            sqlCommand.Append("            ,EngagementId ");
            sqlCommand.Append("            ,ProjectId ");
            sqlCommand.Append("            ,BudgetId ");
            sqlCommand.Append("            ,BudgetName ");
            sqlCommand.Append("            ,Currency ");
            sqlCommand.Append("            ,BillingType ");
            sqlCommand.Append("            ,AvailableToAll ");
            sqlCommand.Append("            ,AllowEditToAll ");
            sqlCommand.Append("            ,TotalServiceExtCost ");
            sqlCommand.Append("            ,TotalDeliverableAmt ");
            sqlCommand.Append("            ,TotalServiceExtBillingAmt ");
            sqlCommand.Append("            ,TotalExpenseExtCost ");
            sqlCommand.Append("            ,TotalExpenseExtBillingAmt ");
            sqlCommand.Append("            ,TotalProductExtCost ");
            sqlCommand.Append("            ,TotalProductExtBillingAmt ");
            sqlCommand.Append("            ,TotalServiceExtResCost ");
            sqlCommand.Append("            ,Contingency ");
            sqlCommand.Append("            ,LastRevisionId ");
            sqlCommand.Append("            ,LastFrozenRevisionId ");
            sqlCommand.Append("            ,CreatedOn ");
            sqlCommand.Append("            ,CreatedBy ");
            sqlCommand.Append("            ,UpdatedOn ");
            sqlCommand.Append("            ,UpdatedBy ");
            sqlCommand.Append("            ,Deleted ");
            sqlCommand.Append(") VALUES (");
            sqlCommand.Append("             @CustomerId ");
            sqlCommand.Append("            ,@EngagementId ");
            sqlCommand.Append("            ,@ProjectId ");
            sqlCommand.Append("            ,@BudgetId ");
            sqlCommand.Append("            ,@BudgetName ");
            sqlCommand.Append("            ,@Currency ");
            sqlCommand.Append("            ,@BillingType ");
            sqlCommand.Append("            ,@AvailableToAll ");
            sqlCommand.Append("            ,@AllowEditToAll ");
            sqlCommand.Append("            ,@TotalServiceExtCost ");
            sqlCommand.Append("            ,@TotalDeliverableAmt ");
            sqlCommand.Append("            ,@TotalServiceExtBillingAmt ");
            sqlCommand.Append("            ,@TotalExpenseExtCost ");
            sqlCommand.Append("            ,@TotalExpenseExtBillingAmt ");
            sqlCommand.Append("            ,@TotalProductExtCost ");
            sqlCommand.Append("            ,@TotalProductExtBillingAmt ");
            sqlCommand.Append("            ,@TotalServiceExtResCost ");
            sqlCommand.Append("            ,@Contingency ");
            sqlCommand.Append("            ,@LastRevisionId ");
            sqlCommand.Append("            ,@LastFrozenRevisionId ");
            sqlCommand.Append("            ,GetDate() ");
            sqlCommand.Append("            ,@CreatedBy ");
            sqlCommand.Append("            ,@UpdatedOn ");
            sqlCommand.Append("            ,@UpdatedBy ");
            sqlCommand.Append("            ,@Deleted ");
            sqlCommand.Append(")");


            // The connection is opened by hand so the row insert and the child saves share one
            // transaction. The using block disposes the connection even when the catch rethrows.
            using (SqlConnection connection = (SqlConnection)db.CreateConnection())
            {
                connection.Open();
                DbTransaction tx = connection.BeginTransaction();
                try
                {
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sqlCommand.ToString()))
                    {
                        // Both assignments are needed: SqlClient refuses to execute a command
                        // without its Transaction set on a connection that has a pending local
                        // transaction.
                        cmd.Connection = connection;
                        cmd.Transaction = tx;

                        // Identity-style and date fields send their DBValue form, while plain
                        // Guid, string, bool and decimal properties are passed directly.
                        db.AddInParameter(cmd, "@CustomerId", DbType.Guid, ReadProperty(CustomerIdProperty).DBValue);
                        db.AddInParameter(cmd, "@EngagementId", DbType.Guid, ReadProperty(EngagementIdProperty).DBValue);
                        db.AddInParameter(cmd, "@ProjectId", DbType.Guid, ReadProperty(ProjectIdProperty).DBValue);
                        db.AddInParameter(cmd, "@BudgetId", DbType.Guid, ReadProperty(BudgetIdProperty));
                        db.AddInParameter(cmd, "@BudgetName", DbType.String, ReadProperty(BudgetNameProperty));
                        db.AddInParameter(cmd, "@Currency", DbType.String, ReadProperty(CurrencyProperty).DBValue);
                        db.AddInParameter(cmd, "@BillingType", DbType.String, ReadProperty(BillingTypeProperty));
                        db.AddInParameter(cmd, "@AvailableToAll", DbType.Boolean, ReadProperty(AvailableToAllProperty));
                        db.AddInParameter(cmd, "@AllowEditToAll", DbType.Boolean, ReadProperty(AllowEditToAllProperty));
                        db.AddInParameter(cmd, "@TotalServiceExtCost", DbType.Decimal, ReadProperty(TotalServiceExtCostProperty));
                        db.AddInParameter(cmd, "@TotalDeliverableAmt", DbType.Decimal, ReadProperty(TotalDeliverableAmtProperty));
                        db.AddInParameter(cmd, "@TotalServiceExtBillingAmt", DbType.Decimal, ReadProperty(TotalServiceExtBillingAmtProperty));
                        db.AddInParameter(cmd, "@TotalExpenseExtCost", DbType.Decimal, ReadProperty(TotalExpenseExtCostProperty));
                        db.AddInParameter(cmd, "@TotalExpenseExtBillingAmt", DbType.Decimal, ReadProperty(TotalExpenseExtBillingAmtProperty));
                        db.AddInParameter(cmd, "@TotalProductExtCost", DbType.Decimal, ReadProperty(TotalProductExtCostProperty));
                        db.AddInParameter(cmd, "@TotalProductExtBillingAmt", DbType.Decimal, ReadProperty(TotalProductExtBillingAmtProperty));
                        db.AddInParameter(cmd, "@TotalServiceExtResCost", DbType.Decimal, ReadProperty(TotalServiceExtResCostProperty));
                        db.AddInParameter(cmd, "@Contingency", DbType.Decimal, ReadProperty(ContingencyProperty));
                        db.AddInParameter(cmd, "@LastRevisionId", DbType.Guid, ReadProperty(LastRevisionIdProperty));
                        db.AddInParameter(cmd, "@LastFrozenRevisionId", DbType.Guid, ReadProperty(LastFrozenRevisionIdProperty));
                        db.AddInParameter(cmd, "@CreatedBy", DbType.Guid, ReadProperty(CreatedByProperty).DBValue);
                        db.AddInParameter(cmd, "@UpdatedOn", DbType.DateTime, ReadProperty(UpdatedOnProperty).DBValue);
                        db.AddInParameter(cmd, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                        db.AddInParameter(cmd, "@Deleted", DbType.Boolean, ReadProperty(DeletedProperty));


                        // Executes the single-row insert inside tx. Nothing is committed until the
                        // children have also been saved.
                        cmd.ExecuteNonQuery();
                    }

                    //update child objects
                    FieldManager.UpdateChildren(tx);
                    // Commit happens only after the parent row and every child save have succeeded
                    // within the same transaction.
                    tx.Commit();
                }
                catch (Exception)
                {
                    // A failure in the insert or in any child save rolls back everything written
                    // in this transaction, then rethrows the original exception unchanged.
                    tx.Rollback();
                    throw;
                }

                // Reached only on success. On failure the rethrow leaves through the using block,
                // which still disposes the connection.
                connection.Close();
            }
        }


        protected override void DataPortal_Update()
        {
            // UpdatedBy is set to the logged-in user first, so @UpdatedBy records who made this
            // save.
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid?(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()))));

            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sqlCommand = new StringBuilder();
            // Only these columns change. CustomerId, EngagementId, ProjectId, CreatedOn and
            // CreatedBy are written by Insert alone, and UpdatedOn comes from the server's
            // GetDate().
            sqlCommand.Append("UPDATE  [Budget] ");
            sqlCommand.Append("SET    BudgetName = @BudgetName ");
            sqlCommand.Append("       ,Currency = @Currency ");
            sqlCommand.Append("       ,BillingType = @BillingType ");
            sqlCommand.Append("       ,AvailableToAll = @AvailableToAll ");
            sqlCommand.Append("       ,AllowEditToAll = @AllowEditToAll");
            sqlCommand.Append("       ,TotalServiceExtCost = @TotalServiceExtCost ");
            sqlCommand.Append("       ,TotalDeliverableAmt = @TotalDeliverableAmt ");
            sqlCommand.Append("       ,TotalServiceExtBillingAmt = @TotalServiceExtBillingAmt ");
            sqlCommand.Append("       ,TotalExpenseExtCost = @TotalExpenseExtCost ");
            sqlCommand.Append("       ,TotalExpenseExtBillingAmt = @TotalExpenseExtBillingAmt ");
            sqlCommand.Append("       ,TotalProductExtCost = @TotalProductExtCost ");
            sqlCommand.Append("       ,TotalProductExtBillingAmt = @TotalProductExtBillingAmt ");
            sqlCommand.Append("       ,TotalServiceExtResCost = @TotalServiceExtResCost ");
            sqlCommand.Append("       ,Contingency = @Contingency ");
            sqlCommand.Append("       ,LastRevisionId = @LastRevisionId ");
            sqlCommand.Append("       ,LastFrozenRevisionId = @LastFrozenRevisionId ");
            sqlCommand.Append("       ,UpdatedOn = GetDate() ");
            sqlCommand.Append("       ,UpdatedBy = @UpdatedBy ");
            sqlCommand.Append("       ,Deleted = @Deleted ");
            sqlCommand.Append("WHERE   BudgetId = @BudgetId ");

            using (SqlConnection connection = (SqlConnection)db.CreateConnection())
            {
                // Same pattern as Insert: the parent row, then the children, then commit, with
                // rollback and rethrow on any failure.
                connection.Open();
                DbTransaction tx = connection.BeginTransaction();
                try
                {
                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sqlCommand.ToString()))
                    {
                        cmd.Connection = connection;
                        cmd.Transaction = tx;

                        // @BudgetId feeds the WHERE clause. If no row matches, ExecuteNonQuery
                        // affects zero rows and no error is raised at this point.
                        db.AddInParameter(cmd, "@BudgetId", DbType.Guid, ReadProperty(BudgetIdProperty));
                        db.AddInParameter(cmd, "@BudgetName", DbType.String, ReadProperty(BudgetNameProperty));
                        db.AddInParameter(cmd, "@Currency", DbType.String, ReadProperty(CurrencyProperty).DBValue);
                        db.AddInParameter(cmd, "@BillingType", DbType.String, ReadProperty(BillingTypeProperty));
                        db.AddInParameter(cmd, "@AvailableToAll", DbType.Boolean, ReadProperty(AvailableToAllProperty));
                        db.AddInParameter(cmd, "@AllowEditToAll", DbType.Boolean, ReadProperty(AllowEditToAllProperty));
                        db.AddInParameter(cmd, "@TotalServiceExtCost", DbType.Decimal, ReadProperty(TotalServiceExtCostProperty));
                        db.AddInParameter(cmd, "@TotalDeliverableAmt", DbType.Decimal, ReadProperty(TotalDeliverableAmtProperty));
                        db.AddInParameter(cmd, "@TotalServiceExtBillingAmt", DbType.Decimal, ReadProperty(TotalServiceExtBillingAmtProperty));
                        db.AddInParameter(cmd, "@TotalExpenseExtCost", DbType.Decimal, ReadProperty(TotalExpenseExtCostProperty));
                        db.AddInParameter(cmd, "@TotalExpenseExtBillingAmt", DbType.Decimal, ReadProperty(TotalExpenseExtBillingAmtProperty));
                        db.AddInParameter(cmd, "@TotalProductExtCost", DbType.Decimal, ReadProperty(TotalProductExtCostProperty));
                        db.AddInParameter(cmd, "@TotalProductExtBillingAmt", DbType.Decimal, ReadProperty(TotalProductExtBillingAmtProperty));
                        db.AddInParameter(cmd, "@TotalServiceExtResCost", DbType.Decimal, ReadProperty(TotalServiceExtResCostProperty));
                        db.AddInParameter(cmd, "@Contingency", DbType.Decimal, ReadProperty(ContingencyProperty));
                        db.AddInParameter(cmd, "@LastRevisionId", DbType.Guid, ReadProperty(LastRevisionIdProperty));
                        db.AddInParameter(cmd, "@LastFrozenRevisionId", DbType.Guid, ReadProperty(LastFrozenRevisionIdProperty));
                        db.AddInParameter(cmd, "@UpdatedOn", DbType.DateTime, ReadProperty(UpdatedOnProperty).DBValue);
                        db.AddInParameter(cmd, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                        db.AddInParameter(cmd, "@Deleted", DbType.Boolean, ReadProperty(DeletedProperty));

                        cmd.ExecuteNonQuery();
                    }
                    // Children are saved after the parent row, with the same transaction passed
                    // down.
                    FieldManager.UpdateChildren(tx);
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


        protected void DeleteIPAssociations(DbTransaction tx)
        {
        }

        protected override void DataPortal_DeleteSelf()
        {
            // Deleting a fetched object reuses the criteria delete with this object's BudgetId, so
            // both delete routes go through the DeleteBudget procedure.
            DataPortal_Delete(new SingleCriteria<BudgetEntity, Guid>(ReadProperty(BudgetIdProperty)));  //CR29817
        }

        protected void DataPortal_Delete(SingleCriteria<BudgetEntity, Guid> criteria)
        {
            // UpdatedBy is loaded with the logged-in user here so that it can supply @ResourceId
            // below.
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid?(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()))));

            SqlDatabase db = CPUtilities.CreateDatabase();

            bool isDeleted = false;

            using (SqlConnection connection = (SqlConnection)db.CreateConnection())
            {
                connection.Open();

                // No transaction is opened here. The DeleteBudget procedure does all the work and
                // reports the result through its @Deleted output.
                using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "DeleteBudget"))
                {
                    cmd.Connection = connection;

                    db.AddInParameter(cmd, "@BudgetId", DbType.Guid, criteria.Value);
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                    // A boolean output parameter of size 1 that carries the procedure's result.
                    db.AddOutParameter(cmd, "@Deleted", DbType.Boolean, 1);

                    cmd.ExecuteNonQuery();

                    // Read only after ExecuteNonQuery, because output values are filled in once
                    // the command has completed.
                    isDeleted = Convert.ToBoolean(db.GetParameterValue(cmd, "@Deleted"));
                }

                connection.Close();
            }

            // A false result raises RecordNotDeletedWarning instead of returning quietly, so the
            // caller learns that the row was not removed.
            if (!isDeleted)
            {
                throw new RecordNotDeletedWarning();
            }
        }

        /// <summary>
        /// Gets a list of all non-deleted items in the specified worksheet for copy process
        /// </summary>
        public static System.Data.DataSet GetBudgetItemsForCopy(Guid BudgetId, Guid RevisionId, Guid ResourceId, string itemType)  //CR38115
        {
            // A static helper that works outside the data portal. It runs BGT_LoadItemsForCopy for
            // one budget, revision, resource and item type, and returns whatever tables the
            // procedure yields as a DataSet.
            SqlDatabase db = CPUtilities.CreateDatabase();
            DbCommand dbCommand = null;

            dbCommand = CPUtilities.GetStoredProcCommand(db, "BGT_LoadItemsForCopy");
            db.AddInParameter(dbCommand, "@BudgetId", DbType.Guid, BudgetId);
            db.AddInParameter(dbCommand, "@RevisionId", DbType.Guid, RevisionId);
            db.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, ResourceId);//Portal
            db.AddInParameter(dbCommand, "@ItemType", DbType.String, itemType);
            // ExecuteDataSet opens and closes its own connection, since none is supplied here.
            return db.ExecuteDataSet(dbCommand);

        }

        public static void PrepareEnvironment(Guid id, bool udfSupportOnly = false, bool fromProfile = false, AlbezoEntity cpEntity = AlbezoEntity.BGT)
        {
            try
            {
                // Besides tables (TBL), the list holds stored procedures (SP) and functions
                // (FUNC), each marked with its TempDbObjectType and handed to TempDbUtility in the
                // order written.
                var tempTables = new List<TempDbObject>();
                #region Temp Tables
                // Everything in this block is skipped when udfSupportOnly is true, which leaves
                // only the UDF table added below.
                if (!udfSupportOnly)
                {
                    tempTables.Add(TempDbObject.Make("~BudgetWrkFiscalRollup", TempDbObject.TempDbObjectType.TBL));
                    tempTables.Add(TempDbObject.Make("~BudgetWrkContingency", TempDbObject.TempDbObjectType.TBL));
                    tempTables.Add(TempDbObject.Make("~RevisionItems", TempDbObject.TempDbObjectType.TBL));
                    tempTables.Add(TempDbObject.Make("~BudgetItemUDF", TempDbObject.TempDbObjectType.TBL));
                    tempTables.Add(TempDbObject.Make("~BudgetFiscalPeriods", TempDbObject.TempDbObjectType.TBL));
                    // Product Temp Tables
                    tempTables.Add(TempDbObject.Make("~BudgetWrkProductMilestone", TempDbObject.TempDbObjectType.TBL));
                    tempTables.Add(TempDbObject.Make("~BudgetWrkProductRequest", TempDbObject.TempDbObjectType.TBL));
                    tempTables.Add(TempDbObject.Make("~IP_BudgetProductWrkSourceLink", TempDbObject.TempDbObjectType.TBL));
                    tempTables.Add(TempDbObject.Make("~BudgetWrkProduct", TempDbObject.TempDbObjectType.TBL));
                    tempTables.Add(TempDbObject.Make("~BudgetWrkPrdFiscalPeriods", TempDbObject.TempDbObjectType.TBL));
                    tempTables.Add(TempDbObject.Make("~BudgetWrkPrdActualFiscalPeriods", TempDbObject.TempDbObjectType.TBL));
                    tempTables.Add(TempDbObject.Make("~BudgetWrkProductMilestoneActual", TempDbObject.TempDbObjectType.TBL));
                    tempTables.Add(TempDbObject.Make("~BGT_SaveFiscalPeriodFromProductMilestones", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_PopEngProducts", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_ReDistrubuteProductFiscalPeriods", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_RebalanceProductFP", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~FT_GetBudgetExchangeRate", TempDbObject.TempDbObjectType.FUNC));


                    // A fixed fee group, handled like the product group: tables first, then the
                    // procedures that work on them.
                    tempTables.Add(TempDbObject.Make("~BudgetWrkFixedFeeMilestone", TempDbObject.TempDbObjectType.TBL));
                    tempTables.Add(TempDbObject.Make("~BudgetWrkFixedFeeSchedule", TempDbObject.TempDbObjectType.TBL));
                    tempTables.Add(TempDbObject.Make("~BudgetWrkFixedFeeRequest", TempDbObject.TempDbObjectType.TBL));
                    tempTables.Add(TempDbObject.Make("~IP_BudgetFixedFeeWrkSourceLink", TempDbObject.TempDbObjectType.TBL));
                    tempTables.Add(TempDbObject.Make("~BudgetWrkFixedFee", TempDbObject.TempDbObjectType.TBL));
                    tempTables.Add(TempDbObject.Make("~BudgetWrkFFFiscalPeriods", TempDbObject.TempDbObjectType.TBL));
                    tempTables.Add(TempDbObject.Make("~BudgetWrkRevisedFF", TempDbObject.TempDbObjectType.TBL));
                    tempTables.Add(TempDbObject.Make("~BudgetWrkFFActualFiscalPeriods", TempDbObject.TempDbObjectType.TBL));
                    tempTables.Add(TempDbObject.Make("~BudgetWrkFixedFeeMilestoneActual", TempDbObject.TempDbObjectType.TBL));
                    tempTables.Add(TempDbObject.Make("~BudgetWrkFixedFeeScheduleActual", TempDbObject.TempDbObjectType.TBL));
                    tempTables.Add(TempDbObject.Make("~BGT_SaveFiscalPeriodFromSchedules", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_ReDistrubuteFixedFeeFiscalPeriods", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_RebalanceFixedFeeFP", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_GetFixedFeesForSelect", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_GetFixedFeesFromEngagement", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_PopFixedFees", TempDbObject.TempDbObjectType.SP));

                    // Service Temp Tables
                    tempTables.Add(TempDbObject.Make("~BudgetWrkServices", TempDbObject.TempDbObjectType.TBL));
                    tempTables.Add(TempDbObject.Make("~BudgetWrkSrvFiscalPeriods", TempDbObject.TempDbObjectType.TBL));
                    tempTables.Add(TempDbObject.Make("~BudgetWrkServicesRequest", TempDbObject.TempDbObjectType.TBL));
                    tempTables.Add(TempDbObject.Make("~IP_BudgetServiceWrkSourceLink", TempDbObject.TempDbObjectType.TBL));
                    tempTables.Add(TempDbObject.Make("~BudgetWrkSrvActualFiscalPeriods", TempDbObject.TempDbObjectType.TBL));

                    // Expense Temp Tables
                    tempTables.Add(TempDbObject.Make("~BudgetWrkExpense", TempDbObject.TempDbObjectType.TBL));
                    tempTables.Add(TempDbObject.Make("~BudgetWrkExpFiscalPeriods", TempDbObject.TempDbObjectType.TBL));
                    tempTables.Add(TempDbObject.Make("~IP_BudgetExpenseWrkSourceLink", TempDbObject.TempDbObjectType.TBL));
                    tempTables.Add(TempDbObject.Make("~BudgetWrkExpenseRequest", TempDbObject.TempDbObjectType.TBL));
                    tempTables.Add(TempDbObject.Make("~BudgetWrkExpActualFiscalPeriods", TempDbObject.TempDbObjectType.TBL));

                    // Temporary Functions
                    tempTables.Add(TempDbObject.Make("~FT_BGT_GetFiscalPeriods", TempDbObject.TempDbObjectType.FUNC));
                    tempTables.Add(TempDbObject.Make("~FT_BGT_GetFiscalPeriodsForSummary", TempDbObject.TempDbObjectType.FUNC));

                    // Store Procedures
                    tempTables.Add(TempDbObject.Make("~BGT_InsertWrkBudgetServices", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_InsertWrkBudgetProducts", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_InsertWrkBudgetFixedFees", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_InsertWrkBudgetExpenses", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_InsertWrkFiscalPeriods", TempDbObject.TempDbObjectType.SP));  //CR40725
                    tempTables.Add(TempDbObject.Make("~BGT_LoadServices", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_LoadServiceById", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_LoadBAWProductById", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_LoadBAWFixedFees", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_LoadExpenses", TempDbObject.TempDbObjectType.SP));

                    tempTables.Add(TempDbObject.Make("~BGT_DeleteBudgetProduct", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_DeleteBudgetFixedFee", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_DeleteBudgetExpense", TempDbObject.TempDbObjectType.SP));

                    tempTables.Add(TempDbObject.Make("~IP_CopyBudgetItemsAssociation", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_CopyBudgetProduct", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_CopyBudgetFixedFee", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_CopyBudgetExpense", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_CopyBudgetService", TempDbObject.TempDbObjectType.SP));

                    tempTables.Add(TempDbObject.Make("~BGT_SaveTempBudgetFiscal", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_SaveServicesFiscalPeriods", TempDbObject.TempDbObjectType.SP));

                    tempTables.Add(TempDbObject.Make("~BGT_DeleteBudgetService", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~daBudgetService_Insert", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~daBudgetExpense_Insert", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_InsertWrkBudgetFixedFeeRow", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_InsertWrkBudgetProductRow", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~daMaterial_Create", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_UpdateWrkFiscalRollup", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_SaveProductFiscalPeriods", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_SaveExpensesFiscalPeriods", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_SaveFixedFeeFiscalPeriods", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_SaveBudgetRevisionItems", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_GetBudgetRequests", TempDbObject.TempDbObjectType.SP));
                    // Tempdb table create/deps
                    tempTables.Add(TempDbObject.Make("~BGT_GetSummaryWorksheet", TempDbObject.TempDbObjectType.SP));  
                    tempTables.Add(TempDbObject.Make("~daBudgetRevisionEdit_GetPK", TempDbObject.TempDbObjectType.SP));  

                    tempTables.Add(TempDbObject.Make("~BGT_DistibuteSRVFiscalPeriods", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_FPBillingOfficeChange", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_CreateAutoSchedule", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_CreateAutoMilestones", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_ReviseBudget", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_PopEngBillingRates", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_PopPrjTeam", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_PopPrjResources", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_RecalculateTotals", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_CheckIfFPCanBeChanged", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_ReDistrubuteExpenseFiscalPeriods", TempDbObject.TempDbObjectType.SP));   //CR40393
                    tempTables.Add(TempDbObject.Make("~IP_SaveItemFundingAssociation", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_GetSummaryFiscalPeriods", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_RemoveUseRevRecRules", TempDbObject.TempDbObjectType.SP));  //case 25895
                    tempTables.Add(TempDbObject.Make("~BGT_CheckFixedFeeProdImpact", TempDbObject.TempDbObjectType.SP));  //case 25895
                    tempTables.Add(TempDbObject.Make("~BGT_GetTasksToCopyTA", TempDbObject.TempDbObjectType.SP));  //case 5166
                    tempTables.Add(TempDbObject.Make("~BGT_GetTaskAssignemntToWA", TempDbObject.TempDbObjectType.SP));  //case 5166
                    tempTables.Add(TempDbObject.Make("~BGT_GetProductsForSelect", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_GetProductsFromEngagement", TempDbObject.TempDbObjectType.SP));

                    tempTables.Add(TempDbObject.Make("~BGT_GetProjectedResourcesForCopy", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_GetProjectedResources", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_GetProjectTeamForCopy", TempDbObject.TempDbObjectType.SP));
                    tempTables.Add(TempDbObject.Make("~BGT_GetProjectTeam", TempDbObject.TempDbObjectType.SP));

                    tempTables.Add(TempDbObject.Make("~daMaterial_GetPK", TempDbObject.TempDbObjectType.SP));

                    tempTables.Add(TempDbObject.Make("~BGT_InsertUpdateContingency", TempDbObject.TempDbObjectType.SP));	//CR41967

                    tempTables.Add(TempDbObject.Make("~BGT_ShiftFiscalPeriod", TempDbObject.TempDbObjectType.SP));   
                }


                #endregion
                #region UDF Temp Tables- Common for Portal
                // This table is added in every mode, so even a udfSupportOnly call prepares one
                // object.
                tempTables.Add(TempDbObject.Make("~UDFParentEntityData", TempDbObject.TempDbObjectType.TBL));
                #endregion
                #region Portal
                // Profile callers pass cpEntity, which defaults to BGT, in place of the budget id
                // and return early, so the budget-id overload below never runs for them.
                if (fromProfile)
                {
                    TempDbUtility.PrepareEnvironment(tempTables, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), cpEntity, udfSupportOnly);
                    return;
                }
                #endregion
                // The default route passes the list, the logged-in user, the budget id and the
                // udfSupportOnly flag. LoggedInUser must parse as a GUID here too.
                TempDbUtility.PrepareEnvironment(tempTables, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), id, udfSupportOnly);

            }
            catch (Exception e)
            {
                // Any failure is rethrown as a plain Exception holding only the original message,
                // so callers cannot catch the original exception type from this method.
                throw new Exception(e.Message);
            }
        }
        #endregion

        #region "Record Lock"
        /// <summary>
        /// Locks this budget under the BGT code with its current id and name, and keeps the
        /// returned lock in RecordLock. BudgetId and BudgetName should be set first.
        /// </summary>
        public void AquireLock() { LoadProperty<RecordLockEntity>(RecordLockProperty, RecordLockEntity.LockRecord("BGT", BudgetId, BudgetName)); }

        /// <summary>
        /// The static form locks without an object and keeps no result, so no RecordLock property
        /// is updated.
        /// </summary>
        public static void AquireLock(Guid budgetId, string budgetName) { RecordLockEntity.LockRecord("BGT", budgetId, budgetName); }

        /// <summary>
        /// Reads the current lock for this budget into RecordLock without taking a lock.
        /// </summary>
        public void ReadLock() { LoadProperty<RecordLockEntity>(RecordLockProperty, RecordLockEntity.GetRecordLock("BGT", BudgetId)); }

        public void ReleaseLock()
        {
            // Unlocks with an empty third argument and false. ReadLock then reloads RecordLock, so
            // the property reflects the state after unlocking rather than the lock held before.
            RecordLockEntity.UnLockRecord("BGT", BudgetId, "", false);
            ReadLock();
        }

        /// <summary>
        /// The static unlock keeps no object state, so any instance holding RecordLock for this
        /// budget still shows its old value until it calls ReadLock.
        /// </summary>
        public static void ReleaseLock(Guid budgetId) { RecordLockEntity.UnLockRecord("BGT", budgetId, "", false); }
        #endregion 

        #region Criteria
        /// <summary>
        /// The type of this criteria alone makes the data portal choose the engagement
        /// DataPortal_Create overload. Being serializable lets it travel when the data portal
        /// crosses a process boundary.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaCreateFromEngagement : CPCriteriaBase<CriteriaCreateFromEngagement>
        {
            #region Business Methods
            /// <summary>
            /// Values are stored with LoadProperty and read with ReadProperty, which skip
            /// authorization and rules, since the criteria only carries ids.
            /// </summary>
            internal static PropertyInfo<Guid> NewBudgetIdProperty = RegisterProperty<Guid>(p => p.NewBudgetId);
            internal Guid NewBudgetId
            {
                get { return ReadProperty(NewBudgetIdProperty); }
                set { LoadProperty(NewBudgetIdProperty, value); }
            }

            internal static PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            internal Guid EngagementId
            {
                get { return ReadProperty(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }
            #endregion

            #region Factory Methods
            /// <summary>
            /// The parameterless constructor leaves both ids at Guid.Empty.
            /// </summary>
            internal CriteriaCreateFromEngagement()
            { }
            internal CriteriaCreateFromEngagement(Guid budgetId, Guid engagementId)
            {
                this.NewBudgetId = budgetId;
                this.EngagementId = engagementId;
            }
            #endregion
        }


        /// <summary>
        /// Routes creation to the project overload of DataPortal_Create, carrying the new budget id
        /// and the project id.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaCreateFromProject : CPCriteriaBase<CriteriaCreateFromProject>
        {
            #region Business Methods
            internal static PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(c => c.ProjectId);
            internal Guid ProjectId
            {
                get { return ReadProperty(ProjectIdProperty); }
                set { LoadProperty(ProjectIdProperty, value); }
            }

            internal static PropertyInfo<Guid> NewBudgetIdProperty = RegisterProperty<Guid>(c => c.NewBudgetId);
            internal Guid NewBudgetId
            {
                get { return ReadProperty(NewBudgetIdProperty); }
                set { LoadProperty(NewBudgetIdProperty, value); }
            }
            #endregion

            #region Factory Methods
            internal CriteriaCreateFromProject()
            { }
            /// <summary>
            /// Argument order is budget id, then project id. Both are Guid, so swapping them would
            /// compile.
            /// </summary>
            internal CriteriaCreateFromProject(Guid budgetId, Guid projectId)
            {
                this.NewBudgetId = budgetId;
                this.ProjectId = projectId;
            }
            #endregion
        }


        /// <summary>
        /// Carries the new and source budget ids plus the engagement and project, in that
        /// constructor order. All four are Guid, so the types cannot catch a swapped pair.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaCopyBudget : CPCriteriaBase<CriteriaCopyBudget>
        {
            #region Business Methods
            internal static PropertyInfo<Guid> NewBudgetIdProperty = RegisterProperty<Guid>(c => c.NewBudgetId);
            internal Guid NewBudgetId
            {
                get { return ReadProperty(NewBudgetIdProperty); }
                set { LoadProperty(NewBudgetIdProperty, value); }
            }

            internal static PropertyInfo<Guid> OriginalBudgetIdProperty = RegisterProperty<Guid>(c => c.OriginalBudgetId);
            internal Guid OriginalBudgetId
            {
                get { return ReadProperty(OriginalBudgetIdProperty); }
                set { LoadProperty(OriginalBudgetIdProperty, value); }
            }

            internal static PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            internal Guid EngagementId
            {
                get { return ReadProperty(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }

            internal static PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(c => c.ProjectId);
            internal Guid ProjectId
            {
                get { return ReadProperty(ProjectIdProperty); }
                set { LoadProperty(ProjectIdProperty, value); }
            }
            #endregion
            #region Factory Methods
            internal CriteriaCopyBudget()
            { }
            internal CriteriaCopyBudget(Guid newBudgetId, Guid originalBudgetId, Guid engagementId, Guid projectId)
            {
                this.NewBudgetId = newBudgetId;
                this.OriginalBudgetId = originalBudgetId;
                this.EngagementId = engagementId;
                this.ProjectId = projectId;
            }
            #endregion
        }
        #endregion
    }
}
