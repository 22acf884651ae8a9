#region Usings

using System;
using System.Transactions;
using System.Xml.Linq;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.Extensions;
using Csla;
using Csla.Core;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.MetaDataV2;

using System.Data;

#endregion

namespace Albezo.BusinessServices.Invoice
{
    /// <summary>
    /// This class represents a single InvoicedRequestTime record from the Time table.
    /// </summary>
    [Serializable]
    public class InvoicedRequestTimeEntity : CPBusinessBase<InvoicedRequestTimeEntity>
    {
        #region Properties

        #region Registered Properties

        #region RequestId

        /// <summary>
        /// Static field holding the property information for the RequestId property.
        /// </summary>
        public static readonly PropertyInfo<Guid> RequestIdProperty = RegisterProperty<Guid>(p => p.RequestId);

        /// <summary>
        /// Gets or sets the RequestId value.
        /// </summary>
        public Guid RequestId
        {
            get { return GetProperty<Guid>(RequestIdProperty); }
            set { SetProperty(RequestIdProperty, value); }
        }

        #endregion

        #region RequestNum

        /// <summary>
        /// Static field holding the property information for the RequestNum property.
        /// </summary>
        public static readonly PropertyInfo<string> RequestNumProperty = RegisterProperty<string>(c => c.RequestNum);

        /// <summary>
        /// Gets or sets the RequestNum value.
        /// </summary>
        public string RequestNum
        {
            get { return GetProperty<string>(RequestNumProperty); }
            set { SetProperty(RequestNumProperty, value); }
        }

        #endregion

        #region RequestTimeId

        /// <summary>
        /// Static field holding the property information for the RequestTimeId property.
        /// </summary>
        public static readonly PropertyInfo<Guid> RequestTimeIdProperty = RegisterProperty<Guid>(p => p.RequestTimeId);

        /// <summary>
        /// Gets or sets the RequestTimeId value.
        /// </summary>
        public Guid RequestTimeId
        {
            get { return GetProperty<Guid>(RequestTimeIdProperty); }
            set { SetProperty(RequestTimeIdProperty, value); }
        }

        #endregion

        #region InvoicedRequestTimeId

        /// <summary>
        /// Static field holding the property information for the InvoicedRequestTimeId property.
        /// </summary>
        public static readonly PropertyInfo<Guid> InvoicedRequestTimeIdProperty = RegisterProperty<Guid>(p => p.InvoicedRequestTimeId);

        /// <summary>
        /// Gets the InvoicedRequestTimeId value.
        /// </summary>
        public Guid InvoicedRequestTimeId
        {
            get { return GetProperty<Guid>(InvoicedRequestTimeIdProperty); }
        }

        #endregion

        #region ResourceId

        /// <summary>
        /// Static field holding the property information for the ResourceId property.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> ResourceIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.ResourceId);

        /// <summary>
        /// Gets or sets the ResourceId value.
        /// </summary>
        public IdentityField<Guid> ResourceId
        {
            get { return GetProperty<IdentityField<Guid>>(ResourceIdProperty); }
            set { SetProperty(ResourceIdProperty, value); }
        }

        #endregion

        #region FixedFeeTime

        /// <summary>
        /// Static field holding the property information for the FixedFeeTime property.
        /// </summary>
        public static readonly PropertyInfo<bool> FixedFeeTimeProperty = RegisterProperty<bool>(p => p.FixedFeeTime);

        /// <summary>
        /// Gets or sets the FixedFeeTime value.
        /// </summary>
        public bool FixedFeeTime
        {
            get { return GetProperty<bool>(FixedFeeTimeProperty); }
            set { SetProperty(FixedFeeTimeProperty, value); }
        }

        #endregion

        #region FixedFeeId

        /// <summary>
        /// Static field holding the property information for the FixedFeeId property.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> FixedFeeIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.FixedFeeId);

        /// <summary>
        /// Gets the FixedFeeId value.
        /// </summary>
        public IdentityField<Guid> FixedFeeId
        {
            get { return GetProperty<IdentityField<Guid>>(FixedFeeIdProperty); }
        }

        #endregion

        #region InvoicedTimeDate

        /// <summary>
        /// Static field holding the property information for the InvoicedTimeDate property.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> InvoicedTimeDateProperty = RegisterProperty<SmartDate>(p => p.InvoicedTimeDate);

