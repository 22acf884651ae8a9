/*
 * Abstract CSLA business object for one time entry, built on managed properties registered through
 * the self-referencing generic T. The properties cover hours and days, adjustments, approval
 * state, work location and work code. SetupPropertyTracking snapshots selected values into
 * OriginalValues under fixed string keys. GenerateTrace compares the live properties against that
 * snapshot and builds a text change log from localized labels. CreateTraceHistoryRecordForInsert
 * and CreateTraceHistoryRecordForUpdate each replace Audit with a new list and put one trace item
 * in it. For an update trace, SetupPropertyTracking must have run first, and both trace paths need
 * a non-null BookedByID.
 */
using Albezo.BusinessServices.Shared;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.Shared;
using Csla;
using Csla.Core;
using System;
using System.Text;

namespace Albezo.BusinessServices.Timesheet
{
    /// <summary>
    /// The constraint T : BaseTimeEntity&lt;T&gt; lets each RegisterProperty lambda below bind to
    /// the concrete subtype. The CSLA registration then records the property under the name taken
    /// from the lambda's member expression.
    /// </summary>
    [Serializable]
    public abstract class BaseTimeEntity<T> : CPBusinessBase<T>, IWorkLocCode, IChangeTracking, IPropertyTracking, IMetadata
       where T : BaseTimeEntity<T>
    {
        #region Business Methods

        #region Metadata
        /// <summary>
        /// Read-only to callers: there is no setter, so the value has to be loaded by other means.
        /// GenerateTrace prints CreatedOn.Date in the insert trace.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
        public SmartDate CreatedOn
        {
            get { return GetProperty(CreatedOnProperty); }
        }

        /// <summary>
        /// Read-only like CreatedOn; nothing in this class writes it through a public setter.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
        public SmartDate UpdatedOn
        {
            get { return GetProperty(UpdatedOnProperty); }
        }

        /// <summary>
        /// Unlike CreatedOn, the creator and updater ids have public setters, so callers can assign
        /// them directly.
        /// </summary>
        public static readonly PropertyInfo<Guid?> CreatedByProperty = RegisterProperty<Guid?>(p => p.CreatedBy);
        public Guid? CreatedBy
        {
            get { return GetProperty(CreatedByProperty); }
            set { SetProperty(CreatedByProperty, value); }
        }

        public static readonly PropertyInfo<Guid?> UpdatedByProperty = RegisterProperty<Guid?>(p => p.UpdatedBy);
        public Guid? UpdatedBy
        {
            get { return GetProperty(UpdatedByProperty); }
            set { SetProperty(UpdatedByProperty, value); }
        }

        public static readonly PropertyInfo<string> AdjustedApprovalStatusProperty = RegisterProperty<string>(p => p.AdjustedApprovalStatus);
        public string AdjustedApprovalStatus
        {
            get { return GetProperty(AdjustedApprovalStatusProperty); }
            set { SetProperty(AdjustedApprovalStatusProperty, value); }
        }

        public static readonly PropertyInfo<string> AdjustedRejectReasonProperty = RegisterProperty<string>(p => p.AdjustedRejectReason);
        public string AdjustedRejectReason
        {
            get { return GetProperty(AdjustedRejectReasonProperty); }
            set { SetProperty(AdjustedRejectReasonProperty, value); }
        }

        public static readonly PropertyInfo<string> AdjustedDescriptionProperty = RegisterProperty<string>(p => p.AdjustedDescription);
        public string AdjustedDescription
        {
            get { return GetProperty(AdjustedDescriptionProperty); }
            set { SetProperty(AdjustedDescriptionProperty, value); }
        }

        /// <summary>
        /// IdentityField pairs an Id with a Name. Of the IdentityField properties, only the four
        /// work location and work code ones are traced, and only their Id decides whether a change
        /// is logged.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> CustomerIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.CustomerId);
        public IdentityField<Guid?> CustomerId
        {
            get { return GetProperty(CustomerIdProperty); }
            set { SetProperty(CustomerIdProperty, value); }
        }

        public static readonly PropertyInfo<IdentityField<Guid?>> EngagementIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.EngagementId);
        public IdentityField<Guid?> EngagementId
        {
            get { return GetProperty(EngagementIdProperty); }
            set { SetProperty(EngagementIdProperty, value); }
        }

