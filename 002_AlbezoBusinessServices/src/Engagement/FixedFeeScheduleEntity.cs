/*
 * Represents one scheduled billing item under a fixed fee as a CSLA child business object.
 * Child_Create builds a new item from its parent FixedFeeEntity, and Child_Fetch fills one from a
 * data reader row. Child_Insert, Child_Update and Child_DeleteSelf do not issue database commands;
 * each writes the item as an XML element whose DBAction attribute says whether to insert, update
 * or delete it. Validation comes from metadata and page-content rules loaded once per type, plus
 * two nested rules. One compares the billing date with the parent fixed fee, and the other checks
 * the split-bill overrides. The item owns a milestone list and a split-bill override list, which
 * start empty on create and fetch and are serialized beneath this item's element through
 * FieldManager.UpdateChildren.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Csla;
using Csla.Core;
using Csla.Rules;
using Csla.Serialization;
using Csla.Serialization.Mobile;
using System.Xml;
using static System.Math;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.Security;

namespace Albezo.BusinessServices.Engagement
{
    /// <summary>
    /// Serializable lets CSLA move the object across the data portal. The GetProperty, SetProperty,
    /// LoadProperty, BusinessRules and FieldManager members used throughout are reached through
    /// CPBusinessBase.
    /// </summary>
    [Serializable]
    public class FixedFeeScheduleEntity : CPBusinessBase<FixedFeeScheduleEntity>, IMetadata
    {
        private const string NULLID = "00000000-0000-0000-0000-000000000000";

        /// <summary>
        /// Builds a new MetadataCache on every read and looks up the "FixedFeeEntity" key, the same
        /// key AddBusinessRules passes to the rules loader, so this schedule item shares that
        /// metadata entry.
        /// </summary>
        public MetaDataEntityList MetaData => new MetadataCache().Get("FixedFeeEntity");

        /// <summary>
        /// These managed properties go through GetProperty and SetProperty, so each set marks the
        /// object dirty and reruns the rules attached to that property. Fetch bypasses all of that
        /// by using LoadProperty.
        /// </summary>
        public Guid CustomerId
        {
            get { return GetProperty(customerIdProperty); }
            set { SetProperty(customerIdProperty, value); }
        }
        public Guid EngagementID
        {
            get { return GetProperty(engagementIDProperty); }
            set { SetProperty(engagementIDProperty, value); }
        }
        public Guid FixedFeeID
        {
            get { return GetProperty(fixedFeeIDProperty); }
            set { SetProperty(fixedFeeIDProperty, value); }
        }
        /// <summary>
        /// A SmartDate can be empty. SerializeItem then writes the BillingDate attribute with no
        /// value, and ValidateBillingDateRule compares this value against the parent fixed fee's
        /// date.
        /// </summary>
        public SmartDate BillingDate
        {
            get { return GetProperty(billingDateProperty); }
            set { SetProperty(billingDateProperty, value); }
        }
        /// <summary>
        /// Nullable here, but SerializeItem reads .Value for any non-deleted item, so a null amount
        /// must be filled in before saving. The MaxValueRule added in AddRules caps it.
        /// </summary>
        public decimal? BillingAmount
        {
            get { return GetProperty(billingAmountProperty); }
            set { SetProperty(billingAmountProperty, value); }
        }
        /// <summary>
        /// When page content is loaded, AddRules attaches a StringRequiredRule that uses page
        /// content value 62364 as its message. SerializeItem calls ToString on this value, so it
        /// must not be null when a non-deleted item is saved.
        /// </summary>
        public string Deliverable
        {
            get { return GetProperty(deliverableProperty); }
            set { SetProperty(deliverableProperty, value); }
        }
        public bool Billed
        {
            get { return GetProperty(billedProperty); }
            set { SetProperty(billedProperty, value); }
        }
        public string UserDefinedFixedFeeID
        {
            get { return GetProperty(userDefinedFixedFeeIDProperty); }
            set { SetProperty(userDefinedFixedFeeIDProperty, value); }
        }
        /// <summary>
        /// Each IdentityField pairs an id with the display name columns read in Fetch.
        /// SerializeItem writes only its DBValue to the XML.
        /// </summary>
        public IdentityField<Guid> WorkLocationGroupId
        {
            get { return GetProperty(workLocationGroupIdProperty); }
            set { SetProperty(workLocationGroupIdProperty, value); }
        }
        public IdentityField<Guid> WorkLocationId
        {
            get { return GetProperty(workLocationIdProperty); }
            set { SetProperty(workLocationIdProperty, value); }
        }
        public IdentityField<Guid> WorkCodeCategoryID
        {
            get { return GetProperty(workCodeCategoryIDProperty); }
            set { SetProperty(workCodeCategoryIDProperty, value); }
        }
        public IdentityField<Guid> WorkCodeID
        {
            get { return GetProperty(workCodeIDProperty); }
            set { SetProperty(workCodeIDProperty, value); }
        }
        /// <summary>
        /// Loaded with GetNullableKeyField together with its description column. SerializeItem
        /// writes an empty attribute when the field itself is null.
        /// </summary>
        public IdentityField<int?> RevenueMethod
        {
            get { return GetProperty(revenueMethodProperty); }
            set { SetProperty(revenueMethodProperty, value); }
        }
        public decimal? Ppc
        {
            get { return GetProperty(ppcProperty); }
            set { SetProperty(ppcProperty, value); }
        }
        public IdentityField<Guid> DrGL
        {
            get { return GetProperty(drGLProperty); }
            set { SetProperty(drGLProperty, value); }
        }
        public IdentityField<Guid> CrGL
        {
            get { return GetProperty(crGLProperty); }
            set { SetProperty(crGLProperty, value); }
        }
        public bool Prepaid
        {
            get { return GetProperty(prepaidProperty); }
            set { SetProperty(prepaidProperty, value); }
        }
        public bool Capital
        {
            get { return GetProperty(capitalProperty); }
            set { SetProperty(capitalProperty, value); }
        }
        public bool DoNotInvoice
        {
            get { return GetProperty(doNotInvoiceProperty); }
            set { SetProperty(doNotInvoiceProperty, value); }
        }
        public bool InvoiceWhenTaskCompleted
        {
            get { return GetProperty(invoiceWhenTaskCompletedProperty); }
            set { SetProperty(invoiceWhenTaskCompletedProperty, value); }
        }
        public bool ScheduleItem
        {
            get { return GetProperty(scheduleItemProperty); }
            set { SetProperty(scheduleItemProperty, value); }
        }
        public bool AllowTaskLink
        {
            get { return GetProperty(allowTaskLinkProperty); }
            set { SetProperty(allowTaskLinkProperty, value); }
        }
        /// <summary>
        /// On create this points at the parent's FixedFeeID with an empty display text. On fetch it
        /// is read with the ParentDeliverable column as its name.
        /// </summary>
        public IdentityField<Guid> ParentFixedFeeId
        {
            get { return GetProperty(parentFixedFeeIdProperty); }
            set { SetProperty(parentFixedFeeIdProperty, value); }
        }
        public SmartDate CreatedOn
        {
            get { return GetProperty(createdOnProperty); }
            set { SetProperty(createdOnProperty, value); }
        }
        public IdentityField<Guid> CreatedBy
        {
            get { return GetProperty(createdByProperty); }
            set { SetProperty(createdByProperty, value); }
        }
        public SmartDate UpdatedOn
        {
            get { return GetProperty(updatedOnProperty); }
            set { SetProperty(updatedOnProperty, value); }
        }
        /// <summary>
        /// Unlike CreatedBy, the id inside is nullable, because Fetch reads it with
        /// GetNullableIdentityField.
        /// </summary>
        public IdentityField<Guid?> UpdatedBy
        {
            get { return GetProperty(updatedByProperty); }
            set { SetProperty(updatedByProperty, value); }
        }
        /// <summary>
        /// TotalRevenue through RRUpdate are filled by Fetch, but SerializeItem writes none of
        /// them, so changes made to them here are not part of the XML produced on save.
        /// </summary>
        public decimal? TotalRevenue
        {
            get { return GetProperty(totalRevenueProperty); }
            set { SetProperty(totalRevenueProperty, value); }
        }
        public decimal? RevTent
        {
            get { return GetProperty(revTentProperty); }
            set { SetProperty(revTentProperty, value); }
        }
        public decimal? RevPrev
        {
            get { return GetProperty(revPrevProperty); }
            set { SetProperty(revPrevProperty, value); }
        }
        public SmartDate RevPrevDate
        {
            get { return GetProperty(revPrevDateProperty); }
            set { SetProperty(revPrevDateProperty, value); }
        }
        public decimal? RevRec
        {
            get { return GetProperty(revRecProperty); }
            set { SetProperty(revRecProperty, value); }
        }
        public SmartDate RevRecDate
        {
            get { return GetProperty(revRecDateProperty); }
            set { SetProperty(revRecDateProperty, value); }
        }
        public decimal? RevAdj
        {
            get { return GetProperty(revAdjProperty); }
            set { SetProperty(revAdjProperty, value); }
        }
        public bool RRUpdate
        {
            get { return GetProperty(rRUpdateProperty); }
            set { SetProperty(rRUpdateProperty, value); }
        }
        /// <summary>
        /// SplitBillPercent, InvoicedAmount, Updated, Process and TotalHours are also loaded but
        /// never serialized. SplitBillPercent and InvoicedAmount are non-nullable and read with
        /// GetDecimal.
        /// </summary>
        public decimal SplitBillPercent
        {
            get { return GetProperty(splitBillPercentProperty); }
            set { SetProperty(splitBillPercentProperty, value); }
        }
        public decimal InvoicedAmount
        {
            get { return GetProperty(invoicedAmountProperty); }
            set { SetProperty(invoicedAmountProperty, value); }
        }
        public bool Updated
        {
            get { return GetProperty(updatedProperty); }
            set { SetProperty(updatedProperty, value); }
        }
        public bool Process
        {
            get { return GetProperty(processProperty); }
            set { SetProperty(processProperty, value); }
        }
        public decimal TotalHours
        {
            get { return GetProperty(totalHoursProperty); }
            set { SetProperty(totalHoursProperty, value); }
        }
        /// <summary>
        /// This is a data flag kept apart from CSLA's IsDeleted. IsDeleted decides the DBAction,
        /// while this value is only written as the Deleted attribute of a non-deleted item.
        /// </summary>
        public bool Deleted
        {
            get { return GetProperty(deletedProperty); }
            set { SetProperty(deletedProperty, value); }
        }
        /// <summary>
        /// ParentDate through RTReRun are read in Fetch and left out of the XML by SerializeItem.
        /// </summary>
        public SmartDate ParentDate
        {
            get { return GetProperty(parentDateProperty); }
            set { SetProperty(parentDateProperty, value); }
        }
        public decimal TotalRequestHours
        {
            get { return GetProperty(totalRequestHoursProperty); }
            set { SetProperty(totalRequestHoursProperty, value); }
        }
        public bool UpdatedRequest
        {
            get { return GetProperty(updatedRequestProperty); }
            set { SetProperty(updatedRequestProperty, value); }
        }
        public bool ProcessRequest
        {
            get { return GetProperty(processRequestProperty); }
            set { SetProperty(processRequestProperty, value); }
        }
        /// <summary>
        /// Nullable so that a database null from GetNullableBoolean stays distinct from false.
        /// </summary>
        public bool? RTReRun
        {
            get { return GetProperty(rTReRunProperty); }
            set { SetProperty(rTReRunProperty, value); }
        }
        /// <summary>
        /// Fetch sets this to true for every loaded row, and nothing else here sets it. A newly
        /// created item therefore keeps the default false, which tells it apart from a fetched one.
        /// </summary>
        public bool bFromDB
        {
            get { return GetProperty(bFromDBProperty); }
            set { SetProperty(bFromDBProperty, value); }
        }
        public IdentityField<Guid?> InvoiceGLAId
        {
            get { return GetProperty(invoiceGLAIdProperty); }
            set { SetProperty(invoiceGLAIdProperty, value); }
        }
        /// <summary>
        /// These three flags use ReadProperty and LoadProperty instead of GetProperty and
        /// SetProperty. Assigning them does not mark the object dirty or run rules, and their
        /// values come from the reader in Fetch.
        /// </summary>
        public bool IsBudgetUsed
        {
            get { return ReadProperty(IsBudgetUsedProperty); }
            set { LoadProperty(IsBudgetUsedProperty, value); }
        }
        public bool CheckTaskByFixedFeeId
        {
            get { return ReadProperty(CheckTaskByFixedFeeIdProperty); }
            set { LoadProperty(CheckTaskByFixedFeeIdProperty, value); }
        }
        public bool CheckBilled
        {
            get { return ReadProperty(CheckBilledProperty); }
            set { LoadProperty(CheckBilledProperty, value); }
        }


        /// <summary>
        /// CSLA builds business rules once per type and reuses them for later instances. The loader
        /// command below therefore runs on the first use of this type, not for every object.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();

            // A MobileList is used so the id list can be carried by CSLA's mobile serialization
            // along with the command. AddRules reads 62364 and 73077 itself as rule messages; all
            // four ids go to the loader.
            MobileList<string> pageContentIDs = new MobileList<string>();
            pageContentIDs.Add("99999");
            pageContentIDs.Add("99998");
            pageContentIDs.Add("62364");
            pageContentIDs.Add("73077");
            // The command returns both the page content values and the metadata for the
            // "FixedFeeEntity" key. AddRules accepts either of them being null.
            BusinessRulesLoaderCommand cmd = BusinessRulesLoaderCommand.Execute(pageContentIDs, "FixedFeeEntity");
            AddRules(cmd.PageContent, cmd.MetaData);
        }

        /// <summary>
        /// Adds the metadata-driven rules in Scheduled mode when metadata exists. The four rules
        /// specific to this class are added only when page content is present, so a null pc leaves
        /// the deliverable, amount, date and split-bill checks unregistered.
        /// </summary>
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            // Add Metadata Rules
            if (metaData != null)
                metaData.AddMetaDataRules(this.BusinessRules, this.FieldManager, CPMetadataMode.Scheduled);

            // Add API specific rules
            if (pc != null)
            {
                // add deliverable required rule
                BusinessRules.AddRule(new StringRequiredRule(deliverableProperty, pc.GetPageContentValue("62364")));
                // The amount may be at most 99999999999999.99. For example, 100000000000000 breaks
                // the rule and reports API error code -392 with page content 73077 as its text.
                BusinessRules.AddRule(new MaxValueRule<decimal>(billingAmountProperty, pc.GetPageContentValue("73077"), 99999999999999.99m, -392));
                // Registered with an empty caption and API error code -9. The error message itself
                // is looked up inside the rule when it fails.
                BusinessRules.AddRule(new ValidateBillingDateRule(billingDateProperty, string.Empty, -9));
                // The null primary property makes this an object-level rule, so it runs on a full
                // CheckRules call rather than when one property changes. Its results attach to the
                // object as a whole.
                BusinessRules.AddRule(new ValidateSplitBillingOverrideRule(null, string.Empty, -1));
            }
        }
        public MobileDictionary<string, Albezo.CommonServices.Shared.IDataField> OriginalValues = new MobileDictionary<string, Albezo.CommonServices.Shared.IDataField>();

        #region Static Properties
        /// <summary>
        /// Each RegisterProperty call takes its name from the lambda. The resulting PropertyInfo
        /// objects are the keys that GetProperty, SetProperty, LoadProperty and ReadProperty use
        /// for the matching public properties.
        /// </summary>
        public static readonly PropertyInfo<Guid> customerIdProperty = RegisterProperty<Guid>(p => p.CustomerId);
        public static readonly PropertyInfo<Guid> engagementIDProperty = RegisterProperty<Guid>(p => p.EngagementID);
        public static readonly PropertyInfo<Guid> fixedFeeIDProperty = RegisterProperty<Guid>(p => p.FixedFeeID);
        public static readonly PropertyInfo<SmartDate> billingDateProperty = RegisterProperty<SmartDate>(p => p.BillingDate);
        public static readonly PropertyInfo<decimal?> billingAmountProperty = RegisterProperty<decimal?>(p => p.BillingAmount);
        public static readonly PropertyInfo<string> deliverableProperty = RegisterProperty<string>(p => p.Deliverable);
        public static readonly PropertyInfo<bool> billedProperty = RegisterProperty<bool>(p => p.Billed);
        public static readonly PropertyInfo<string> userDefinedFixedFeeIDProperty = RegisterProperty<string>(p => p.UserDefinedFixedFeeID);
        public static readonly PropertyInfo<IdentityField<Guid>> workLocationGroupIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.WorkLocationGroupId);
        public static readonly PropertyInfo<IdentityField<Guid>> workLocationIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.WorkLocationId);
        public static readonly PropertyInfo<IdentityField<Guid>> workCodeCategoryIDProperty = RegisterProperty<IdentityField<Guid>>(p => p.WorkCodeCategoryID);
        public static readonly PropertyInfo<IdentityField<Guid>> workCodeIDProperty = RegisterProperty<IdentityField<Guid>>(p => p.WorkCodeID);
        public static readonly PropertyInfo<IdentityField<int?>> revenueMethodProperty = RegisterProperty<IdentityField<int?>>(p => p.RevenueMethod);
        public static readonly PropertyInfo<decimal?> ppcProperty = RegisterProperty<decimal?>(p => p.Ppc);
        public static readonly PropertyInfo<IdentityField<Guid>> drGLProperty = RegisterProperty<IdentityField<Guid>>(p => p.DrGL);
        public static readonly PropertyInfo<IdentityField<Guid>> crGLProperty = RegisterProperty<IdentityField<Guid>>(p => p.CrGL);
        public static readonly PropertyInfo<bool> prepaidProperty = RegisterProperty<bool>(p => p.Prepaid);
        public static readonly PropertyInfo<bool> capitalProperty = RegisterProperty<bool>(p => p.Capital);
        public static readonly PropertyInfo<bool> doNotInvoiceProperty = RegisterProperty<bool>(p => p.DoNotInvoice);
        public static readonly PropertyInfo<bool> invoiceWhenTaskCompletedProperty = RegisterProperty<bool>(p => p.InvoiceWhenTaskCompleted);
        public static readonly PropertyInfo<bool> scheduleItemProperty = RegisterProperty<bool>(p => p.ScheduleItem);
        public static readonly PropertyInfo<bool> allowTaskLinkProperty = RegisterProperty<bool>(p => p.AllowTaskLink);
        public static readonly PropertyInfo<IdentityField<Guid>> parentFixedFeeIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.ParentFixedFeeId);
        public static readonly PropertyInfo<SmartDate> createdOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
        public static readonly PropertyInfo<IdentityField<Guid>> createdByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);
        public static readonly PropertyInfo<SmartDate> updatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
        public static readonly PropertyInfo<IdentityField<Guid?>> updatedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.UpdatedBy);
        public static readonly PropertyInfo<decimal?> totalRevenueProperty = RegisterProperty<decimal?>(p => p.TotalRevenue);
        public static readonly PropertyInfo<decimal?> revTentProperty = RegisterProperty<decimal?>(p => p.RevTent);
        public static readonly PropertyInfo<decimal?> revPrevProperty = RegisterProperty<decimal?>(p => p.RevPrev);
        public static readonly PropertyInfo<SmartDate> revPrevDateProperty = RegisterProperty<SmartDate>(p => p.RevPrevDate);
        public static readonly PropertyInfo<decimal?> revRecProperty = RegisterProperty<decimal?>(p => p.RevRec);
        public static readonly PropertyInfo<SmartDate> revRecDateProperty = RegisterProperty<SmartDate>(p => p.RevRecDate);
        public static readonly PropertyInfo<decimal?> revAdjProperty = RegisterProperty<decimal?>(p => p.RevAdj);
        public static readonly PropertyInfo<bool> rRUpdateProperty = RegisterProperty<bool>(p => p.RRUpdate);
        public static readonly PropertyInfo<decimal> splitBillPercentProperty = RegisterProperty<decimal>(p => p.SplitBillPercent);
        public static readonly PropertyInfo<decimal> invoicedAmountProperty = RegisterProperty<decimal>(p => p.InvoicedAmount);
        public static readonly PropertyInfo<bool> updatedProperty = RegisterProperty<bool>(p => p.Updated);
        public static readonly PropertyInfo<bool> processProperty = RegisterProperty<bool>(p => p.Process);
        public static readonly PropertyInfo<decimal> totalHoursProperty = RegisterProperty<decimal>(p => p.TotalHours);
        public static readonly PropertyInfo<bool> deletedProperty = RegisterProperty<bool>(p => p.Deleted);
        public static readonly PropertyInfo<SmartDate> parentDateProperty = RegisterProperty<SmartDate>(p => p.ParentDate);
        public static readonly PropertyInfo<decimal> totalRequestHoursProperty = RegisterProperty<decimal>(p => p.TotalRequestHours);
        public static readonly PropertyInfo<bool> updatedRequestProperty = RegisterProperty<bool>(p => p.UpdatedRequest);
        public static readonly PropertyInfo<bool> processRequestProperty = RegisterProperty<bool>(p => p.ProcessRequest);
        public static readonly PropertyInfo<bool?> rTReRunProperty = RegisterProperty<bool?>(p => p.RTReRun);
        public static readonly PropertyInfo<bool> bFromDBProperty = RegisterProperty<bool>(c => c.bFromDB);
        public static readonly PropertyInfo<IdentityField<Guid?>> invoiceGLAIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.InvoiceGLAId);
        public static readonly PropertyInfo<bool> IsBudgetUsedProperty = RegisterProperty<bool>(c => c.IsBudgetUsed);
        public static readonly PropertyInfo<bool> CheckTaskByFixedFeeIdProperty = RegisterProperty<bool>(c => c.CheckTaskByFixedFeeId);
        public static readonly PropertyInfo<bool> CheckBilledProperty = RegisterProperty<bool>(c => c.CheckBilled);
        #endregion

        #region Child Properties
        /// <summary>
        /// Registered by name through nameof, so the key stays tied to the ScheduleMilestones
        /// property. FieldManager treats the list as a child and passes it the item's XML element
        /// during UpdateChildren.
        /// </summary>
        public static readonly PropertyInfo<FixedFeeMilestoneEntityList> ScheduleMilestonesProperty =
            RegisterProperty<FixedFeeMilestoneEntityList>(
                new PropertyInfo<FixedFeeMilestoneEntityList>(nameof(ScheduleMilestones)));

        /// <summary>
        /// Replaced with a new empty list by InitializeLists on both create and fetch. Nothing in
        /// this file loads milestone rows into it.
        /// </summary>
        public FixedFeeMilestoneEntityList ScheduleMilestones
        {
            get
            {
                return GetProperty(ScheduleMilestonesProperty);
            }
            set
            {
                SetProperty(ScheduleMilestonesProperty, value);
            }
        }

        /// <summary>
        /// Registered the same way as the milestone list, making the overrides a second child
        /// collection saved beneath this item's XML element.
        /// </summary>
        public static readonly PropertyInfo<FixedFeeSplitBillOverrideEntityList> ScheduleSplitBillOverridesProperty =
            RegisterProperty<FixedFeeSplitBillOverrideEntityList>(
                new PropertyInfo<FixedFeeSplitBillOverrideEntityList>(nameof(ScheduleSplitBillOverrides)));

        /// <summary>
        /// ValidateSplitBillingOverrideRule reads this list for its dirty state, count, first
        /// item's mode and the sums of Amount or Percentage.
        /// </summary>
        public FixedFeeSplitBillOverrideEntityList ScheduleSplitBillOverrides
        {
            get
            {
                return GetProperty(ScheduleSplitBillOverridesProperty);
            }
            set
            {
                SetProperty(ScheduleSplitBillOverridesProperty, value);
            }
        }
        #endregion

        #region Constructor
        public FixedFeeScheduleEntity() : base()
        {
            //when using datagridviews in the presenter and binding to the model, set this in the constructor so your users do not
            //have to press the enter key when entering a new row
            DisableIEditableObject = true;
        }
        #endregion

        #region Factory Methods
        /// <summary>
        /// The caller must position the reader on the row to load. FetchChild creates the object as
        /// an existing child and runs Child_Fetch with this reader.
        /// </summary>
        internal static FixedFeeScheduleEntity GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<FixedFeeScheduleEntity>(reader);
        }
        #endregion

        #region Data Access
        /// <summary>
        /// Breaks BillingDate when it falls before the billing date of the FixedFeeEntity that owns
        /// the schedule list containing this item.
        /// </summary>
        private class ValidateBillingDateRule : CPBusinessRule
        {
            public ValidateBillingDateRule(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode) : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            {
                // Declaring the date as an input property makes CSLA pass its value in the rule
                // context. Execute still reads the date through the target object.
                InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                FixedFeeScheduleEntity schedule = (FixedFeeScheduleEntity)context.Target;
                // An item not yet added to a list has no Parent, so the comparison is skipped and
                // the rule passes. This is why a freshly created item does not fail here.
                if (schedule.Parent != null)
                {
                    // Assumes the parent is a FixedFeeScheduleEntityList whose own parent is a
                    // FixedFeeEntity. Any other parent types make these casts throw
                    // InvalidCastException.
                    FixedFeeEntity fixedfee = (FixedFeeEntity)((FixedFeeScheduleEntityList)schedule.Parent).Parent;
                    if (schedule.BillingDate < fixedfee.BillingDate)
                    {
                        // The message text is fetched from page content 94987 each time the rule
                        // fails, then attached to BillingDate.
                        string errorMessage = PageContentNameValueList.GetStrings(new[] { "94987" }).GetPageContentValue("94987");
                        context.AddErrorResult(PrimaryProperty, errorMessage);
                    }
                }
            }
        }
        /// <summary>
        /// Object-level check of the split-bill overrides. It builds a single message string, which
        /// may combine several parts, and adds it as one error result.
        /// </summary>
        private class ValidateSplitBillingOverrideRule : CPBusinessRule
        {
            public ValidateSplitBillingOverrideRule(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode) : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            { }

            protected override void Execute(IRuleContext context)
            {
                FixedFeeScheduleEntity schedule = (FixedFeeScheduleEntity)context.Target;
                // Applies only to an ExternalClient item that has unsaved changes and is not
                // marked for deletion; otherwise the rule adds no result. IsDirty also reflects
                // changes in the child lists.
                if (schedule.ExternalClient && schedule.IsDirty && !schedule.IsDeleted)
                {
                    string error_message = string.Empty;

                    // Changing overrides on an already billed item yields message 56392 alone. In
                    // that case the remaining checks are skipped.
                    if (schedule.Billed && schedule.ScheduleSplitBillOverrides.IsDirty)
                        error_message = PageContentNameValueList.GetStrings(new[] { "56392" }).GetPageContentValue("56392");
                    else if (schedule.ScheduleSplitBillOverrides.Count() > 0)
                    {
                        // Any overrides on an item flagged DoNotInvoice give message 56393, and
                        // the amount and percentage checks are not run.
                        if (schedule.DoNotInvoice)
                            error_message = PageContentNameValueList.GetStrings(new[] { "56393" }).GetPageContentValue("56393");
                        else
                        {
                            // Loads the three messages this branch can append in one call, so they
                            // are not fetched one at a time inside the loop.
                            PageContentNameValueList section = PageContentNameValueList.GetStrings(new[] { "56394", "56395", "56396" });

                            // The first override's SplitByAmount decides the mode for the whole
                            // list; the other items' own flags are not consulted.
                            bool split_overrides_by_amount = schedule.ScheduleSplitBillOverrides.First().SplitByAmount;

                            foreach (FixedFeeSplitBillOverrideEntity item in schedule.ScheduleSplitBillOverrides)
                            {
                                // In amount mode an item carrying a Percentage above zero counts
                                // as mixing, and in percentage mode an Amount above zero does.
                                // Either case starts the message with 56394.
                                if ((split_overrides_by_amount ? item.Percentage : item.Amount) > 0)
                                {
                                    error_message = $"{section.GetPageContentValue("56394")} ";
                                    // Stops at the first mixed item, so message 56394 appears at
                                    // most once however many items mix values.
                                    break;
                                }
                            }

                            // Example in amount mode: overrides of 300 and 700 on a BillingAmount
                            // of 1000 sum to 1000 and pass. A BillingAmount of 900 appends message
                            // 56395 with a trailing space.
                            if (split_overrides_by_amount)
                            {
                                // When BillingAmount is null, comparing a decimal to null with !=
                                // is true in C#, so message 56395 is appended whatever the sum.
                                if (schedule.ScheduleSplitBillOverrides.Sum(t => Convert.ToDecimal(t.Amount)) != schedule.BillingAmount)
                                    error_message = $"{error_message}{section.GetPageContentValue("56395")} ";
                            }
                            else if (schedule.ScheduleSplitBillOverrides.Sum(t => Convert.ToDecimal(t.Percentage)) != 100)
                                error_message = $"{error_message}{section.GetPageContentValue("56396")}";
                        }
                    }

                    // An empty string means every check passed. Otherwise the combined text is
                    // added as one error with no property attached.
                    if (error_message != string.Empty)
                        context.AddErrorResult(error_message);
                }
            }
        }

        #region CriteriaCreateByXML
        /// <summary>
        /// Criteria object carrying a parent FixedFeeEntity and a fixed fee id through the data
        /// portal. Its properties use ReadProperty and LoadProperty, so setting them runs no rules.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaCreateByXML : CPCriteriaBase<CriteriaCreateByXML>
        {
            #region Criteria Properties
            public static readonly PropertyInfo<FixedFeeEntity> FixedFeeProperty = RegisterProperty<FixedFeeEntity>(c => c.FixedFee);
            internal FixedFeeEntity FixedFee
            {
                get { return ReadProperty(FixedFeeProperty); }
                set { LoadProperty(FixedFeeProperty, value); }
            }

            public static readonly PropertyInfo<Guid> FixedFeeIdProperty = RegisterProperty<Guid>(c => c.FixedFeeId);
            internal Guid FixedFeeId
            {
                get { return ReadProperty(FixedFeeIdProperty); }
                set { LoadProperty(FixedFeeIdProperty, value); }
            }
            #endregion

            /// <summary>
            /// CSLA's serializer needs a parameterless constructor to rebuild the criteria after it
            /// crosses the data portal.
            /// </summary>
            internal CriteriaCreateByXML() { }

            internal CriteriaCreateByXML(FixedFeeEntity fixedfee, Guid fixedFeeId)
            {
                FixedFee = fixedfee;
                FixedFeeId = fixedFeeId;
            }
        }
        #endregion

        /// <summary>
        /// LoadProperty installs fresh empty child lists without marking the item dirty. Calling it
        /// again discards any children already held.
        /// </summary>
        protected void InitializeLists()
        {
            LoadProperty(ScheduleMilestonesProperty, FixedFeeMilestoneEntityList.NewList());
            LoadProperty(ScheduleSplitBillOverridesProperty, FixedFeeSplitBillOverrideEntityList.NewList());
        }
        /// <summary>
        /// RunLocal keeps creation on the calling side instead of routing it to a remote data
        /// portal server.
        /// </summary>
        [RunLocal]
        protected void Child_Create(SingleCriteria<FixedFeeScheduleEntity, FixedFeeEntity> criteria)
        {
            // Identity fields and lists are set up first, so that LoadProperty and the rules below
            // never find them unset.
            InitializeIdentityFields();
            InitializeLists();

            LoadProperty(customerIdProperty, criteria.Value.CustomerId);
            LoadProperty(engagementIDProperty, criteria.Value.EngagementID);
            LoadProperty(fixedFeeIDProperty, Guid.NewGuid());
            // Links the new item to the parent through the parent's FixedFeeID, while FixedFeeID
            // gets a new Guid of its own. The display text is left empty.
            LoadProperty(parentFixedFeeIdProperty, new IdentityField<Guid>(criteria.Value.FixedFeeID, ""));
            LoadProperty(scheduleItemProperty, true);

            // Runs every rule at once, so a new item immediately shows broken rules such as a
            // missing Deliverable.
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Called through GetItem by DataPortal.FetchChild. The order is identity fields, then
        /// empty lists, then column values, then rules.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeIdentityFields();
            InitializeLists();

            // Rules are checked only after all columns are loaded, so the broken-rule state
            // matches the fetched data rather than defaults.
            Fetch(reader);
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Copies one reader row into the managed properties with LoadProperty, which leaves the
        /// object clean. Every column named here must exist in the result set, or the reader call
        /// fails.
        /// </summary>
        private void Fetch(CPSafeDataReader reader)
        {
            // GetIdentityField reads an id column plus the name columns shown, and builds one
            // IdentityField from them.
            LoadProperty(createdByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
            LoadProperty(updatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
            LoadProperty(customerIdProperty, reader.GetGuid("CustomerId"));
            LoadProperty(engagementIDProperty, reader.GetGuid("EngagementID"));
            LoadProperty(fixedFeeIDProperty, reader.GetGuid("FixedFeeID"));
            LoadProperty(billingDateProperty, reader.GetSmartDate("BillingDate"));
            LoadProperty(billingAmountProperty, reader.GetNullableDecimal("BillingAmount"));
            LoadProperty(deliverableProperty, reader.GetString("Deliverable"));
            LoadProperty(billedProperty, reader.GetBoolean("Billed"));
            LoadProperty(createdOnProperty, reader.GetSmartDate("CreatedOn"));
            LoadProperty(updatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            LoadProperty(revenueMethodProperty, reader.GetNullableKeyField("RevenueMethod", "RevenueMethodDescription"));
            LoadProperty(totalRevenueProperty, reader.GetNullableDecimal("TotalRevenue"));
            LoadProperty(ppcProperty, reader.GetNullableDecimal("PPC"));
            LoadProperty(revTentProperty, reader.GetNullableDecimal("RevTent"));
            LoadProperty(revPrevProperty, reader.GetNullableDecimal("RevPrev"));
            LoadProperty(revPrevDateProperty, reader.GetSmartDate("RevPrevDate"));
            LoadProperty(revRecProperty, reader.GetNullableDecimal("RevRec"));
            LoadProperty(revRecDateProperty, reader.GetSmartDate("RevRecDate"));
            LoadProperty(drGLProperty, reader.GetIdentityField("DrGL", "DrGLDescription"));
            LoadProperty(crGLProperty, reader.GetIdentityField("CrGL", "CrGLDescription"));
            LoadProperty(revAdjProperty, reader.GetNullableDecimal("RevAdj"));
            LoadProperty(rRUpdateProperty, reader.GetBoolean("RRUpdate"));
            LoadProperty(userDefinedFixedFeeIDProperty, reader.GetString("UserDefinedFixedFeeID"));
            LoadProperty(workLocationGroupIdProperty, reader.GetIdentityField("WorkLocationGroupId", "WorkLocationGroupName"));
            LoadProperty(workLocationIdProperty, reader.GetIdentityField("WorkLocationId", "WorkLocationName"));
            LoadProperty(workCodeCategoryIDProperty, reader.GetIdentityField("WorkCodeCategoryID", "WorkCodeCategoryName"));
            LoadProperty(workCodeIDProperty, reader.GetIdentityField("WorkCodeID", "WorkCodeName"));
            LoadProperty(prepaidProperty, reader.GetBoolean("Prepaid"));
            LoadProperty(splitBillPercentProperty, reader.GetDecimal("SplitBillPercent"));
            LoadProperty(invoicedAmountProperty, reader.GetDecimal("InvoicedAmount"));
            LoadProperty(capitalProperty, reader.GetBoolean("Capital"));
            LoadProperty(updatedProperty, reader.GetBoolean("Updated"));
            LoadProperty(processProperty, reader.GetBoolean("Process"));
            LoadProperty(totalHoursProperty, reader.GetDecimal("TotalHours"));
            LoadProperty(deletedProperty, reader.GetBoolean("Deleted"));
            LoadProperty(doNotInvoiceProperty, reader.GetBoolean("DoNotInvoice"));
            LoadProperty(invoiceWhenTaskCompletedProperty, reader.GetBoolean("InvoiceWhenTaskCompleted"));
            LoadProperty(parentFixedFeeIdProperty, reader.GetIdentityField("ParentFixedFeeId", "ParentDeliverable"));
            LoadProperty(parentDateProperty, reader.GetSmartDate("ParentDate"));
            LoadProperty(totalRequestHoursProperty, reader.GetDecimal("TotalRequestHours"));
            LoadProperty(updatedRequestProperty, reader.GetBoolean("UpdatedRequest"));
            LoadProperty(processRequestProperty, reader.GetBoolean("ProcessRequest"));
            LoadProperty(scheduleItemProperty, reader.GetBoolean("ScheduleItem"));
            LoadProperty(allowTaskLinkProperty, reader.GetBoolean("AllowTaskLink"));
            LoadProperty(rTReRunProperty, reader.GetNullableBoolean("RTReRun"));
            // Set unconditionally, not read from a column, to mark the object as loaded from the
            // database.
            LoadProperty(bFromDBProperty, true);
            LoadProperty(invoiceGLAIdProperty, reader.GetNullableIdentityField("InvoiceGLAId", "InvoiceGLA"));
            LoadProperty(IsBudgetUsedProperty, reader.GetBoolean("IsBudgetUsed"));
            LoadProperty(CheckTaskByFixedFeeIdProperty, reader.GetBoolean("CheckTaskByFixedFeeId"));
            LoadProperty(CheckBilledProperty, reader.GetBoolean("CheckBilled"));
        }

        /// <summary>
        /// SerializeItem returns the element it created for this item, and that element replaces
        /// groupNode. The milestones and overrides are then written inside this item's element
        /// rather than beside it.
        /// </summary>
        protected void Child_Insert(XmlDocument xmlDoc, XmlElement groupNode)
        {
            groupNode = SerializeItem(xmlDoc, groupNode);
            FieldManager.UpdateChildren(xmlDoc, groupNode);
        }

        /// <summary>
        /// Same steps as Child_Insert. Only the DBAction attribute, derived from IsNew and
        /// IsDeleted, tells the two operations apart in the XML.
        /// </summary>
        protected void Child_Update(XmlDocument xmlDoc, XmlElement groupNode)
        {
            groupNode = SerializeItem(xmlDoc, groupNode);
            FieldManager.UpdateChildren(xmlDoc, groupNode);
        }

        /// <summary>
        /// Children are still passed the item's element, so their own entries end up nested under
        /// this item's Delete entry.
        /// </summary>
        protected void Child_DeleteSelf(XmlDocument xmlDoc, XmlElement groupNode)
        {
            groupNode = SerializeItem(xmlDoc, groupNode);
            FieldManager.UpdateChildren(xmlDoc, groupNode);
        }
        #endregion

        #region Serialization
        /// <summary>
        /// Creates one FixedFeeScheduleEntity element whose attributes hold the item's values, and
        /// attaches it to groupNode or to the document root. The new element is returned so
        /// children can nest beneath it.
        /// </summary>
        private XmlElement SerializeItem(XmlDocument xmlDoc, XmlElement groupNode)
        {
            XmlElement itemNode = xmlDoc.CreateElement("FixedFeeScheduleEntity");

            XmlAttribute xmlAttribute = xmlDoc.CreateAttribute("DBAction");
            // IsDeleted is tested before IsNew. A new item that was then deleted is written as
            // "Delete", and a new undeleted one as "Insert".
            xmlAttribute.Value = IsDeleted ? "Delete" : IsNew ? "Insert" : "Update";
            itemNode.Attributes.Append(xmlAttribute);

            xmlAttribute = xmlDoc.CreateAttribute("CustomerId");
            xmlAttribute.Value = ReadProperty(customerIdProperty).ToString();
            itemNode.Attributes.Append(xmlAttribute);
            xmlAttribute = xmlDoc.CreateAttribute("EngagementID");
            xmlAttribute.Value = ReadProperty(engagementIDProperty).ToString();
            itemNode.Attributes.Append(xmlAttribute);
            xmlAttribute = xmlDoc.CreateAttribute("FixedFeeID");
            xmlAttribute.Value = ReadProperty(fixedFeeIDProperty).ToString();
            itemNode.Attributes.Append(xmlAttribute);

            // A deleted item carries only DBAction and the three ids; every other attribute below
            // is written only for items being kept.
            if (!IsDeleted)
            {
                xmlAttribute = xmlDoc.CreateAttribute("BillingDate");
                // An empty SmartDate leaves the attribute present but without a value. Otherwise
                // the date is written in round-trip XML format, keeping its DateTimeKind.
                if (!ReadProperty(billingDateProperty).IsEmpty)
                    xmlAttribute.Value = System.Xml.XmlConvert.ToString(ReadProperty(billingDateProperty).Date, System.Xml.XmlDateTimeSerializationMode.RoundtripKind);
                itemNode.Attributes.Append(xmlAttribute);
                xmlAttribute = xmlDoc.CreateAttribute("BillingAmount");
                // The invariant culture keeps a dot as the decimal separator, so 1234.5 is written
                // as "1234.5" on any server culture. Because .Value is read directly, a null
                // BillingAmount throws here.
                xmlAttribute.Value = ReadProperty(billingAmountProperty).Value.ToString(System.Globalization.NumberFormatInfo.InvariantInfo);
                itemNode.Attributes.Append(xmlAttribute);
                xmlAttribute = xmlDoc.CreateAttribute("Deliverable");
                // Bool values written below come out as "True" or "False", the default .NET text
                // for booleans.
                xmlAttribute.Value = ReadProperty(deliverableProperty).ToString();
                itemNode.Attributes.Append(xmlAttribute);
                xmlAttribute = xmlDoc.CreateAttribute("Billed");
                xmlAttribute.Value = ReadProperty(billedProperty).ToString();
                itemNode.Attributes.Append(xmlAttribute);
                xmlAttribute = xmlDoc.CreateAttribute("UserDefinedFixedFeeID");
                xmlAttribute.Value = ReadProperty(userDefinedFixedFeeIDProperty).ToString();
                itemNode.Attributes.Append(xmlAttribute);
                xmlAttribute = xmlDoc.CreateAttribute("WorkLocationGroupId");
                // Only the id part of the IdentityField, its DBValue, goes into the XML; the
                // display names stay in memory.
                xmlAttribute.Value = ReadProperty(workLocationGroupIdProperty).DBValue.ToString();
                itemNode.Attributes.Append(xmlAttribute);
                xmlAttribute = xmlDoc.CreateAttribute("WorkLocationId");
                xmlAttribute.Value = ReadProperty(workLocationIdProperty).DBValue.ToString();
                itemNode.Attributes.Append(xmlAttribute);
                xmlAttribute = xmlDoc.CreateAttribute("WorkCodeCategoryID");
                xmlAttribute.Value = ReadProperty(workCodeCategoryIDProperty).DBValue.ToString();
                itemNode.Attributes.Append(xmlAttribute);
                xmlAttribute = xmlDoc.CreateAttribute("WorkCodeID");
                xmlAttribute.Value = ReadProperty(workCodeIDProperty).DBValue.ToString();
                itemNode.Attributes.Append(xmlAttribute);
                xmlAttribute = xmlDoc.CreateAttribute("RevenueMethod");
                // RevenueMethod, PPC, DrGL, CrGL and InvoiceGLAId are null-checked and written as
                // empty attributes when null. The other identity fields are dereferenced directly.
                xmlAttribute.Value = ReadProperty(revenueMethodProperty) == null ? "" : ReadProperty(revenueMethodProperty).DBValue.ToString();
                itemNode.Attributes.Append(xmlAttribute);
                xmlAttribute = xmlDoc.CreateAttribute("PPC");
                xmlAttribute.Value = ReadProperty(ppcProperty) == null ? "" : ReadProperty(ppcProperty).Value.ToString(System.Globalization.NumberFormatInfo.InvariantInfo);
                itemNode.Attributes.Append(xmlAttribute);
                xmlAttribute = xmlDoc.CreateAttribute("DrGL");
                xmlAttribute.Value = ReadProperty(drGLProperty) == null ? "" : ReadProperty(drGLProperty).DBValue.ToString();
                itemNode.Attributes.Append(xmlAttribute);
                xmlAttribute = xmlDoc.CreateAttribute("CrGL");
                xmlAttribute.Value = ReadProperty(crGLProperty) == null ? "" : ReadProperty(crGLProperty).DBValue.ToString();
                itemNode.Attributes.Append(xmlAttribute);
                xmlAttribute = xmlDoc.CreateAttribute("Prepaid");
                xmlAttribute.Value = ReadProperty(prepaidProperty).ToString();
                itemNode.Attributes.Append(xmlAttribute);
                xmlAttribute = xmlDoc.CreateAttribute("Capital");
                xmlAttribute.Value = ReadProperty(capitalProperty).ToString();
                itemNode.Attributes.Append(xmlAttribute);
                xmlAttribute = xmlDoc.CreateAttribute("DoNotInvoice");
                xmlAttribute.Value = ReadProperty(doNotInvoiceProperty).ToString();
                itemNode.Attributes.Append(xmlAttribute);
                xmlAttribute = xmlDoc.CreateAttribute("InvoiceWhenTaskCompleted");
                xmlAttribute.Value = ReadProperty(invoiceWhenTaskCompletedProperty).ToString();
                itemNode.Attributes.Append(xmlAttribute);
                xmlAttribute = xmlDoc.CreateAttribute("AllowTaskLink");
                xmlAttribute.Value = ReadProperty(allowTaskLinkProperty).ToString();
                itemNode.Attributes.Append(xmlAttribute);
                xmlAttribute = xmlDoc.CreateAttribute("ScheduleItem");
                xmlAttribute.Value = ReadProperty(scheduleItemProperty).ToString();
                itemNode.Attributes.Append(xmlAttribute);
                xmlAttribute = xmlDoc.CreateAttribute("ParentFixedFeeId");
                // Written from the link set in Child_Create or read in Fetch, tying this item to
                // its parent fixed fee in the XML.
                xmlAttribute.Value = ReadProperty(parentFixedFeeIdProperty).DBValue.ToString();
                itemNode.Attributes.Append(xmlAttribute);
                xmlAttribute = xmlDoc.CreateAttribute("CreatedBy");
                xmlAttribute.Value = ReadProperty(createdByProperty).DBValue.ToString();
                itemNode.Attributes.Append(xmlAttribute);
                xmlAttribute = xmlDoc.CreateAttribute("UpdatedBy");
                xmlAttribute.Value = ReadProperty(updatedByProperty).DBValue.ToString();
                itemNode.Attributes.Append(xmlAttribute);
                xmlAttribute = xmlDoc.CreateAttribute("Deleted");
                xmlAttribute.Value = ReadProperty(deletedProperty).ToString();
                itemNode.Attributes.Append(xmlAttribute);
                xmlAttribute = xmlDoc.CreateAttribute("InvoiceGLAId");
                xmlAttribute.Value = ReadProperty(invoiceGLAIdProperty) == null ? "" : ReadProperty(invoiceGLAIdProperty).DBValue.ToString();
                itemNode.Attributes.Append(xmlAttribute);
            }

            // With no group node the item is appended under the document's root element, so the
            // XmlDocument must already have one.
            if (groupNode != null)
                groupNode.AppendChild(itemNode);
            else
                xmlDoc.DocumentElement.AppendChild(itemNode);

            // Returning the item element lets Child_Insert, Child_Update and Child_DeleteSelf hand
            // it to UpdateChildren as the parent node for the child lists.
            return itemNode;
        }
        #endregion
    }
}