        /// <summary>
        /// Gets or sets the InvoicedTimeDate value.
        /// </summary>
        public SmartDate InvoicedTimeDate
        {
            get { return GetProperty<SmartDate>(InvoicedTimeDateProperty); }
            set { SetProperty(InvoicedTimeDateProperty, value); }
        }

        #endregion

        #region Rate

        /// <summary>
        /// Static field holding the property information for the Rate property.
        /// </summary>
        public static readonly PropertyInfo<decimal> RateProperty = RegisterProperty<decimal>(p => p.Rate);

        /// <summary>
        /// Gets or sets the Rate value.
        /// </summary>
        public decimal Rate
        {
            get { return GetProperty<decimal>(RateProperty); }
            set { SetProperty(RateProperty, value); }
        }

        #endregion

        #region AppliedRate

        /// <summary>
        /// Static field holding the property information for the AppliedRate property.
        /// </summary>
        public static readonly PropertyInfo<decimal> AppliedRateProperty = RegisterProperty<decimal>(p => p.AppliedRate);

        /// <summary>
        /// Gets or sets the AppliedRate value.
        /// </summary>
        public decimal AppliedRate
        {
            get { return GetProperty<decimal>(AppliedRateProperty); }
            set { SetProperty(AppliedRateProperty, value); }
        }

        #endregion

        #region CostRate

        /// <summary>
        /// Static field holding the property information for the CostRate property.
        /// </summary>
        public static readonly PropertyInfo<decimal> CostRateProperty = RegisterProperty<decimal>(p => p.CostRate);

        /// <summary>
        /// Gets or sets the CostRate value.
        /// </summary>
        public decimal CostRate
        {
            get { return GetProperty<decimal>(CostRateProperty); }
            set { SetProperty(CostRateProperty, value); }
        }

        #endregion

        #region AppliedCostRate

        /// <summary>
        /// Static field holding the property information for the AppliedCostRate property.
        /// </summary>
        public static readonly PropertyInfo<decimal> AppliedCostRateProperty = RegisterProperty<decimal>(p => p.AppliedCostRate);

        /// <summary>
        /// Gets or sets the AppliedCostRate value.
        /// </summary>
        public decimal AppliedCostRate
        {
            get { return GetProperty<decimal>(AppliedCostRateProperty); }
            set { SetProperty(AppliedCostRateProperty, value); }
        }

        #endregion

        #region RateFound

        /// <summary>
        /// Static field holding the property information for the RateFound property.
        /// </summary>
        public static readonly PropertyInfo<decimal> RateFoundProperty = RegisterProperty<decimal>(c => c.RateFound);

        /// <summary>
        /// Gets the RateFound value.
        /// </summary>
        public decimal RateFound
        {
            get { return GetProperty<decimal>(RateFoundProperty); }
        }

        #endregion

        #region RegularHours

        /// <summary>
        /// Static field holding the property information for the RegularHours property.
        /// </summary>
        public static readonly PropertyInfo<decimal> RegularHoursProperty = RegisterProperty<decimal>(p => p.RegularHours);

        /// <summary>
        /// Gets or sets the RegularHours value.
        /// </summary>
        public decimal RegularHours
        {
            get { return GetProperty<decimal>(RegularHoursProperty); }
            set { SetProperty(RegularHoursProperty, value); }
        }

        #endregion

        #region OvertimeHours

        /// <summary>
        /// Static field holding the property information for the OvertimeHours property.
        /// </summary>
        public static readonly PropertyInfo<decimal> OvertimeHoursProperty = RegisterProperty<decimal>(p => p.OvertimeHours);

        /// <summary>
        /// Gets or sets the OvertimeHours value.
        /// </summary>
        public decimal OvertimeHours
        {
            get { return GetProperty<decimal>(OvertimeHoursProperty); }
            set { SetProperty(OvertimeHoursProperty, value); }
        }

        #endregion

        #region RegularDays

        /// <summary>
        /// Static field holding the property information for the RegularDays property.
        /// </summary>
        public static readonly PropertyInfo<decimal> RegularDaysProperty = RegisterProperty<decimal>(p => p.RegularDays);