        public static readonly PropertyInfo<IdentityField<Guid?>> ProjectIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.ProjectId);
        public IdentityField<Guid?> ProjectId
        {
            get { return GetProperty(ProjectIdProperty); }
            set { SetProperty(ProjectIdProperty, value); }
        }

        public static readonly PropertyInfo<bool?> EditableProperty = RegisterProperty<bool?>(p => p.Editable);
        public bool? Editable
        {
            get { return GetProperty(EditableProperty); }
            set { SetProperty(EditableProperty, value); }
        }

        public static readonly PropertyInfo<string> DescriptionProperty = RegisterProperty<string>(p => p.Description);
        public string Description
        {
            get { return GetProperty(DescriptionProperty); }
            set { SetProperty(DescriptionProperty, value); }
        }

        public static readonly PropertyInfo<string> CommentsProperty = RegisterProperty<string>(p => p.Comments);
        public string Comments
        {
            get { return GetProperty(CommentsProperty); }
            set { SetProperty(CommentsProperty, value); }
        }

        /// <summary>
        /// The registered name comes from the lambda, so it is TimeCode1Id even though the field is
        /// named TimeCode1Property. The same holds for TimeCode2 and TimeCode3.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> TimeCode1Property = RegisterProperty<IdentityField<Guid?>>(p => p.TimeCode1Id);
        public IdentityField<Guid?> TimeCode1Id
        {
            get { return GetProperty(TimeCode1Property); }
            set { SetProperty(TimeCode1Property, value); }
        }

        public static readonly PropertyInfo<IdentityField<Guid?>> TimeCode2Property = RegisterProperty<IdentityField<Guid?>>(p => p.TimeCode2Id);
        public IdentityField<Guid?> TimeCode2Id
        {
            get { return GetProperty(TimeCode2Property); }
            set { SetProperty(TimeCode2Property, value); }
        }

        public static readonly PropertyInfo<IdentityField<Guid?>> TimeCode3Property = RegisterProperty<IdentityField<Guid?>>(p => p.TimeCode3Id);
        public IdentityField<Guid?> TimeCode3Id
        {
            get { return GetProperty(TimeCode3Property); }
            set { SetProperty(TimeCode3Property, value); }
        }

        /// <summary>
        /// In hours mode GenerateTrace compares this against the snapshot key RegularHours.
        /// </summary>
        public static readonly PropertyInfo<decimal?> PNDHRegularTimeProperty = RegisterProperty<decimal?>(p => p.PNDHRegularTime);
        public decimal? PNDHRegularTime
        {
            get { return GetProperty(PNDHRegularTimeProperty); }
            set { SetProperty(PNDHRegularTimeProperty, value); }
        }

        public static readonly PropertyInfo<SmartDate> StartTimeProperty = RegisterProperty<SmartDate>(p => p.StartTime);
        public SmartDate StartTime
        {
            get { return GetProperty(StartTimeProperty); }
            set { SetProperty(StartTimeProperty, value); }
        }

        public static readonly PropertyInfo<string> ApprovalStatusProperty = RegisterProperty<string>(p => p.ApprovalStatus);
        public string ApprovalStatus
        {
            get { return GetProperty(ApprovalStatusProperty); }
            set { SetProperty(ApprovalStatusProperty, value); }
        }

        /// <summary>
        /// This Adjusted* hours pair is the one snapshotted and traced in hours mode.
        /// AdjustRegularHours and AdjustOvertimeHours in the Days and Hours region are separate
        /// properties and produce no trace line.
        /// </summary>
        public static readonly PropertyInfo<decimal?> AdjustedRegularHoursProperty = RegisterProperty<decimal?>(p => p.AdjustedRegularHours);
        public decimal? AdjustedRegularHours
        {
            get { return GetProperty(AdjustedRegularHoursProperty); }
            set { SetProperty(AdjustedRegularHoursProperty, value); }
        }

        public static readonly PropertyInfo<decimal?> AdjustedOvertimeHoursProperty = RegisterProperty<decimal?>(p => p.AdjustedOvertimeHours);
        public decimal? AdjustedOvertimeHours
        {
            get { return GetProperty(AdjustedOvertimeHoursProperty); }
            set { SetProperty(AdjustedOvertimeHoursProperty, value); }
        }

        public static readonly PropertyInfo<Guid?> AdjustmentTimeParentProperty = RegisterProperty<Guid?>(p => p.AdjustmentTimeParent);
        public Guid? AdjustmentTimeParent
        {
            get { return GetProperty(AdjustmentTimeParentProperty); }
            set { SetProperty(AdjustmentTimeParentProperty, value); }
        }

        public static readonly PropertyInfo<bool?> AdjustmentStatusProperty = RegisterProperty<bool?>(p => p.AdjustmentStatus);
        public bool? AdjustmentStatus
        {
            get { return GetProperty(AdjustmentStatusProperty); }
            set { SetProperty(AdjustmentStatusProperty, value); }
        }

        public static readonly PropertyInfo<string> AdjustmentTimeStatusProperty = RegisterProperty<string>(p => p.AdjustmentTimeStatus);
        public string AdjustmentTimeStatus
        {
            get { return GetProperty(AdjustmentTimeStatusProperty); }
            set { SetProperty(AdjustmentTimeStatusProperty, value); }
        }

        /// <summary>
        /// The registered name is PNDHOverTime, taken from the lambda. In hours mode it is compared
        /// with the OvertimeHours snapshot key.
        /// </summary>
        public static readonly PropertyInfo<decimal?> PNDHOvertimeProperty = RegisterProperty<decimal?>(p => p.PNDHOverTime);
        public decimal? PNDHOverTime
        {
            get { return GetProperty(PNDHOvertimeProperty); }
            set { SetProperty(PNDHOvertimeProperty, value); }
        }

        public static readonly PropertyInfo<string> RejectReasonProperty = RegisterProperty<string>(p => p.RejectReason);
        public string RejectReason
        {
            get { return GetProperty(RejectReasonProperty); }
            set { SetProperty(RejectReasonProperty, value); }
        }

        public static readonly PropertyInfo<bool?> SubmittedForApprovalProperty = RegisterProperty<bool?>(p => p.SubmittedForApproval);
        public bool? SubmittedForApproval
        {
            get { return GetProperty(SubmittedForApprovalProperty); }
            set { SetProperty(SubmittedForApprovalProperty, value); }
        }

        public static readonly PropertyInfo<bool?> CertifiedProperty = RegisterProperty<bool?>(p => p.Certified);
        public bool? Certified
        {
            get { return GetProperty(CertifiedProperty); }
            set { SetProperty(CertifiedProperty, value); }
        }

        /// <summary>
        /// The four work location and work code properties below are snapshotted twice, once as the
        /// IdentityField and once as its Name. The trace can then print the old display name next
        /// to the new one.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> WorkLocationGroupIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.WorkLocationGroupId);
        public IdentityField<Guid?> WorkLocationGroupId
        {
            get { return GetProperty(WorkLocationGroupIdProperty); }
            set { SetProperty(WorkLocationGroupIdProperty, value); }
        }

        public static readonly PropertyInfo<IdentityField<Guid?>> WorkLocationIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.WorkLocationId);
        public IdentityField<Guid?> WorkLocationId
        {
            get { return GetProperty(WorkLocationIdProperty); }
            set { SetProperty(WorkLocationIdProperty, value); }
        }

        public static readonly PropertyInfo<IdentityField<Guid?>> WorkcodeCategoryIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.WorkcodeCategoryId);
        public IdentityField<Guid?> WorkcodeCategoryId
        {
            get { return GetProperty(WorkcodeCategoryIdProperty); }
            set { SetProperty(WorkcodeCategoryIdProperty, value); }
        }

        public static readonly PropertyInfo<IdentityField<Guid?>> WorkCodeIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.WorkCodeId);
        public IdentityField<Guid?> WorkCodeId
        {
            get { return GetProperty(WorkCodeIdProperty); }
            set { SetProperty(WorkCodeIdProperty, value); }
        }

        public static readonly PropertyInfo<bool?> AllowTaLocOverrideProperty = RegisterProperty<bool?>(p => p.AllowTaLocOverride);
        public bool? AllowTaLocOverride
        {
            get { return GetProperty(AllowTaLocOverrideProperty); }
            set { SetProperty(AllowTaLocOverrideProperty, value); }
        }

        public static readonly PropertyInfo<bool?> AllowTaWorkcodeOverrideProperty = RegisterProperty<bool?>(p => p.AllowTaWorkcodeOverride);
        public bool? AllowTaWorkcodeOverride
        {
            get { return GetProperty(AllowTaWorkcodeOverrideProperty); }
            set { SetProperty(AllowTaWorkcodeOverrideProperty, value); }
        }

        public static readonly PropertyInfo<bool?> FedAuditProperty = RegisterProperty<bool?>(p => p.FedAudit);
        public bool? FedAudit
        {
            get { return GetProperty(FedAuditProperty); }
            set { SetProperty(FedAuditProperty, value); }
        }

        /// <summary>
        /// A plain Guid? rather than an IdentityField, so no name travels with it.
        /// </summary>
        public static readonly PropertyInfo<Guid?> BillingOfficeIdProperty = RegisterProperty<Guid?>(p => p.BillingOfficeId);
        public Guid? BillingOfficeId
        {
            get { return GetProperty(BillingOfficeIdProperty); }
            set { SetProperty(BillingOfficeIdProperty, value); }
        }

        public static readonly PropertyInfo<SmartDate> CutoffDateProperty = RegisterProperty<SmartDate>(p => p.CutoffDate);
        public SmartDate CutoffDate
        {
            get { return GetProperty(CutoffDateProperty); }
            set { SetProperty(CutoffDateProperty, value); }
        }

        /// <summary>
        /// GenerateTrace casts this to Guid to look up the booking resource's name, so it must be
        /// non-null before any trace is generated.
        /// </summary>
        public static readonly PropertyInfo<Guid?> BookedByIDProperty = RegisterProperty<Guid?>(c => c.BookedByID);
        public Guid? BookedByID
        {
            get { return GetProperty(BookedByIDProperty); }
            set { SetProperty(BookedByIDProperty, value); }
        }

        public static readonly PropertyInfo<Guid?> ResourceIDProperty = RegisterProperty<Guid?>(c => c.ResourceID);
        public Guid? ResourceID
        {
            get { return GetProperty(ResourceIDProperty); }
            set { SetProperty(ResourceIDProperty, value); }
        }

        /// <summary>
        /// Non-nullable, unlike most ids here, so an unset value reads as Guid.Empty rather than
        /// null.
        /// </summary>
        public static readonly PropertyInfo<Guid> NegativeTimeParentProperty = RegisterProperty<Guid>(c => c.NegativeTimeParent);
        public Guid NegativeTimeParent
        {
            get { return GetProperty(NegativeTimeParentProperty); }
            set { SetProperty(NegativeTimeParentProperty, value); }
        }

        public static readonly PropertyInfo<string> NegativeTimeStatusProperty = RegisterProperty<string>(c => c.NegativeTimeStatus);
        public string NegativeTimeStatus
        {
            get { return GetProperty(NegativeTimeStatusProperty); }
            set { SetProperty(NegativeTimeStatusProperty, value); }
        }

        public static readonly PropertyInfo<IdentityField<Guid?>> TaskIdProperty = RegisterProperty<IdentityField<Guid?>>(c => c.TaskId);
        public IdentityField<Guid?> TaskId
        {
            get { return GetProperty(TaskIdProperty); }
            set { SetProperty(TaskIdProperty, value); }
        }

        public static readonly PropertyInfo<bool?> DefaultTaskProperty = RegisterProperty<bool?>(c => c.DefaultTask);
        public bool? DefaultTask
        {
            get { return GetProperty(DefaultTaskProperty); }
            set { SetProperty(DefaultTaskProperty, value); }
        }
        #endregion

        #region Days and Hours
        public static readonly PropertyInfo<decimal?> AdjustRegularHoursProperty = RegisterProperty<decimal?>(p => p.AdjustRegularHours);
        public decimal? AdjustRegularHours
        {
            get { return GetProperty(AdjustRegularHoursProperty); }
            set { SetProperty(AdjustRegularHoursProperty, value); }
        }

        public static readonly PropertyInfo<decimal?> AdjustOvertimeHoursProperty = RegisterProperty<decimal?>(p => p.AdjustOvertimeHours);
        public decimal? AdjustOvertimeHours
        {
            get { return GetProperty(AdjustOvertimeHoursProperty); }
            set { SetProperty(AdjustOvertimeHoursProperty, value); }
        }

        /// <summary>
        /// AdjustRegularDays and AdjustOvertimeDays are the adjusted values traced in days mode.
        /// Their snapshot keys are AdjustedRegularDays and AdjustedOvertimeDays.
        /// </summary>
        public static readonly PropertyInfo<decimal?> AdjustRegularDaysProperty = RegisterProperty<decimal?>(p => p.AdjustRegularDays);
        public decimal? AdjustRegularDays
        {
            get { return GetProperty(AdjustRegularDaysProperty); }
            set { SetProperty(AdjustRegularDaysProperty, value); }
        }

        public static readonly PropertyInfo<decimal?> AdjustOvertimeDaysProperty = RegisterProperty<decimal?>(p => p.AdjustOvertimeDays);
        public decimal? AdjustOvertimeDays
        {
            get { return GetProperty(AdjustOvertimeDaysProperty); }
            set { SetProperty(AdjustOvertimeDaysProperty, value); }
        }

        /// <summary>
        /// In days mode GenerateTrace compares PNDDRegularTime and PNDDOverTime against the
        /// RegularDays and OvertimeDays snapshot keys.
        /// </summary>
        public static readonly PropertyInfo<decimal?> PNDDRegularTimeProperty = RegisterProperty<decimal?>(p => p.PNDDRegularTime);
        public decimal? PNDDRegularTime
        {
            get { return GetProperty(PNDDRegularTimeProperty); }
            set { SetProperty(PNDDRegularTimeProperty, value); }
        }

        public static readonly PropertyInfo<decimal?> PNDDOverTimeProperty = RegisterProperty<decimal?>(p => p.PNDDOverTime);
        public decimal? PNDDOverTime
        {
            get { return GetProperty(PNDDOverTimeProperty); }
            set { SetProperty(PNDDOverTimeProperty, value); }
        }

        public static readonly PropertyInfo<decimal?> ConversionToDayProperty = RegisterProperty<decimal?>(p => p.ConversionToDay);
        public decimal? ConversionToDay
        {
            get { return GetProperty(ConversionToDayProperty); }
            set { SetProperty(ConversionToDayProperty, value); }
        }
        #endregion
        /// <summary>
        /// Non-nullable bool, so it defaults to false until set.
        /// </summary>
        public static readonly PropertyInfo<bool> PreventAdjustmentProperty = RegisterProperty<bool>(p => p.PreventAdjustment);
        public bool PreventAdjustment
        {
            get { return GetProperty(PreventAdjustmentProperty); }
            set { SetProperty(PreventAdjustmentProperty, value); }
        }

        /// <summary>
        /// Has no setter. The two CreateTraceHistoryRecord methods replace the whole list through
        /// LoadProperty, which bypasses authorization and business rules.
        /// </summary>
        public static readonly PropertyInfo<TimeAuditEntityList> AuditProperty = RegisterProperty<TimeAuditEntityList>(c => c.Audit);
        public TimeAuditEntityList Audit
        {
            get { return GetProperty(AuditProperty); }
        }

        /// <summary>
        /// Each read builds a new MetadataCache and asks it for the TimeEntity entry. Nothing is
        /// stored on this object between reads.
        /// </summary>
        public MetaDataEntityList MetaData
		{
			get 
			{
				MetadataCache metaDataCache = new MetadataCache();
				return metaDataCache.Get("TimeEntity");
			}
		}

        /// <summary>
        /// Stays null until SetupPropertyTracking runs. GenerateTrace(false) indexes it directly,
        /// so an update trace without a prior setup throws NullReferenceException.
        /// </summary>
        public MobileDictionary<string, IDataField> OriginalValues { get; set; }

        /// <summary>
        /// Builds a fresh dictionary on every call, so calling it again re-baselines the snapshot
        /// and never hits a duplicate-key Add. Most values are read with ReadProperty, which skips
        /// authorization checks. The string keys are case-sensitive and must match those
        /// GenerateTrace reads exactly; note WorklocationGroupID beside WorkLocationGroupName.
        /// </summary>
        public void SetupPropertyTracking()
        {
            OriginalValues = new MobileDictionary<string, IDataField>();
            DataField<decimal?> regHour = new DataField<decimal?>(ReadProperty(PNDHRegularTimeProperty));
            OriginalValues.Add("RegularHours", regHour);

            DataField<decimal?> regDay = new DataField<decimal?>(ReadProperty(PNDDRegularTimeProperty));
            OriginalValues.Add("RegularDays", regDay);

            DataField<decimal?> overtimeHour = new DataField<decimal?>(ReadProperty(PNDHOvertimeProperty));
            OriginalValues.Add("OvertimeHours", overtimeHour);

            DataField<decimal?> overtimeDay = new DataField<decimal?>(ReadProperty(PNDDOverTimeProperty));
            OriginalValues.Add("OvertimeDays", overtimeDay);

            DataField<string> decValue = new DataField<string>(ReadProperty(DescriptionProperty));
            OriginalValues.Add("Description", decValue);

            DataField<IdentityField<Guid?>> worklocationGroupValues = new DataField<IdentityField<Guid?>>(ReadProperty(WorkLocationGroupIdProperty));
            OriginalValues.Add("WorklocationGroupID", worklocationGroupValues);

            DataField<IdentityField<Guid?>> worklocationValues = new DataField<IdentityField<Guid?>>(ReadProperty(WorkLocationIdProperty));
            OriginalValues.Add("WorklocationID", worklocationValues);

            DataField<IdentityField<Guid?>> workCodeCategoryValues = new DataField<IdentityField<Guid?>>(ReadProperty(WorkcodeCategoryIdProperty));
            OriginalValues.Add("WorkCodeCategoryID", workCodeCategoryValues);

            DataField<IdentityField<Guid?>> worKCodeValues = new DataField<IdentityField<Guid?>>(ReadProperty(WorkCodeIdProperty));
            OriginalValues.Add("WorkCodeID", worKCodeValues);

            // The AdjustedRegularHours key reads the Adjusted* hours property, while the
            // AdjustedRegularDays key reads AdjustRegularDays. Each key matches what GenerateTrace
            // compares it with in its unit branch.
            DataField<decimal?> adjustedhour = new DataField<decimal?>(ReadProperty(AdjustedRegularHoursProperty));
            OriginalValues.Add("AdjustedRegularHours", adjustedhour);

            DataField<decimal?> adjustmentRegD = new DataField<decimal?>(ReadProperty(AdjustRegularDaysProperty));
            OriginalValues.Add("AdjustedRegularDays", adjustmentRegD);

            DataField<decimal?> adjustedovertimehour = new DataField<decimal?>(ReadProperty(AdjustedOvertimeHoursProperty));
            OriginalValues.Add("AdjustedOvertimeHours", adjustedovertimehour);

            DataField<decimal?> adjustmentOVD = new DataField<decimal?>(ReadProperty(AdjustOvertimeDaysProperty));
            OriginalValues.Add("AdjustedOvertimeDays", adjustmentOVD);

            // These four name snapshots go through the public getters rather than ReadProperty.
            // Each one dereferences .Name, so a null IdentityField in any of these properties
            // throws here.
            DataField<string> worklocationGroupDescValues = new DataField<string>(WorkLocationGroupId.Name);
            OriginalValues.Add("WorkLocationGroupName", worklocationGroupDescValues);

            DataField<string> worklocationDescValues = new DataField<string>(WorkLocationId.Name);
            OriginalValues.Add("WorkLocationName", worklocationDescValues);

            DataField<string> workCodeCategoryDescValues = new DataField<string>(WorkcodeCategoryId.Name);
            OriginalValues.Add("WorkCodeCategoryName", workCodeCategoryDescValues);

            DataField<string> workCodeDescValues = new DataField<string>(WorkCodeId.Name);
            OriginalValues.Add("WorkCodeName", workCodeDescValues);

            // The three time codes are snapshotted, but GenerateTrace never reads these keys, so
            // changes to them leave no trace line.
            DataField<IdentityField<Guid?>> timecode1 = new DataField<IdentityField<Guid?>>(ReadProperty(TimeCode1Property));
            OriginalValues.Add("TimeCode1", timecode1);

            DataField<IdentityField<Guid?>> timecode2 = new DataField<IdentityField<Guid?>>(ReadProperty(TimeCode2Property));
            OriginalValues.Add("TimeCode2", timecode2);

            DataField<IdentityField<Guid?>> timecode3 = new DataField<IdentityField<Guid?>>(ReadProperty(TimeCode3Property));
            OriginalValues.Add("TimeCode3", timecode3);
        }

        #region "Trace Record Methods"

        /// <summary>
        /// Fetches the label for key 97192 and discards any existing Audit list by loading a new
        /// one. It then fills a single new item with the insert trace and that label as its
        /// details. OriginalValues is not needed, because GenerateTrace(true) returns before
        /// reading it.
        /// </summary>
        public void CreateTraceHistoryRecordForInsert()
        {
            PageContentNameValueList pageContent = PageContentNameValueList.GetStrings("97192");

            LoadProperty<TimeAuditEntityList>(AuditProperty, TimeAuditEntityList.NewList());
            // The trace text and details are set on the item Audit.NewItem returns.
            var trace = Audit.NewItem();
            trace.Trace = GenerateTraceForInsert();
            trace.Details = pageContent.GetPageContentValue("97192");
        }

        public string GenerateTraceForInsert()
        {
            return GenerateTrace(true);
        }

        /// <summary>
        /// Like the insert path, it starts Audit over with a new list, so Audit holds only this
        /// latest entry. The details are taken from Comments, which may be null.
        /// </summary>
        public void CreateTraceHistoryRecordForUpdate()
        {
            LoadProperty<TimeAuditEntityList>(AuditProperty, TimeAuditEntityList.NewList());
            var trace = Audit.NewItem();
            string tempTrace = GenerateTraceForUpdate();
            trace.Trace = tempTrace;
            trace.Details = Comments;
        }

        public string GenerateTraceForUpdate()
        {
            return GenerateTrace(false);
        }


        /// <summary>
        /// With true, it writes a two-line header: the booking resource's name and the creation
        /// date. With false, it writes a one-line header and then one line per changed field.
        /// Numeric fields are compared only for the user's unit type, while description, location
        /// and code fields are compared in every case.
        /// </summary>
        public string GenerateTrace(bool bCreateInitialRecord)
        {
            // 32767 is only the builder's starting capacity, not a limit on the trace length.
            StringBuilder strBuilder = new StringBuilder(32767);

            // Casting Guid? to Guid throws InvalidOperationException when BookedByID is null, so
            // both insert and update traces depend on it being set.
            var bookedByResInfo = ResourceInformation.GetResourceInformation((Guid)BookedByID);

            // One call loads every label used below. Each GetPageContentValue key that follows is
            // one of these ids.
            PageContentNameValueList pageContentInfo = PageContentNameValueList.GetStrings("94212", "94214", "94215", "93427", "93428", "93429", "93430", "64368", "64369", "65135", "97192", "97193", "98897", "62067", "62075");

            if (bCreateInitialRecord)
            {
                // Lines are separated with a bare \n rather than Environment.NewLine.
                // CreatedOn.Date supplies the DateTime from the SmartDate.
                strBuilder.AppendFormat("{0} {1} \n{2} {3} \n", pageContentInfo.GetPageContentValue("94214"), bookedByResInfo.RName, pageContentInfo.GetPageContentValue("94215"), CreatedOn.Date);
                return strBuilder.ToString();
            }

            // This header is written whether or not any field changed, so an update trace is never
            // empty.
            strBuilder.AppendFormat("{0} {1} \n", pageContentInfo.GetPageContentValue("94212"), bookedByResInfo.RName);

            // The user id is parsed from the LoggedInUser entry in GlobalContext. A missing entry
            // throws on ToString, and text that is not a Guid makes the Guid constructor throw
            // FormatException. Any unit type other than D or H skips every numeric comparison.
            string unitType = PlanningInDays.UserUnitType(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()), "TIM");
            //  Audit fields in days and regular time
            if (unitType == "D")
            {
                // The stored object is unboxed as decimal?, and != is lifted: null against null
                // counts as equal, and null against a value counts as changed. Decimal equality
                // ignores scale, so 8.0 against 8.00 logs nothing. Example: original 8 and current
                // null gives a line showing 8 and an empty string.
                if ((decimal?)OriginalValues["RegularDays"].Value != PNDDRegularTime)
                {
                    // The old value is rendered with Convert.ToString on the stored object, so a
                    // null original renders as an empty string. A null current value also renders
                    // as an empty string.
                    strBuilder.AppendFormat("{0} {1} \n ", pageContentInfo.GetPageContentValue("62067"), pageContentInfo.GetPageContentValue("97193", new string[] { Convert.ToString(OriginalValues["RegularDays"].Value), this.PNDDRegularTime.ToString() }));
                }
                // Adjusted lines print only the new value after label 98897, not the old one. A
                // null new value prints as an empty string.
                if ((decimal?)OriginalValues["AdjustedRegularDays"].Value != AdjustRegularDays)
                {
                    strBuilder.AppendFormat("{0} {1} {2} \n ", pageContentInfo.GetPageContentValue("62067"), pageContentInfo.GetPageContentValue("98897"), this.AdjustRegularDays.ToString());
                }
                // Overtime days follow the same rule as regular days, under label 62075 instead of
                // 62067.
                if ((decimal?)OriginalValues["OvertimeDays"].Value != PNDDOverTime)
                {
                    strBuilder.AppendFormat("{0} {1} \n ", pageContentInfo.GetPageContentValue("62075"), pageContentInfo.GetPageContentValue("97193", new string[] { Convert.ToString(OriginalValues["OvertimeDays"].Value), this.PNDDOverTime.ToString() }));
                }
                if ((decimal?)OriginalValues["AdjustedOvertimeDays"].Value != AdjustOvertimeDays)
                {
                    strBuilder.AppendFormat("{0} {1} {2} \n ", pageContentInfo.GetPageContentValue("62075"), pageContentInfo.GetPageContentValue("98897"), this.AdjustOvertimeDays.ToString());
                }
            }
            else if (unitType == "H")
            {
                // The hours branch has the same rules as the days branch: a lifted nullable
                // comparison, and an empty string for a null original value.
                if ((decimal?)OriginalValues["RegularHours"].Value != PNDHRegularTime)
                {
                    // Hours use their own labels, 64368 for regular time and 64369 for overtime.
                    // The days labels are not used here.
                    strBuilder.AppendFormat("{0} {1} \n ", pageContentInfo.GetPageContentValue("64368"), pageContentInfo.GetPageContentValue("97193", new string[] { Convert.ToString(OriginalValues["RegularHours"].Value), this.PNDHRegularTime.ToString() }));
                }
                // Compares against AdjustedRegularHours, the same property the snapshot key
                // AdjustedRegularHours was read from.
                if ((decimal?)OriginalValues["AdjustedRegularHours"].Value != AdjustedRegularHours)
                {
                    strBuilder.AppendFormat("{0} {1} {2} \n ", pageContentInfo.GetPageContentValue("64368"), pageContentInfo.GetPageContentValue("98897"), this.AdjustedRegularHours.ToString());
                }
                if ((decimal?)OriginalValues["OvertimeHours"].Value != PNDHOverTime)
                {
                    strBuilder.AppendFormat("{0} {1} \n ", pageContentInfo.GetPageContentValue("64369"), pageContentInfo.GetPageContentValue("97193", new string[] { Convert.ToString(OriginalValues["OvertimeHours"].Value), this.PNDHOverTime.ToString() }));
                }
                // Like the other adjusted lines, this prints only the new overtime hours value.
                if ((decimal?)OriginalValues["AdjustedOvertimeHours"].Value != AdjustedOvertimeHours)
                {
                    strBuilder.AppendFormat("{0} {1} {2} \n ", pageContentInfo.GetPageContentValue("64369"), pageContentInfo.GetPageContentValue("98897"), this.AdjustedOvertimeHours.ToString());
                }
            }

            // String inequality is ordinal here, so a change in case alone is logged. An original
            // null description renders as an empty string in the next statement.
            if ((string)OriginalValues["Description"].Value != Description)
            {
                // The new Description is passed as it stands, while the old one goes through
                // Convert.ToString.
                strBuilder.AppendFormat("{0} {1} \n ", pageContentInfo.GetPageContentValue("65135"), pageContentInfo.GetPageContentValue("97193", new string[] { Convert.ToString(OriginalValues["Description"].Value), Description }));
            }
            // Only the Guid? Id is compared, with a lifted !=. A renamed item whose Id stays the
            // same is not logged. When the Id differs, the snapshotted old name is printed with
            // ToString next to the current Name.
            if (((IdentityField<Guid?>)OriginalValues["WorklocationGroupID"].Value).Id != WorkLocationGroupId.Id)
            {
                strBuilder.AppendFormat("{0} {1} \n ", pageContentInfo.GetPageContentValue("93427"), pageContentInfo.GetPageContentValue("97193", new string[] { OriginalValues["WorkLocationGroupName"].Value.ToString(), WorkLocationGroupId.Name }));
            }
            // Same Id-only rule for the work location, printed under label 93428.
            if (((IdentityField<Guid?>)OriginalValues["WorklocationID"].Value).Id != WorkLocationId.Id)
            {
                strBuilder.AppendFormat("{0} {1} \n ", pageContentInfo.GetPageContentValue("93428"), pageContentInfo.GetPageContentValue("97193", new string[] { OriginalValues["WorkLocationName"].Value.ToString(), WorkLocationId.Name }));
            }
            // Same Id-only rule for the work code category, under label 93429.
            if (((IdentityField<Guid?>)OriginalValues["WorkCodeCategoryID"].Value).Id != WorkcodeCategoryId.Id)
            {
                strBuilder.AppendFormat("{0} {1} \n ", pageContentInfo.GetPageContentValue("93429"), pageContentInfo.GetPageContentValue("97193", new string[] { OriginalValues["WorkCodeCategoryName"].Value.ToString(), WorkcodeCategoryId.Name }));
            }
            // Same Id-only rule for the work code, under label 93430. This is the last field the
            // trace checks.
            if (((IdentityField<Guid?>)OriginalValues["WorkCodeID"].Value).Id != WorkCodeId.Id)
            {
                strBuilder.AppendFormat("{0} {1} \n ", pageContentInfo.GetPageContentValue("93430"), pageContentInfo.GetPageContentValue("97193", new string[] { OriginalValues["WorkCodeName"].Value.ToString(), WorkCodeId.Name }));
            }

            // If nothing changed, the result is just the header line written above.
            return strBuilder.ToString();
        }
        #endregion
        #endregion
    }
}
