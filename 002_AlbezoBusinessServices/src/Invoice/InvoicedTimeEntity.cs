/*
 * Holds one invoiced time entry as a CSLA child business object: its project, task, resource,
 * location, work-code and tax-schedule references, its rates, hours, days and write-off amounts. A
 * parent loads rows through GetItem, which reaches Child_Fetch and then Fetch, where each column
 * is copied into a property and the RateFound flag is worked out. New entries come from
 * Child_Create, which gives them a fresh key. On save, Child_Insert, Child_Update and
 * Child_DeleteSelf each turn the entry into one XML element with SerializeItem. That element is
 * then handed to the field manager as the parent node for any child objects.
 */
using System;
using System.Web;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using System.Xml.Serialization;
using Csla.Serialization;
using Csla.Core;
using Csla.Data;
using Csla;
using System.Xml.Schema;
using System.Xml.Linq;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices;
using Albezo.CommonServices.BO.Rules;


namespace Albezo.BusinessServices.Invoice
{
    /// <summary>
    /// A serializable child entity; its state lives in CSLA-registered properties, so reads and
    /// writes go through GetProperty and SetProperty and can trigger rule checks and dirty
    /// tracking.
    /// </summary>
    [Serializable()]
    public class InvoicedTimeEntity : CPBusinessBase<InvoicedTimeEntity>
    {
        #region Business Properties and Methods