        /// <summary>
        /// Gets or sets the RegularDays value.
        /// </summary>
        public decimal RegularDays
        {
            get { return GetProperty<decimal>(RegularDaysProperty); }
            set { SetProperty(RegularDaysProperty, value); }
        }

        #endregion

        #region OvertimeDays

        /// <summary>
        /// Static field holding the property information for the OvertimeDays property.
        /// </summary>
        public static readonly PropertyInfo<decimal> OvertimeDaysProperty = RegisterProperty<decimal>(p => p.OvertimeDays);

        /// <summary>
        /// Gets or sets the OvertimeDays value.
        /// </summary>
        public decimal OvertimeDays
        {
            get { return GetProperty<decimal>(OvertimeDaysProperty); }
            set { SetProperty(OvertimeDaysProperty, value); }
        }

        #endregion

        #region ConversionToDay

        /// <summary>
        /// Static field holding the property information for the ConversionToDay property.
        /// </summary>
        public static readonly PropertyInfo<decimal> ConversionToDayProperty = RegisterProperty<decimal>(p => p.ConversionToDay);

        /// <summary>
        /// Gets or sets the ConversionToDay value.
        /// </summary>
        public decimal ConversionToDay
        {
            get { return GetProperty<decimal>(ConversionToDayProperty); }
            set { SetProperty(ConversionToDayProperty, value); }
        }

        #endregion

        #region WorkLocationGroupId

        /// <summary>
        /// Static field holding the property information for the WorkLocationGroupId property.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> WorkLocationGroupIdProperty = RegisterProperty<IdentityField<Guid>>(c => c.WorkLocationGroupId);

        /// <summary>
        /// Gets or sets the WorkLocationGroupId value.
        /// </summary>
        public IdentityField<Guid> WorkLocationGroupId
        {
            get { return GetProperty<IdentityField<Guid>>(WorkLocationGroupIdProperty); }
            set { SetProperty(WorkLocationGroupIdProperty, value); }
        }

        #endregion

        #region WorkLocationId

        /// <summary>
        /// Static field holding the property information for the WorkLocationId property.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> WorkLocationIdProperty = RegisterProperty<IdentityField<Guid>>(c => c.WorkLocationId);

        /// <summary>
        /// Gets or sets the WorkLocationId value.
        /// </summary>
        public IdentityField<Guid> WorkLocationId
        {
            get { return GetProperty<IdentityField<Guid>>(WorkLocationIdProperty); }
            set { SetProperty(WorkLocationIdProperty, value); }
        }

        #endregion

        #region WorkCodeCategoryId

        /// <summary>
        /// Static field holding the property information for the WorkCodeCategoryId property.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> WorkCodeCategoryIdProperty = RegisterProperty<IdentityField<Guid>>(c => c.WorkCodeCategoryId);

        /// <summary>
        /// Gets or sets the WorkCodeCategoryId value.
        /// </summary>
        public IdentityField<Guid> WorkCodeCategoryId
        {
            get { return GetProperty<IdentityField<Guid>>(WorkCodeCategoryIdProperty); }
            set { SetProperty(WorkCodeCategoryIdProperty, value); }
        }

        #endregion

        #region WorkCodeId

        /// <summary>
        /// Static field holding the property information for the WorkCodeId property.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> WorkCodeIdProperty = RegisterProperty<IdentityField<Guid>>(c => c.WorkCodeId);

        /// <summary>
        /// Gets or sets the WorkCodeId value.
        /// </summary>
        public IdentityField<Guid> WorkCodeId
        {
            get { return GetProperty<IdentityField<Guid>>(WorkCodeIdProperty); }
            set { SetProperty(WorkCodeIdProperty, value); }
        }

        #endregion

        #region ProjectId

        /// <summary>
        /// Static field holding the property information for the ProjectId property.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> ProjectIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.ProjectId);

        /// <summary>
        /// Gets or sets the ProjectId value.
        /// </summary>
        public IdentityField<Guid> ProjectId
        {
            get { return GetProperty<IdentityField<Guid>>(ProjectIdProperty); }
            set { SetProperty(ProjectIdProperty, value); }
        }

        #endregion

        #region TaxScheduleId

        /// <summary>
        /// Static field holding the property information for the TaxScheduleId property.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> TaxScheduleIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.TaxScheduleId);

        /// <summary>
        /// Gets or sets the TaxScheduleId value.
        /// </summary>
        public IdentityField<Guid> TaxScheduleId
        {
            get { return GetProperty<IdentityField<Guid>>(TaxScheduleIdProperty); }
            set { SetProperty(TaxScheduleIdProperty, value); }
        }

        #endregion

        #region TaxSchedulePercentage

        /// <summary>
        /// Static field holding the property information for the TaxSchedulePercentage property.
        /// </summary>
        public static readonly PropertyInfo<decimal> TaxSchedulePercentageProperty = RegisterProperty<decimal>(c => c.TaxSchedulePercentage);

        /// <summary>
        /// Gets the TaxSchedulePercentage value.
        /// </summary>
        public decimal TaxSchedulePercentage
        {
            get { return GetProperty<decimal>(TaxSchedulePercentageProperty); }
        }

        #endregion

        #region TaxSchEffDate

        /// <summary>
        /// Static field holding the property information for the TaxSchEffDate property.
        /// </summary>
        public static readonly PropertyInfo<int> TaxSchEffDateProperty = RegisterProperty<int>(c => c.TaxSchEffDate);

        /// <summary>
        /// Gets the TaxSchEffDate value.
        /// </summary>
        public int TaxSchEffDate
        {
            get { return GetProperty<int>(TaxSchEffDateProperty); }
        }

        #endregion

        #region TaxAmount

        /// <summary>
        /// Static field holding the property information for the TaxAmount property.
        /// </summary>
        public static readonly PropertyInfo<decimal> TaxAmountProperty = RegisterProperty<decimal>(p => p.TaxAmount);

        /// <summary>
        /// Gets or sets the TaxAmount value.
        /// </summary>
        public decimal TaxAmount
        {
            get { return GetProperty<decimal>(TaxAmountProperty); }
            set { SetProperty(TaxAmountProperty, value); }
        }

        #endregion

        #region WriteOffRequestTimeId

        /// <summary>
        /// Static field holding the property information for the WriteOffRequestTimeId property.
        /// </summary>
        public static readonly PropertyInfo<Guid> WriteOffRequestTimeIdProperty = RegisterProperty<Guid>(c => c.WriteOffRequestTimeId);

        /// <summary>
        /// Gets or sets the WriteOffRequestTimeId value.
        /// </summary>
        public Guid WriteOffRequestTimeId
        {
            get { return GetProperty<Guid>(WriteOffRequestTimeIdProperty); }
            set { SetProperty(WriteOffRequestTimeIdProperty, value); }
        }

        #endregion

        #region AmountWrittenOff

        /// <summary>
        /// Static field holding the property information for the AmountWrittenOff property.
        /// </summary>
        public static readonly PropertyInfo<decimal> AmountWrittenOffProperty = RegisterProperty<decimal>(c => c.AmountWrittenOff);

        /// <summary>
        /// Gets or sets the AmountWrittenOff value.
        /// </summary>
        public decimal AmountWrittenOff
        {
            get { return GetProperty<decimal>(AmountWrittenOffProperty); }
            set { SetProperty(AmountWrittenOffProperty, value); }
        }

        #endregion

        #region OvertimeAmountWrittenOff

        /// <summary>
        /// Static field holding the property information for the OvertimeAmountWrittenOff property.
        /// </summary>
        public static readonly PropertyInfo<decimal> OvertimeAmountWrittenOffProperty = RegisterProperty<decimal>(c => c.OvertimeAmountWrittenOff);

        /// <summary>
        /// Gets or sets the OvertimeAmountWrittenOff value.
        /// </summary>
        public decimal OvertimeAmountWrittenOff
        {
            get { return GetProperty<decimal>(OvertimeAmountWrittenOffProperty); }
            set { SetProperty(OvertimeAmountWrittenOffProperty, value); }
        }

        #endregion

        #region WriteOffDescription

        /// <summary>
        /// Static field holding the property information for the WriteOffDescription property.
        /// </summary>
        public static readonly PropertyInfo<string> WriteOffDescriptionProperty = RegisterProperty<string>(c => c.WriteOffDescription);

        /// <summary>
        /// Gets or sets the WriteOffDescription value.
        /// </summary>
        public string WriteOffDescription
        {
            get { return GetProperty<string>(WriteOffDescriptionProperty); }
            set { SetProperty(WriteOffDescriptionProperty, value); }
        }