        //declare members
        public static readonly PropertyInfo<IdentityField<Guid>> ProjectIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.ProjectId);
        /// <summary>
        /// An IdentityField pairing an id with a display name, filled by Fetch from the ProjectId
        /// and ProjectName columns.
        /// </summary>
        public IdentityField<Guid> ProjectId
        {
            get { return GetProperty(ProjectIdProperty); }
            set { SetProperty(ProjectIdProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<Guid>> TaskIDProperty = RegisterProperty<IdentityField<Guid>>(p => p.TaskID);
        public IdentityField<Guid> TaskID
        {
            get { return GetProperty(TaskIDProperty); }
            set { SetProperty(TaskIDProperty, value); }
        }
        /// <summary>
        /// A plain Guid, not an IdentityField, so it carries no display name.
        /// </summary>
        public static readonly PropertyInfo<Guid> GlobalWorkgroupIdProperty = RegisterProperty<Guid>(p => p.GlobalWorkgroupId);
        public Guid GlobalWorkgroupId
        {
            get { return GetProperty(GlobalWorkgroupIdProperty); }
            set { SetProperty(GlobalWorkgroupIdProperty, value); }
        }
        public static readonly PropertyInfo<Guid> WorkgroupIdProperty = RegisterProperty<Guid>(p => p.WorkgroupId);
        public Guid WorkgroupId
        {
            get { return GetProperty(WorkgroupIdProperty); }
            set { SetProperty(WorkgroupIdProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<Guid>> WorkLocationGroupIdProperty = RegisterProperty<IdentityField<Guid>>(c => c.WorkLocationGroupId);
        public IdentityField<Guid> WorkLocationGroupId      // optional location group
        {
            get { return GetProperty(WorkLocationGroupIdProperty); }
            set { SetProperty(WorkLocationGroupIdProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<Guid>> WorkLocationIdProperty = RegisterProperty<IdentityField<Guid>>(c => c.WorkLocationId);
        public IdentityField<Guid> WorkLocationId   // optional location
        {
            get { return GetProperty(WorkLocationIdProperty); }
            set { SetProperty(WorkLocationIdProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<Guid>> WorkCodeCategoryIdProperty = RegisterProperty<IdentityField<Guid>>(c => c.WorkCodeCategoryId);
        public IdentityField<Guid> WorkCodeCategoryId       // optional workCode category
        {
            get { return GetProperty(WorkCodeCategoryIdProperty); }
            set { SetProperty(WorkCodeCategoryIdProperty, value); }
        }
	    public static readonly PropertyInfo<IdentityField<Guid>> WorkCodeIdProperty = RegisterProperty<IdentityField<Guid>>(c => c.WorkCodeId);
        public IdentityField<Guid> WorkCodeId   // optional workCode 
        {
            get { return GetProperty(WorkCodeIdProperty); }
            set { SetProperty(WorkCodeIdProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<Guid>> ResourceIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.ResourceId);
        public IdentityField<Guid> ResourceId
        {
            get { return GetProperty(ResourceIdProperty); }
            set { SetProperty(ResourceIdProperty, value); }
        }
        public static readonly PropertyInfo<Guid> TimeIDProperty = RegisterProperty<Guid>(p => p.TimeID);
        /// <summary>
        /// Must be set: AddRules registers a required-Guid rule on this property. It is written as
        /// the TId attribute for every database action, including deletes.
        /// </summary>
        public Guid TimeID
        {
            get { return GetProperty(TimeIDProperty); }
            set { SetProperty(TimeIDProperty, value); }
        }
        public static readonly PropertyInfo<decimal> AppliedRateProperty = RegisterProperty<decimal>(p => p.AppliedRate);
        /// <summary>
        /// Loaded from the AppliedRate column. This rate, not Rate, is what SerializeItem writes
        /// out as the Rate attribute.
        /// </summary>
        public decimal AppliedRate
        {
            get { return GetProperty(AppliedRateProperty); }
            set { SetProperty(AppliedRateProperty, value); }
        }
        public static readonly PropertyInfo<decimal> RateProperty = RegisterProperty<decimal>(p => p.Rate);
        /// <summary>
        /// Loaded from the BillingRate column and used in Fetch to decide RateFound. SerializeItem
        /// never writes it.
        /// </summary>
        public decimal Rate
        {
            get { return GetProperty(RateProperty); }
            set { SetProperty(RateProperty, value); }
        }
        public static readonly PropertyInfo<decimal> AppliedCostRateProperty = RegisterProperty<decimal>(p => p.AppliedCostRate);
        /// <summary>
        /// Written to XML as the CRate attribute; CostRate beside it is only loaded.
        /// </summary>
        public decimal AppliedCostRate
        {
            get { return GetProperty(AppliedCostRateProperty); }
            set { SetProperty(AppliedCostRateProperty, value); }
        }
        public static readonly PropertyInfo<decimal> CostRateProperty = RegisterProperty<decimal>(p => p.CostRate);
        public decimal CostRate
        {
            get { return GetProperty(CostRateProperty); }
            set { SetProperty(CostRateProperty, value); }
        }
        public static readonly PropertyInfo<int> TaxSchEffDateProperty = RegisterProperty<int>(c => c.TaxSchEffDate);

        /// <summary>
        /// A read-only integer from the TaxSchEffDate column, kept separate from the SmartDate
        /// TaxScheduleEffDate, which comes from a different column.
        /// </summary>
        public int TaxSchEffDate
        {
            get { return GetProperty(TaxSchEffDateProperty); }
        }

        public static readonly PropertyInfo<decimal> RateFoundProperty = RegisterProperty<decimal>(c => c.RateFound);
        /// <summary>
        /// After Fetch this is only ever -1 or 1, as worked out at the end of Fetch. A newly
        /// created entry keeps the decimal default of 0.
        /// </summary>
        public decimal RateFound
        {
            get { return GetProperty(RateFoundProperty); }
        }
        public static readonly PropertyInfo<decimal> TaxSchedulePercentageProperty = RegisterProperty<decimal>(c => c.TaxSchedulePercentage);
        public decimal TaxSchedulePercentage
        {
            get { return GetProperty(TaxSchedulePercentageProperty); }
        }
        public static readonly PropertyInfo<decimal> SplitBillingProperty = RegisterProperty<decimal>(p => p.SplitBilling);
        /// <summary>
        /// Written as the SB attribute in every action, Delete included.
        /// </summary>
        public decimal SplitBilling
        {
            get { return GetProperty(SplitBillingProperty); }
            set { SetProperty(SplitBillingProperty, value); }
        }
        public static readonly PropertyInfo<decimal?> SplitBillingOverrideProperty = RegisterProperty<decimal?>(p => p.SplitBillingOverride);
        /// <summary>
        /// Nullable and read-only; it is filled from the SplitBillingOverride column and is never
        /// serialized back.
        /// </summary>
        public decimal? SplitBillingOverride
        {
            get { return GetProperty(SplitBillingOverrideProperty); }
        }
        public static readonly PropertyInfo<Guid> InvoicedTimeIDProperty = RegisterProperty<Guid>(p => p.InvoicedTimeID);
        /// <summary>
        /// The entry's key. It has no setter, so it is set only through LoadProperty: to a new Guid
        /// in Child_Create, or from the InvoicedTimeId column in Fetch. It becomes the ITId
        /// attribute.
        /// </summary>
        public Guid InvoicedTimeID
        {
            get { return GetProperty(InvoicedTimeIDProperty); }
        }
        public static readonly PropertyInfo<bool> FixedFeeTimeProperty = RegisterProperty<bool>(p => p.FixedFeeTime);
        /// <summary>
        /// Loaded from the FixedFee column. When true, a zero billing rate alone does not push
        /// RateFound to -1.
        /// </summary>
        public bool FixedFeeTime
        {
            get { return GetProperty(FixedFeeTimeProperty); }
            set { SetProperty(FixedFeeTimeProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<Guid>> FixedFeeIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.FixedFeeId);
        public IdentityField<Guid> FixedFeeId
        {
            get { return GetProperty(FixedFeeIdProperty); }
        }
        public static readonly PropertyInfo<decimal> DailyFractionProperty = RegisterProperty<decimal>(p => p.DailyFraction);
        /// <summary>
        /// Loaded from the DailyRateFraction column and written as DF.
        /// </summary>
        public decimal DailyFraction
        {
            get { return GetProperty(DailyFractionProperty); }
            set { SetProperty(DailyFractionProperty, value); }
        }
        public static readonly PropertyInfo<decimal> DailyFractionNoWOProperty = RegisterProperty<decimal>(p => p.DailyFractionNoWO);
        /// <summary>
        /// Read-only, loaded from DailyRateFractionNoWO and not serialized.
        /// </summary>
        public decimal DailyFractionNoWO
        {
            get { return GetProperty(DailyFractionNoWOProperty); }
        }
        public static readonly PropertyInfo<decimal> TaxAmountProperty = RegisterProperty<decimal>(p => p.TaxAmount);
        /// <summary>
        /// Loaded from the TaxScheduleAmount column and written as TA.
        /// </summary>
        public decimal TaxAmount
        {
            get { return GetProperty(TaxAmountProperty); }
            set { SetProperty(TaxAmountProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<Guid>> TaxScheduleIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.TaxScheduleId);
        /// <summary>
        /// Serialized through its DBValue, which is the database-ready form of the identity id.
        /// </summary>
        public IdentityField<Guid> TaxScheduleId
        {
            get { return GetProperty(TaxScheduleIdProperty); }
            set { SetProperty(TaxScheduleIdProperty, value); }
        }
        public static readonly PropertyInfo<decimal> RegularHoursProperty = RegisterProperty<decimal>(p => p.RegularHours);
        /// <summary>
        /// Regular and overtime hours and days are loaded for display and calculation;
        /// SerializeItem writes none of them.
        /// </summary>
        public decimal RegularHours
        {
            get { return GetProperty(RegularHoursProperty); }
            set { SetProperty(RegularHoursProperty, value); }
        }
        public static readonly PropertyInfo<decimal> OvertimeHoursProperty = RegisterProperty<decimal>(p => p.OvertimeHours);
        public decimal OvertimeHours
        {
            get { return GetProperty(OvertimeHoursProperty); }
            set { SetProperty(OvertimeHoursProperty, value); }
        }
        public static readonly PropertyInfo<SmartDate> InvoicedTimeDateProperty = RegisterProperty<SmartDate>(p => p.InvoicedTimeDate);
        /// <summary>
        /// Filled from the TimeDate column.
        /// </summary>
        public SmartDate InvoicedTimeDate
        {
            get { return GetProperty(InvoicedTimeDateProperty); }
            set { SetProperty(InvoicedTimeDateProperty, value); }
        }
        public static readonly PropertyInfo<decimal> RegularDaysProperty = RegisterProperty<decimal>(p => p.RegularDays);
        public decimal RegularDays
        {
            get { return GetProperty(RegularDaysProperty); }
            set { SetProperty(RegularDaysProperty, value); }
        }
        public static readonly PropertyInfo<decimal> OvertimeDaysProperty = RegisterProperty<decimal>(p => p.OvertimeDays);
        public decimal OvertimeDays
        {
            get { return GetProperty(OvertimeDaysProperty); }
            set { SetProperty(OvertimeDaysProperty, value); }
        }
        public static readonly PropertyInfo<SmartDate> TaxScheduleEffDateProperty = RegisterProperty<SmartDate>(p => p.TaxScheduleEffDate);
        /// <summary>
        /// Filled from the TaxSchEffectiveDate column.
        /// </summary>
        public SmartDate TaxScheduleEffDate
        {
            get { return GetProperty(TaxScheduleEffDateProperty); }
        }
        public static readonly PropertyInfo<decimal> ConversionToDayProperty = RegisterProperty<decimal>(p => p.ConversionToDay);
        public decimal ConversionToDay
        {
            get { return GetProperty(ConversionToDayProperty); }
            set { SetProperty(ConversionToDayProperty, value); }
        }
        public static readonly PropertyInfo<decimal> TimeTotalGroupedProperty = RegisterProperty<decimal>(p => p.TimeTotalGrouped);
        /// <summary>
        /// Read-only grouped total from the query; like WOTimeTotalGrouped below, it is not written
        /// back.
        /// </summary>
        public decimal TimeTotalGrouped
        {
            get { return GetProperty(TimeTotalGroupedProperty); }
        }
        public static readonly PropertyInfo<decimal> WOTimeTotalGroupedProperty = RegisterProperty<decimal>(p => p.WOTimeTotalGrouped);
        public decimal WOTimeTotalGrouped
        {
            get { return GetProperty(WOTimeTotalGroupedProperty); }
        }
        public static readonly PropertyInfo<Guid> WOTimeIDProperty = RegisterProperty<Guid>(c => c.WOTimeID);
        /// <summary>
        /// Loaded from WriteOffTimeId and written as WOId in every action, Delete included.
        /// </summary>
        public Guid WOTimeID
        {
            get { return GetProperty(WOTimeIDProperty); }
            set { SetProperty(WOTimeIDProperty, value); }
        }
        public static readonly PropertyInfo<decimal> AmountWrittenOffProperty = RegisterProperty<decimal>(c => c.AmountWrittenOff);
        /// <summary>
        /// Despite its name, this is loaded from the WriteOffHours column. It is written as WORH.
        /// </summary>
        public decimal AmountWrittenOff
        {
            get { return GetProperty(AmountWrittenOffProperty); }
            set { SetProperty(AmountWrittenOffProperty, value); }
        }
        public static readonly PropertyInfo<IdentityField<Guid>> ReasonIDProperty = RegisterProperty<IdentityField<Guid>>(c => c.ReasonID);
        /// <summary>
        /// Pairs the WriteOffReasonId column with WriteOffReasonDescription; it is serialized as
        /// WORId through DBValue.
        /// </summary>
        public IdentityField<Guid> ReasonID
        {
            get { return GetProperty(ReasonIDProperty); }
            set { SetProperty(ReasonIDProperty, value); }
        }
        public static readonly PropertyInfo<string> WriteOffDescriptionProperty = RegisterProperty<string>(c => c.WriteOffDescription);
        public string WriteOffDescription
        {
            get { return GetProperty(WriteOffDescriptionProperty); }
            set { SetProperty(WriteOffDescriptionProperty, value); }
        }
        public static readonly PropertyInfo<decimal> OvertimeAmountWrittenOffProperty = RegisterProperty<decimal>(c => c.OvertimeAmountWrittenOff);
        /// <summary>
        /// Loaded from OverTimeWriteOffHours and written as WOOTH.
        /// </summary>
        public decimal OvertimeAmountWrittenOff
        {
            get { return GetProperty(OvertimeAmountWrittenOffProperty); }
            set { SetProperty(OvertimeAmountWrittenOffProperty, value); }
        }
        public static readonly PropertyInfo<string> DescriptionProperty = RegisterProperty<string>(c => c.Description);
        /// <summary>
        /// Written as the Des attribute on insert and update.
        /// </summary>
        public string Description
        {
            get { return GetProperty(DescriptionProperty); }
            set { SetProperty(DescriptionProperty, value); }
        }

        //Add your validation rules here
        protected override void AddBusinessRules()
        {
            // The base rules are registered first, so this class's rules are added on top of them.
            base.AddBusinessRules();

            // Message codes are gathered into a list that can be sent through the data portal, so
            // the loader can fetch the matching text in one call.
            var ruleMessages = new MobileList<string>();
            ruleMessages.Add("99999");  // proj/task
	        ruleMessages.Add("99998");	// not valid in o/t
            // The loader returns page content and metadata. Both are passed on, and AddRules
            // builds its rule from the page content.
            var ruleContext = BusinessRulesLoaderCommand.Execute(ruleMessages);
            AddRules(ruleContext.PageContent, ruleContext.MetaData);
        } //end of 'Add business rules'

        /// <summary>
        /// The TimeID rule is registered only when page content was returned. If it is null, this
        /// method adds no rule.
        /// </summary>
        private void AddRules(Albezo.CommonServices.BO.Globalization.PageContentNameValueList pc, Albezo.CommonServices.MetaDataV2.MetaDataEntityList metaData)
        {
            if (pc != null)
            {
                // Uses the page-content text under the X-TimeID key as the field label, the code
                // "60055" as the message, and the Error level.
                BusinessRules.AddRule(new GuidRequiredRule(TimeIDProperty, pc.GetPageContentValue("X-TimeID"), "60055", (int)CPBusinessRuleLevel.Error));
            }
        }

        #endregion

        #region Factory Methods

        public InvoicedTimeEntity()
        {
            // Turns off CSLA's IEditableObject handling, so data-binding calls to begin or cancel
            // an edit do not snapshot or undo this object.
            DisableIEditableObject = true;
        }

        /// <summary>
        /// Called by the parent once per row, while the reader sits on that row.
        /// DataPortal.FetchChild creates the instance and routes the reader to Child_Fetch.
        /// </summary>
        internal static InvoicedTimeEntity GetItem(CPSafeDataReader reader)
        {
            return DataPortal.FetchChild<InvoicedTimeEntity>(reader);
        }

        protected void InitializeLists()
        {
        }
        /// <summary>
        /// Identity fields are set up before any value is loaded, and the key is assigned before
        /// CheckRules. Because TimeID is still empty at that point, the required rule is broken
        /// straight away.
        /// </summary>
        protected void Child_Create(SingleCriteria<InvoicedTimeEntity, InvoiceEntity> criteria)
        {
            //set breeze field types
            this.InitializeIdentityFields();

            InitializeLists();

            // LoadProperty is used because InvoicedTimeID has no setter. It also avoids marking
            // the object dirty or running rules at this step.
            LoadProperty(InvoicedTimeIDProperty, Guid.NewGuid());

            BusinessRules.CheckRules();
        }
        /// <summary>
        /// Same order as Child_Create, with the rules checked only after Fetch so they see the
        /// loaded values rather than defaults.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            //set breeze field types
            this.InitializeIdentityFields();

            InitializeLists();

            Fetch(reader);

            BusinessRules.CheckRules();
        }
        /// <summary>
        /// Copies one reader row into the properties using LoadProperty, so loading fires no rules
        /// and does not mark the object dirty. Several column names differ from the property names,
        /// for example BillingRate for Rate and WriteOffHours for AmountWrittenOff.
        /// </summary>
        protected void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(InvoicedTimeIDProperty, reader.GetGuid("InvoicedTimeId"));
            LoadProperty(ProjectIdProperty, reader.GetIdentityField("ProjectId", "ProjectName"));
            LoadProperty(TaskIDProperty, reader.GetIdentityField("TaskId", "TaskName"));
            LoadProperty(GlobalWorkgroupIdProperty, reader.GetGuid("GlobalWorkgroupId"));
            LoadProperty(WorkgroupIdProperty, reader.GetGuid("WorkgroupId"));
            LoadProperty(ResourceIdProperty, reader.GetIdentityField("ResourceId", "ResourceName"));
            LoadProperty(WorkLocationGroupIdProperty, reader.GetIdentityField("WorkLocationGroupId", "WorkLocationGroupName"));
            LoadProperty(WorkLocationIdProperty, reader.GetIdentityField("WorkLocationId", "WorkLocationName"));
            LoadProperty(WorkCodeCategoryIdProperty, reader.GetIdentityField("WorkCodeCategoryId", "WorkCodeCategoryName"));
            LoadProperty(WorkCodeIdProperty, reader.GetIdentityField("WorkCodeId", "WorkCodeName"));
            LoadProperty(TimeIDProperty, reader.GetGuid("TimeId"));
            LoadProperty(FixedFeeTimeProperty, reader.GetBoolean("FixedFee"));
            LoadProperty(FixedFeeIdProperty, reader.GetIdentityField("FixedFeeId", "FixedFeeName"));
            LoadProperty(TaxScheduleIdProperty, reader.GetIdentityField("TaxScheduleId", "TaxScheduleName"));
            LoadProperty(RegularHoursProperty, reader.GetDecimal("RegularHours"));
            LoadProperty(OvertimeHoursProperty, reader.GetDecimal("OverTimeHours"));
            LoadProperty(RegularDaysProperty, reader.GetDecimal("RegularDays"));
            LoadProperty(OvertimeDaysProperty, reader.GetDecimal("OverTimeDays"));
            LoadProperty(InvoicedTimeDateProperty, reader.GetSmartDate("TimeDate"));
            LoadProperty(WOTimeIDProperty, reader.GetGuid("WriteOffTimeId"));
            LoadProperty(WriteOffDescriptionProperty, reader.GetString("WriteOffDescription"));
            LoadProperty(AmountWrittenOffProperty, reader.GetDecimal("WriteOffHours"));
            LoadProperty(OvertimeAmountWrittenOffProperty, reader.GetDecimal("OverTimeWriteOffHours"));
            LoadProperty(ReasonIDProperty, reader.GetIdentityField("WriteOffReasonId", "WriteOffReasonDescription"));
            LoadProperty(ConversionToDayProperty, reader.GetDecimal("ConversionToDay"));
            LoadProperty(TimeTotalGroupedProperty, reader.GetDecimal("TimeTotalGrouped"));
            LoadProperty(WOTimeTotalGroupedProperty, reader.GetDecimal("WOTimeTotalGrouped"));
            LoadProperty(DailyFractionProperty, reader.GetDecimal("DailyRateFraction"));
            LoadProperty(DailyFractionNoWOProperty, reader.GetDecimal("DailyRateFractionNoWO"));
            LoadProperty(RateProperty, reader.GetDecimal("BillingRate"));
            LoadProperty(AppliedRateProperty, reader.GetDecimal("AppliedRate"));
            LoadProperty(CostRateProperty, reader.GetDecimal("CostRate"));
            LoadProperty(AppliedCostRateProperty, reader.GetDecimal("AppliedCostRate"));
            LoadProperty(DescriptionProperty, reader.GetString("Description"));
            // When there is a rate found and it is not a fixed fee and the billing rate is 0, then there must be an overide to O, which was set to -1.
            if (reader.GetDecimal("RateFound") < 0 ||
               (reader.GetDecimal("RateFound") > 0 && reader.GetDecimal("BillingRate") == 0 && !reader.GetBoolean("FixedFee")))
            {
                // Examples: a RateFound column of -2 gives -1; a column of 5 with BillingRate 0
                // and FixedFee false gives -1; the same with FixedFee true gives 1.
                LoadProperty(RateFoundProperty, -1);
            }
            else
            {
                // Covers every other case, including a RateFound column of 0, or a positive value
                // paired with a non-zero billing rate.
                LoadProperty(RateFoundProperty, 1);
            }
            LoadProperty(TaxSchedulePercentageProperty, reader.GetDecimal("TaxSchedulePercentage"));
            // Read as an Int32, so the column must hold a value that GetInt32 can return.
            LoadProperty(TaxSchEffDateProperty, reader.GetInt32("TaxSchEffDate"));
            LoadProperty(TaxScheduleEffDateProperty, reader.GetSmartDate("TaxSchEffectiveDate"));
            LoadProperty(TaxAmountProperty, reader.GetDecimal("TaxScheduleAmount"));
            LoadProperty(SplitBillingProperty, reader.GetDecimal("SplitBilling"));
            // Read with GetNullableDecimal, so a database null can be kept as null instead of
            // becoming 0.
            LoadProperty(SplitBillingOverrideProperty, reader.GetNullableDecimal("SplitBillingOverride"));
        }

        /// <summary>
        /// SerializeItem picks the DBAction from IsNew and IsDeleted, not from which of these three
        /// methods was called. The element it returns becomes the group node for child objects.
        /// </summary>
        protected void Child_Insert(XElement xmlDoc, XElement groupNode)
        {
            //save the content
            groupNode = SerializeItem(xmlDoc, groupNode);

            //save the childern
            FieldManager.UpdateChildren(xmlDoc, groupNode);
        }
        /// <summary>
        /// The body is the same as Child_Insert; IsNew being false is what makes SerializeItem
        /// write Update.
        /// </summary>
        protected void Child_Update(XElement xmlDoc, XElement groupNode)
        {
            //save the content
            groupNode = SerializeItem(xmlDoc, groupNode);

            //save the childern
            FieldManager.UpdateChildren(xmlDoc, groupNode);
        }
        /// <summary>
        /// The body is the same again; here IsDeleted makes SerializeItem write Delete with only
        /// keys and split billing.
        /// </summary>
        protected void Child_DeleteSelf(XElement xmlDoc, XElement groupNode)
        {
            //save the content
            groupNode = SerializeItem(xmlDoc, groupNode);

            //save the childern
            FieldManager.UpdateChildren(xmlDoc, groupNode);
        }
        /// <summary>
        /// Builds one InvoicedTimeEntity element for batch saving. Decimals are formatted with the
        /// invariant culture, so 12.5 is always written as "12.5" and never as "12,5", whatever the
        /// server culture.
        /// </summary>
        private XElement SerializeItem(XElement xmlDoc, XElement groupNode)
        {
            XElement itemNode;

            //Cut the content
            if (!IsDeleted)
            {
                // Insert or Update depends only on IsNew. This branch writes the applied rates,
                // daily fraction, tax and write-off values.
                itemNode = new XElement("InvoicedTimeEntity",
                        new XAttribute("DBAction", IsNew ? "Insert" : "Update"),
                        new XAttribute("ITId", ReadProperty(InvoicedTimeIDProperty)),
                        new XAttribute("TId", ReadProperty(TimeIDProperty)),
                        new XAttribute("SB", ReadProperty(SplitBillingProperty).ToString(System.Globalization.NumberFormatInfo.InvariantInfo)),
                        new XAttribute("Des", ReadProperty(DescriptionProperty)),
                        new XAttribute("Rate", ReadProperty(AppliedRateProperty).ToString(System.Globalization.NumberFormatInfo.InvariantInfo)),
                        new XAttribute("CRate", ReadProperty(AppliedCostRateProperty).ToString(System.Globalization.NumberFormatInfo.InvariantInfo)),
                        new XAttribute("DF", ReadProperty(DailyFractionProperty).ToString(System.Globalization.NumberFormatInfo.InvariantInfo)),
                        new XAttribute("TA", ReadProperty(TaxAmountProperty).ToString(System.Globalization.NumberFormatInfo.InvariantInfo)),
                        new XAttribute("TSId", ReadProperty(TaxScheduleIdProperty).DBValue),
                        new XAttribute("WOId", ReadProperty(WOTimeIDProperty)),
                        new XAttribute("WORH", ReadProperty(AmountWrittenOffProperty).ToString(System.Globalization.NumberFormatInfo.InvariantInfo)),
                        new XAttribute("WOOTH", ReadProperty(OvertimeAmountWrittenOffProperty).ToString(System.Globalization.NumberFormatInfo.InvariantInfo)),
                        new XAttribute("WOD", ReadProperty(WriteOffDescriptionProperty)),
                        new XAttribute("WORId", ReadProperty(ReasonIDProperty).DBValue));
            }
            else
            {
                    // A deleted entry needs only its identifying keys, the write-off key and the
                    // split-billing value.
                    itemNode = new XElement("InvoicedTimeEntity",
                        new XAttribute("DBAction", "Delete"),
                        new XAttribute("ITId", ReadProperty(InvoicedTimeIDProperty)),
                        new XAttribute("TId", ReadProperty(TimeIDProperty)),
                        new XAttribute("WOId", ReadProperty(WOTimeIDProperty)),
                        new XAttribute("SB", ReadProperty(SplitBillingProperty).ToString(System.Globalization.NumberFormatInfo.InvariantInfo)));
            }

            //Load to doc
            if (groupNode != null)
                groupNode.Add(itemNode);
            else
                xmlDoc.Add(itemNode);
            // The element has already been appended, to groupNode when one was given or else
            // directly under xmlDoc. It is returned so that child objects can nest beneath it.
            return itemNode;
        }

        #endregion
    }
}