        #endregion

        #region ReasonID

        /// <summary>
        /// Static field holding the property information for the ReasonID property.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> ReasonIDProperty = RegisterProperty<IdentityField<Guid>>(c => c.ReasonID);

        /// <summary>
        /// Gets or sets the ReasonID value.
        /// </summary>
        public IdentityField<Guid> ReasonID
        {
            get { return GetProperty<IdentityField<Guid>>(ReasonIDProperty); }
            set { SetProperty(ReasonIDProperty, value); }
        }

        #endregion

        #region DailyFraction

        /// <summary>
        /// Static field holding the property information for the DailyFraction property.
        /// </summary>
        public static readonly PropertyInfo<decimal> DailyFractionProperty = RegisterProperty<decimal>(p => p.DailyFraction);

        /// <summary>
        /// Gets or sets the DailyFraction value.
        /// </summary>
        public decimal DailyFraction
        {
            get { return GetProperty<decimal>(DailyFractionProperty); }
            set { SetProperty(DailyFractionProperty, value); }
        }

        #endregion

        #region DailyFractionNoWO

        /// <summary>
        /// Static field holding the property information for the DailyFractionNoWO property.
        /// </summary>
        public static readonly PropertyInfo<decimal> DailyFractionNoWOProperty = RegisterProperty<decimal>(p => p.DailyFractionNoWO);

        /// <summary>
        /// Gets the DailyFractionNoWO value.
        /// </summary>
        public decimal DailyFractionNoWO
        {
            get { return GetProperty<decimal>(DailyFractionNoWOProperty); }
        }

        #endregion

        #region TimeTotalGrouped

        /// <summary>
        /// Static field holding the property information for the TimeTotalGrouped property.
        /// </summary>
        public static readonly PropertyInfo<decimal> TimeTotalGroupedProperty = RegisterProperty<decimal>(p => p.TimeTotalGrouped);

        /// <summary>
        /// Gets the TimeTotalGrouped value.
        /// </summary>
        public decimal TimeTotalGrouped
        {
            get { return GetProperty<decimal>(TimeTotalGroupedProperty); }
        }

        #endregion

        #region WOTimeTotalGrouped

        /// <summary>
        /// Static field holding the property information for the WOTimeTotalGrouped property.
        /// </summary>
        public static readonly PropertyInfo<decimal> WOTimeTotalGroupedProperty = RegisterProperty<decimal>(p => p.WOTimeTotalGrouped);

        /// <summary>
        /// Gets the WOTimeTotalGrouped value.
        /// </summary>
        public decimal WOTimeTotalGrouped
        {
            get { return GetProperty<decimal>(WOTimeTotalGroupedProperty); }
        }

        #endregion

        #region TaxScheduleEffDate

        /// <summary>
        /// Static field holding the property information for the TaxScheduleEffDate property.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> TaxScheduleEffDateProperty = RegisterProperty<SmartDate>(p => p.TaxScheduleEffDate);

        /// <summary>
        /// Gets or sets the TaxScheduleEffDate value.
        /// </summary>
        public SmartDate TaxScheduleEffDate
        {
            get { return GetProperty<SmartDate>(TaxScheduleEffDateProperty); }
            set { SetProperty(TaxScheduleEffDateProperty, value); }
        }

        #endregion

        #region Description

        /// <summary>
        /// Static field holding the property information for the Description property.
        /// </summary>
        public static readonly PropertyInfo<String> DescriptionProperty = RegisterProperty<String>(c => c.Description);

        /// <summary>
        /// Gets and sets the value of the Description property.
        /// </summary>
        public String Description
        {
            get { return GetProperty<String>(DescriptionProperty); }
            set { SetProperty(DescriptionProperty, value); }
        }

        #endregion

        #endregion

        #endregion

        #region Business Rules

        /// <summary>
        /// Business Rules associated with this entity.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();

            // The two keys name the page content sets the loader command reads; the rules are
            // built from the text and metadata it returns.
            var pageContentKeys = new MobileList<string>();
            pageContentKeys.Add("99999");
            pageContentKeys.Add("99998");

            var businessRulesLoaderCommand = BusinessRulesLoaderCommand.Execute(pageContentKeys, String.Empty);
            AddRules(businessRulesLoaderCommand.PageContent, businessRulesLoaderCommand.MetaData);
        }

        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            // When no page content is returned, neither required-identifier rule is registered, so
            // an empty RequestTimeId or InvoicedRequestTimeId raises no broken rule.
            if (pc != null)
            {
                // Both identifiers are checked with the same message key and severity; the message
                // text for each comes from page content under its own X- key.
                BusinessRules.AddRule(new GuidRequiredRule(RequestTimeIdProperty, pc.GetPageContentValue("X-RequestTimeId"), "60055", -9));
                BusinessRules.AddRule(new GuidRequiredRule(InvoicedRequestTimeIdProperty, pc.GetPageContentValue("X-InvoicedRequestTimeId"), "60055", -9));
            }
        }

        #endregion

        #region System Methods

        /// <summary>
        /// Initializes a new instance of the <see cref="InvoicedRequestTimeEntity"/> class.
        /// </summary>
        public InvoicedRequestTimeEntity()
        {
            // IEditableObject support is turned off, so binding-driven begin and cancel edits do
            // not snapshot or undo this child's state.
            DisableIEditableObject = true;
        }

        /// <summary>
        /// Factory method. Fetches an <see cref="InvoicedRequestTimeEntity"/> child object from the reader.
        /// </summary>
        /// <param name="reader">The data reader positioned on the record.</param>
        internal static InvoicedRequestTimeEntity GetItem(CPSafeDataReader reader)
        {
            // The reader must already be positioned on the row; Child_Fetch reads every column
            // from it by name.
            return DataPortal.FetchChild<InvoicedRequestTimeEntity>(reader);
        }

        /// <summary>
        /// This entity has no child lists.
        /// </summary>
        protected void InitializeLists()
        {

        }

        /// <summary>
        /// Called when a new <see cref="InvoicedRequestTimeEntity"/> object is being created.
        /// </summary>
        protected void Child_Create(SingleCriteria<InvoicedRequestTimeEntity, InvoiceEntity> criteria)
        {
            InitializeIdentityFields();
            InitializeLists();
            
            // A new entry gets its own fresh identifier here, so the required rule on
            // InvoicedRequestTimeId passes right after creation. RequestTimeId is not set, so that
            // rule may still be broken until a caller assigns it.
            LoadProperty(InvoicedRequestTimeIdProperty, Guid.NewGuid());

            // Rules run after every property is loaded, so the first broken-rule state reflects
            // the finished object.
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Called when an existing <see cref="InvoicedRequestTimeEntity"/> object is being fetched based on the reader.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader)
        {
            InitializeIdentityFields();
            InitializeLists();
            // Identity fields must be initialised before Fetch, because Fetch overwrites several
            // of them with values read from the row.
            Fetch(reader);

            // Rules are checked after loading because LoadProperty does not run them.
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Loads the <see cref="InvoicedRequestTimeEntity"/> object from the <see cref="CPSafeDataReader"/> object.
        /// </summary>
        protected void Fetch(CPSafeDataReader reader)
        {
            LoadProperty(RequestIdProperty, reader.GetGuid("RequestId"));
            LoadProperty(RequestNumProperty, reader.GetString("RequestNum"));
            LoadProperty(RequestTimeIdProperty, reader.GetGuid("RequestTimeId"));
            LoadProperty(InvoicedRequestTimeIdProperty, reader.GetGuid("InvoicedRequestTimeId"));
            LoadProperty(ResourceIdProperty, reader.GetIdentityField("ResourceId", "ResourceName"));
            LoadProperty(ProjectIdProperty, reader.GetIdentityField("ProjectId", "ProjectName"));
            LoadProperty(FixedFeeTimeProperty, reader.GetBoolean("FixedFeeTime"));
            LoadProperty(FixedFeeIdProperty, reader.GetIdentityField("FixedFeeId", "FixedFeeName"));
            // The invoiced date is taken from the StartTime column of the row.
            LoadProperty(InvoicedTimeDateProperty, reader.GetSmartDate("StartTime"));
            LoadProperty(RateProperty, reader.GetDecimal("BillingRate"));
            LoadProperty(AppliedRateProperty, reader.GetDecimal("AppliedRate"));
            LoadProperty(CostRateProperty, reader.GetDecimal("CostRate"));
            LoadProperty(AppliedCostRateProperty, reader.GetDecimal("AppliedCostRate"));
            // RateFound becomes -1 when the stored value is negative, or when it is positive but
            // the billing rate is zero on time that is not fixed fee; every other case, including
            // a stored zero, becomes 1. Because && binds tighter than ||, a negative stored value
            // gives -1 no matter what the billing rate or fixed fee flag hold. For example, stored
            // 1 with BillingRate 0 and FixedFeeTime false gives -1, while stored 1 with
            // BillingRate 0 and FixedFeeTime true gives 1.
            if (reader.GetDecimal("RateFound") < 0 || reader.GetDecimal("RateFound") > 0 && reader.GetDecimal("BillingRate") == 0 &&   !reader.GetBoolean("FixedFeeTime"))
            {
                LoadProperty(RateFoundProperty, -1m);
            }
            else
            {
                LoadProperty(RateFoundProperty, 1m);
            }

            LoadProperty(RegularHoursProperty, reader.GetDecimal("RegularHours"));
            LoadProperty(OvertimeHoursProperty, reader.GetDecimal("OvertimeHours"));
            LoadProperty(RegularDaysProperty, reader.GetDecimal("RegularDays"));
            // The column name is spelled "OverTimeDays" here, unlike "OvertimeHours" above; the
            // reader is looked up by these exact names.
            LoadProperty(OvertimeDaysProperty, reader.GetDecimal("OverTimeDays"));
            LoadProperty(ConversionToDayProperty, reader.GetDecimal("ConversionToDay"));
            LoadProperty(WorkLocationGroupIdProperty, reader.GetIdentityField("WorkLocationGroupId", "WorkLocationGroupName"));
            LoadProperty(WorkLocationIdProperty, reader.GetIdentityField("WorkLocationId", "WorkLocationName"));
            LoadProperty(WorkCodeCategoryIdProperty, reader.GetIdentityField("WorkCodeCategoryId", "WorkCodeCategoryName"));
            LoadProperty(WorkCodeIdProperty, reader.GetIdentityField("WorkCodeId", "WorkCodeName"));
            LoadProperty(TaxScheduleIdProperty, reader.GetIdentityField("TaxScheduleId", "TaxScheduleName"));
            LoadProperty(TaxSchedulePercentageProperty, reader.GetDecimal("TaxSchedulePercentage"));
            LoadProperty(TaxSchEffDateProperty, reader.GetInt32("TaxSchEffDate"));
            LoadProperty(TaxAmountProperty, reader.GetDecimal("TaxScheduleAmount"));
            LoadProperty(WriteOffRequestTimeIdProperty, reader.GetGuid("WriteOffRequestTimeId"));
            // The hour columns WriteOffHours and OverTimeWriteOffHours are loaded into the
            // properties named as amounts written off.
            LoadProperty(AmountWrittenOffProperty, reader.GetDecimal("WriteOffHours"));
            LoadProperty(OvertimeAmountWrittenOffProperty, reader.GetDecimal("OverTimeWriteOffHours"));
            LoadProperty(WriteOffDescriptionProperty, reader.GetString("WriteOffDescription"));
            LoadProperty(ReasonIDProperty, reader.GetIdentityField("WriteOffReasonId", "WriteOffReasonDescription"));
            LoadProperty(DailyFractionProperty, reader.GetDecimal("DailyRateFraction"));
            LoadProperty(DailyFractionNoWOProperty, reader.GetDecimal("DailyRateFractionNoWO"));
            LoadProperty(TimeTotalGroupedProperty, reader.GetDecimal("TimeTotalGrouped"));
            LoadProperty(WOTimeTotalGroupedProperty, reader.GetDecimal("WOTimeTotalGrouped"));
            // TaxScheduleEffDate comes from TaxSchEffectiveDate as a SmartDate, while
            // TaxSchEffDate above is the separate integer column TaxSchEffDate.
            LoadProperty(TaxScheduleEffDateProperty, reader.GetSmartDate("TaxSchEffectiveDate"));
            LoadProperty(DescriptionProperty, reader.GetString("Description"));
        }

        /// <summary>
        /// Called when a new <see cref="InvoicedRequestTimeEntity"/> object is being inserted.
        /// </summary>
        protected void Child_Insert(XElement xmlDoc, XElement groupNode)
        {
            // The element this entry produces becomes the group node passed on to the child
            // update, so any children nest under this entry.
            groupNode = SerializeItem(xmlDoc, groupNode);
            FieldManager.UpdateChildren(xmlDoc, groupNode);
        }


        /// <summary>
        /// Called when an existing <see cref="InvoicedRequestTimeEntity"/> object is being updated.
        /// </summary>
        protected void Child_Update(XElement xmlDoc, XElement groupNode)
        {
            groupNode = SerializeItem(xmlDoc, groupNode);
            FieldManager.UpdateChildren(xmlDoc, groupNode);
        }

        /// <summary>
        /// Called when an existing <see cref="InvoicedRequestTimeEntity"/> object is being deleted.
        /// </summary>
        protected void Child_DeleteSelf(XElement xmlDoc, XElement groupNode)
        {
            groupNode = SerializeItem(xmlDoc, groupNode);
            FieldManager.UpdateChildren(xmlDoc, groupNode);
        }

        /// <summary>
        /// Builds one InvoicedRequestTimeEntity element, adds it under groupNode when one is given
        /// and otherwise directly under xmlDoc, and returns it so the caller can use it as the
        /// parent node for any children. The DBAction attribute tells the saving side whether to
        /// insert, update or delete the row.
        /// </summary>
        private XElement SerializeItem(XElement xmlDoc, XElement groupNode)
        {
            XElement entity;

            // Deletion is decided first, so an object that is both new and deleted is still
            // written as "Delete" rather than "Insert".
            if (!IsDeleted)
            {
                // Identity fields are written through DBValue rather than as the field object, so
                // the attribute carries the value meant for the database. Rate and CRate take the
                // applied rates, not Rate and CostRate, and DF takes DailyFraction, not
                // DailyFractionNoWO.
                entity =
                    new XElement("InvoicedRequestTimeEntity",
                                 new XAttribute("DBAction", IsNew ? "Insert" : "Update"),
                                 new XAttribute("ITId", ReadProperty(InvoicedRequestTimeIdProperty)),
                                 new XAttribute("TId", ReadProperty(RequestTimeIdProperty)),
                                 new XAttribute("PrjId", ReadProperty(ProjectIdProperty).DBValue),
                                 new XAttribute("Des", ReadProperty(DescriptionProperty)),
                                 new XAttribute("Date", System.Xml.XmlConvert.ToString(ReadProperty(InvoicedTimeDateProperty).Date, System.Xml.XmlDateTimeSerializationMode.RoundtripKind)),
                                 new XAttribute("Rate",ReadProperty(AppliedRateProperty)),
                                 new XAttribute("CRate", ReadProperty(AppliedCostRateProperty)),
                                 new XAttribute("DF", ReadProperty(DailyFractionProperty)),
                                 new XAttribute("TA", ReadProperty(TaxAmountProperty)),
                                 new XAttribute("TSId", ReadProperty(TaxScheduleIdProperty).DBValue),
                                 new XAttribute("WOId", ReadProperty(WriteOffRequestTimeIdProperty)),
                                 new XAttribute("WORH", ReadProperty(AmountWrittenOffProperty)),
                                 new XAttribute("WOOTH", ReadProperty(OvertimeAmountWrittenOffProperty)),
                                 new XAttribute("WOD", ReadProperty(WriteOffDescriptionProperty)),
                                 new XAttribute("WORId", ReadProperty(ReasonIDProperty).DBValue));
            }
            else
            {
                // A delete carries only the keys: the invoiced time id, the time id and the
                // write-off id. No amounts, dates or descriptions are sent.
                entity =
                    new XElement("InvoicedRequestTimeEntity",
                                 new XAttribute("DBAction", "Delete"),
                                 new XAttribute("ITId", ReadProperty(InvoicedRequestTimeIdProperty)),
                                 new XAttribute("TId", ReadProperty(RequestTimeIdProperty)),
                                 new XAttribute("WOId", ReadProperty(WriteOffRequestTimeIdProperty)));
            }

            // With a null groupNode the element is attached at the document root instead of being
            // lost.
            if (groupNode != null)
            {
                groupNode.Add(entity);
            }
            else
            {
                xmlDoc.Add(entity);
            }

            return entity;
        }

        #endregion
    }
}
