/*
 * Exposes a project record as typed public properties on a business object whose base class,
 * CPBusinessBase<ProjectEntity>, holds the actual values. Every accessor is a one-line
 * pass-through. Getters call the inherited GetProperty with a matching property-info field, and
 * setters call SetProperty with that same field, so no value is kept in a field of this class. The
 * types sort the data into identifiers wrapped in IdentityField, CSLA SmartDate dates, nullable
 * decimals for figures that may be absent, flags and free text. A few members have only a getter,
 * so outside code can read them but cannot assign them.
 */
using System;

namespace Albezo.BusinessServices.Project
{
    public partial class ProjectEntity : Albezo.CommonServices.BO.CPBusinessBase<ProjectEntity>, Albezo.CommonServices.BO.IPNDMetadata, Albezo.CommonServices.BO.IMetadata
    {
        /// <summary>
        /// Gets or sets the PNDU type.
        /// </summary>
        /// <value>The PNDU type.</value>
        public string PNDUnitType
        {
            // The getter reads through GetProperty with a property-info field rather than a
            // backing field. Renaming the property does not rename that field, so the two must be
            // kept matched by hand. Passing the wrong field here would quietly return another
            // property's value.
            get { return this.GetProperty(PNDUnitTypeProperty); }
            // Each write goes through SetProperty, so whatever the base class attaches to
            // SetProperty runs on every assignment. Storing the value any other way would skip
            // that step.
            set { this.SetProperty(PNDUnitTypeProperty, value); }
        }

        /// <summary>
        /// The type argument is a non-nullable Guid. Unlike the Guid? identifiers further down,
        /// this slot has no null state of its own.
        /// </summary>
        public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid> CustomerId
        {
            get { return this.GetProperty(CustomerIdProperty); }
            set { this.SetProperty(CustomerIdProperty, value); }
        }

        /// <summary>
        /// Has the same identifier shape as CustomerId, but the two are independent slots. Setting
        /// one does not change the other in these accessors.
        /// </summary>
        public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid> EngagementId
        {
            get { return this.GetProperty(EngagementIdProperty); }
            set { this.SetProperty(EngagementIdProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Project ID.
        /// </summary>
        /// <value>The Project ID.</value>
        public System.Guid ProjectId
        {
            // ProjectId is a bare System.Guid, not wrapped in IdentityField like CustomerId or
            // EngagementId. Callers pass and compare it as an ordinary Guid.
            get { return this.GetProperty(ProjectIdProperty); }
            set { this.SetProperty(ProjectIdProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Project Name.
        /// </summary>
        /// <value>The Project Name.</value>
        public string Name
        {
            // Name, AlternateName and FullName are three separate string slots. None is derived
            // from another in these accessors, so keeping them consistent is left to whoever sets
            // them.
            get { return this.GetProperty(NameProperty); }
            set { this.SetProperty(NameProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Project Description.
        /// </summary>
        /// <value>The Project Description.</value>
        public string Description
        {
            get { return this.GetProperty(DescriptionProperty); }
            set { this.SetProperty(DescriptionProperty, value); }
        }

        /// <summary>
        /// Gets or sets the user defined Project ID.
        /// </summary>
        /// <value>The user defined Project ID.</value>
        public string UserDefinedProjectId
        {
            // This text identifier is stored beside the Guid ProjectId. Nothing here ties one to
            // the other, so changing either leaves the other as it was.
            get { return this.GetProperty(UserDefinedProjectIdProperty); }
            set { this.SetProperty(UserDefinedProjectIdProperty, value); }
        }

        /// <summary>
        /// Gets or sets a value indicating whether this <see cref="ProjectEntity"/> is billable.
        /// </summary>
        /// <value><c>true</c> if billable; otherwise, <c>false</c>.</value>
        public bool Billable
        {
            // EngagementBillable further down is a separate flag. This one and that one are read
            // and written independently, and neither setter touches the other.
            get { return this.GetProperty(BillableProperty); }
            set { this.SetProperty(BillableProperty, value);}
        }

        public bool AllowExpenseOveride
        {
            get { return this.GetProperty(AllowExpenseOverideProperty); }
            set { this.SetProperty(AllowExpenseOverideProperty, value); }
        }

        /// <summary>
        /// Priority is a non-nullable decimal, so it always holds a number, and it can hold
        /// fractions such as 1.5 as well as whole ranks.
        /// </summary>
        public decimal ProjectPriority
        {
            get { return this.GetProperty(ProjectPriorityProperty); }
            set { this.SetProperty(ProjectPriorityProperty, value); }
        }

        /// <summary>
        /// The key type is string, not Guid, as it is for ProjectStatus and EngagementStatus.
        /// CPProjectType further down is a different slot keyed by Guid?.
        /// </summary>
        public Albezo.CommonServices.BO.DataTypes.IdentityField<string> ProjectType
        {
            get { return this.GetProperty(ProjectTypeProperty); }
            set { this.SetProperty(ProjectTypeProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Project Status ID.
        /// </summary>
        /// <value>The Project Status ID.</value>
        public Albezo.CommonServices.BO.DataTypes.IdentityField<string> ProjectStatus
        {
            // Because the key is a string, any comparison against a status code is a string
            // comparison. A key with different case or padding will not match.
            get { return this.GetProperty(ProjectStatusProperty); }
            set { this.SetProperty(ProjectStatusProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Baseline Start Date.
        /// </summary>
        /// <value>The Baseline Start Date.</value>
        public Csla.SmartDate BaselineStart
        {
            // SmartDate can represent an empty date by itself, so the date properties here carry
            // no nullable marker, unlike the decimal? totals. Test for an empty date through
            // SmartDate rather than by comparing to null.
            get { return this.GetProperty(BaselineStartProperty); }
            set { this.SetProperty(BaselineStartProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Baseline Finish Date.
        /// </summary>
        /// <value>The Baseline Finish Date.</value>
        public Csla.SmartDate BaselineFinish
        {
            // The finish date is stored separately from BaselineStart. These accessors never
            // compare the two dates.
            get { return this.GetProperty(BaselineFinishProperty); }
            set { this.SetProperty(BaselineFinishProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Baseline Hours.
        /// </summary>
        /// <value>The Baseline Hours.</value>
        public decimal? BaselineHours
        {
            // Because the type is nullable, null and 0 are distinct values. In arithmetic a null
            // spreads: null + 5m evaluates to null, while GetValueOrDefault() + 5m gives 5.
            get { return this.GetProperty(BaselineHoursProperty); }
            set { this.SetProperty(BaselineHoursProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Baseline Days.
        /// </summary>
        /// <value>The Baseline Days.</value>
        public decimal? BaselineDays
        {
            get { return this.GetProperty(BaselineDaysProperty); }
            set { this.SetProperty(BaselineDaysProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Baseline FTE.
        /// </summary>
        /// <value>The Baseline FTE.</value>
        public decimal? BaselineFTE
        {
            // Hours, days and FTE are three stored figures, not one figure shown in three units.
            // Nothing here converts between them, so setting BaselineHours leaves BaselineDays and
            // BaselineFTE unchanged. The property is named BaselineFTE but its field is
            // BaselineFteProperty. Several pairs differ in case this way, such as MSPProjectID and
            // MSpProjectIdProperty, so search for a field by its own spelling.
            get { return this.GetProperty(BaselineFteProperty); }
            set { this.SetProperty(BaselineFteProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Planned Start Date.
        /// </summary>
        /// <value>The Planned Start Date.</value>
        public Csla.SmartDate PlannedStart
        {
            // The planned dates are stored separately from the baseline and actual dates.
            // Assigning one set does not copy values into another.
            get { return this.GetProperty(PlannedStartProperty); }
            set { this.SetProperty(PlannedStartProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Planned Finish Date.
        /// </summary>
        /// <value>The Planned Finish Date.</value>
        public Csla.SmartDate PlannedFinish
        {
            get { return this.GetProperty(PlannedFinishProperty); }
            set { this.SetProperty(PlannedFinishProperty, value); }
        }

        /// <summary>
        /// Gets or sets the PNDH Planned Unit.
        /// </summary>
        /// <value>The PNDH Planned Unit.</value>
        public decimal PNDHPlannedUnit
        {
            // The three planned unit figures are non-nullable decimals, unlike the nullable
            // baseline and actual figures. A planned value therefore always reads as a number and
            // never as null.
            get { return this.GetProperty(PndhPlannedUnitProperty); }
            set { this.SetProperty(PndhPlannedUnitProperty, value); }
        }

        /// <summary>
        /// Gets or sets the PNDD Planned Unit.
        /// </summary>
        /// <value>The PNDD Planned Unit.</value>
        public decimal PNDDPlannedUnit
        {
            get { return this.GetProperty(PnddPlannedUnitProperty); }
            set { this.SetProperty(PnddPlannedUnitProperty, value); }
        }

        /// <summary>
        /// Gets or sets the PNDF Planned Unit.
        /// </summary>
        /// <value>The PNDF Planned Unit.</value>
        public decimal PNDFPlannedUnit
        {
            get { return this.GetProperty(PndfPlannedUnitProperty); }
            set { this.SetProperty(PndfPlannedUnitProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Actual Start Date.
        /// </summary>
        /// <value>The Actual Start Date.</value>
        public Csla.SmartDate ActualStart
        {
            // ActualStart is independent of PlannedStart and BaselineStart. Setting it does not
            // alter either of them.
            get { return this.GetProperty(ActualStartProperty); }
            set { this.SetProperty(ActualStartProperty, value); }
        }

        /// <summary>
        /// ActualStart and ActualFinish are separate SmartDate slots, and nothing in these
        /// accessors compares the two dates.
        /// </summary>
        public Csla.SmartDate ActualFinish
        {
            get { return this.GetProperty(ActualFinishProperty); }
            set { this.SetProperty(ActualFinishProperty, value); }
        }

        /// <summary>
        /// The actual hours, days and FTE follow the baseline pattern: three nullable figures with
        /// no conversion between them. Null and 0 remain distinct values.
        /// </summary>
        public decimal? ActualHours
        {
            get { return this.GetProperty(ActualHoursProperty); }
            set { this.SetProperty(ActualHoursProperty, value); }
        }

        public decimal? ActualDays
        {
            get { return this.GetProperty(ActualDaysProperty); }
            set { this.SetProperty(ActualDaysProperty, value); }
        }

        public decimal? ActualFTE
        {
            get { return this.GetProperty(ActualFteProperty); }
            set { this.SetProperty(ActualFteProperty, value); }
        }

        /// <summary>
        /// The three budgets are separate nullable amounts, and no total property exists here. A
        /// sum must handle null explicitly: 1000m + null + 250m evaluates to null, while applying
        /// GetValueOrDefault to each term gives 1250.
        /// </summary>
        public decimal? LabourBudget
        {
            get { return this.GetProperty(LabourBudgetProperty); }
            set { this.SetProperty(LabourBudgetProperty, value); }
        }

        public decimal? ExpenseBudget
        {
            get { return this.GetProperty(ExpenseBudgetProperty); }
            set { this.SetProperty(ExpenseBudgetProperty, value); }
        }

        public decimal? OtherExpenseBudget
        {
            get { return this.GetProperty(OtherExpenseBudgetProperty); }
            set { this.SetProperty(OtherExpenseBudgetProperty, value); }
        }

        /// <summary>
        /// FirstStatus is a date stored apart from StatusFrequency. Neither accessor derives one
        /// from the other.
        /// </summary>
        public Csla.SmartDate FirstStatus
        {
            get { return this.GetProperty(FirstStatusProperty); }
            set { this.SetProperty(FirstStatusProperty, value); }
        }

        /// <summary>
        /// The type is short, so values range from -32768 to 32767. Assigning an int here needs an
        /// explicit cast, which can truncate values outside that range.
        /// </summary>
        public short StatusFrequency
        {
            get { return this.GetProperty(StatusFrequencyProperty); }
            set { this.SetProperty(StatusFrequencyProperty, value); }
        }

        /// <summary>
        /// The type is a nullable int, so null and 0 stay distinct values.
        /// </summary>
        public int? MSPProjectID
        {
            get { return this.GetProperty(MSpProjectIdProperty); }
            set { this.SetProperty(MSpProjectIdProperty, value); }
        }

        /// <summary>
        /// This is a nullable int. Code that sorts projects by it must decide where null entries
        /// go, since null is not ordered as a number.
        /// </summary>
        public int? SubProjectOrder
        {
            get { return this.GetProperty(SubProjectOrderProperty); }
            set { this.SetProperty(SubProjectOrderProperty, value); }
        }

        /// <summary>
        /// CreatedOn has a setter even though CreatedBy beside it does not, so the creation date
        /// can be reassigned through this class but the creator cannot.
        /// </summary>
        public Csla.SmartDate CreatedOn
        {
            get { return this.GetProperty(CreatedOnProperty); }
            set { this.SetProperty(CreatedOnProperty, value); }
        }

        /// <summary>
        /// CreatedBy has only a getter, so callers cannot assign it through this property. Its
        /// value can only reach the property store without using this class's public setters.
        /// </summary>
        public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid> CreatedBy
        {
            get { return this.GetProperty(CreatedByProperty); }
        }

        public Csla.SmartDate UpdatedOn
        {
            get { return this.GetProperty(UpdatedOnProperty); }
            set { this.SetProperty(UpdatedOnProperty, value); }
        }

        /// <summary>
        /// UpdatedBy wraps Guid? where CreatedBy wraps a plain Guid. That makes an absent updater
        /// representable, while the creator slot has no null value.
        /// </summary>
        public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid?> UpdatedBy
        {
            get { return this.GetProperty(UpdatedByProperty); }
            set { this.SetProperty(UpdatedByProperty, value); }
        }

        public bool Deleted
        {
            get { return this.GetProperty(DeletedProperty); }
            set { this.SetProperty(DeletedProperty, value); }
        }

        public bool AllowTransfer
        {
            get { return this.GetProperty(AllowTransferProperty); }
            set { this.SetProperty(AllowTransferProperty, value); }
        }

        public bool RRChg
        {
            get { return this.GetProperty(RRChgProperty); }
            set { this.SetProperty(RRChgProperty, value); }
        }

        public bool RRExpChg
        {
            get { return this.GetProperty(RRExpChgProperty); }
            set { this.SetProperty(RRExpChgProperty, value); }
        }

        /// <summary>
        /// The revenue figures are separate nullable amounts. None of them is computed from another
        /// in these accessors.
        /// </summary>
        public decimal? RevPrev
        {
            get { return this.GetProperty(RevPrevProperty); }
            set { this.SetProperty(RevPrevProperty, value); }
        }

        /// <summary>
        /// This date and RevPrev are written separately, so updating the amount does not stamp the
        /// date, and the reverse is also true.
        /// </summary>
        public Csla.SmartDate RevPrevDate
        {
            get { return this.GetProperty(RevPrevDateProperty); }
            set { this.SetProperty(RevPrevDateProperty, value); }
        }

        public decimal? RevTent
        {
            get { return this.GetProperty(RevTentProperty); }
            set { this.SetProperty(RevTentProperty, value); }
        }

        public decimal? RevRec
        {
            get { return this.GetProperty(RevRecProperty); }
            set { this.SetProperty(RevRecProperty, value); }
        }

        /// <summary>
        /// As with RevPrev and RevPrevDate, RevRec and this date are independent slots that callers
        /// must keep in step.
        /// </summary>
        public Csla.SmartDate RevRecDate
        {
            get { return this.GetProperty(RevRecDateProperty); }
            set { this.SetProperty(RevRecDateProperty, value); }
        }

        public decimal? RevAdj
        {
            get { return this.GetProperty(RevAdjProperty); }
            set { this.SetProperty(RevAdjProperty, value); }
        }

        /// <summary>
        /// SecondLevelApproval is a flag, and the two approver identifiers below are Guid? slots.
        /// These accessors let the flag be true while either identifier is null.
        /// </summary>
        public bool SecondLevelApproval
        {
            get { return this.GetProperty(SecondLevelApprovalProperty); }
            set { this.SetProperty(SecondLevelApprovalProperty, value); }
        }

        public Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?> SecondLevelApprovalId
        {
            get { return this.GetProperty(SecondLevelApprovalIdProperty); }
            set { this.SetProperty(SecondLevelApprovalIdProperty, value); }
        }

        /// <summary>
        /// This alternate approver identifier is stored separately from SecondLevelApprovalId. Both
        /// may be null, or both may hold the same Guid, since nothing here compares them.
        /// </summary>
        public Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?> AltSecondLevelApprovalId
        {
            get { return this.GetProperty(AltSecondLevelApprovalIdProperty); }
            set { this.SetProperty(AltSecondLevelApprovalIdProperty, value); }
        }

        public string AlternateName
        {
            get { return this.GetProperty(AlternateNameProperty); }
            set { this.SetProperty(AlternateNameProperty, value); }
        }

        /// <summary>
        /// FullName has its own setter and is stored like any other string. It is not assembled
        /// from Name or AlternateName here.
        /// </summary>
        public string FullName
        {
            get { return this.GetProperty(FullNameProperty); }
            set { this.SetProperty(FullNameProperty, value); }
        }

        public Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?> ProjectContactId
        {
            get { return this.GetProperty(ProjectContactIdProperty); }
            set { this.SetProperty(ProjectContactIdProperty, value); }
        }

        /// <summary>
        /// The billing contact and the project contact are two separate nullable identifiers. They
        /// may point to the same contact or to none.
        /// </summary>
        public Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?> BillingContactId
        {
            get { return this.GetProperty(BillingContactIdProperty); }
            set { this.SetProperty(BillingContactIdProperty, value); }
        }

        public bool DisplayMSPWBS
        {
            get { return this.GetProperty(DisplayMspwbsProperty); }
            set { this.SetProperty(DisplayMspwbsProperty, value); }
        }

        public bool SyncProjectPlace
        {
            get { return this.GetProperty(SyncProjectPlaceProperty); }
            set { this.SetProperty(SyncProjectPlaceProperty, value); }
        }

        /// <summary>
        /// The workspace identifier and the workspace link are two independent strings. Setting one
        /// does not fill in the other.
        /// </summary>
        public string PPWorkspaceId
        {
            get { return this.GetProperty(PPWorkspaceIdProperty); }
            set { this.SetProperty(PPWorkspaceIdProperty, value); }
        }

        public string PPWorkspaceLink
        {
            get { return this.GetProperty(PPWorkspaceLinkProperty); }
            set { this.SetProperty(PPWorkspaceLinkProperty, value); }
        }

        /// <summary>
        /// The value is held as a raw byte array. Null and an empty array are different values, so
        /// code that checks for an attachment should handle both.
        /// </summary>
        public byte[] MSPAttachmentProject
        {
            get { return this.GetProperty(MSpAttachmentProjectProperty); }
            set { this.SetProperty(MSpAttachmentProjectProperty, value); }
        }

        /// <summary>
        /// CPProjectType is keyed by Guid?, whereas ProjectType is keyed by string. The two are
        /// unrelated slots in these accessors.
        /// </summary>
        public Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?> CPProjectType
        {
            get { return this.GetProperty(CPProjectTypeProperty); }
            set { this.SetProperty(CPProjectTypeProperty, value); }
        }

        /// <summary>
        /// ProjectValue is a bare decimal, and the currency is kept in the separate Currency
        /// string. Any comparison or sum across projects must check Currency as well as the amount.
        /// </summary>
        public decimal ProjectValue
        {
            get { return this.GetProperty(ProjectValueProperty); }
            set { this.SetProperty(ProjectValueProperty, value); }
        }

        public string Currency
        {
            get { return this.GetProperty(CurrencyProperty); }
            set { this.SetProperty(CurrencyProperty, value); }
        }

        /// <summary>
        /// CurrencyDescription is stored independently of Currency. Changing Currency does not
        /// refresh this text here.
        /// </summary>
        public string CurrencyDescription
        {
            get { return this.GetProperty(CurrencyDescriptionProperty); }
            set { this.SetProperty(CurrencyDescriptionProperty, value); }
        }

        public string Obs
        {
            get { return this.GetProperty(ObsProperty); }
            set { this.SetProperty(ObsProperty, value); }
        }

        /// <summary>
        /// Lcid is a short, so assigning an int value requires an explicit cast.
        /// </summary>
        public short Lcid
        {
            get { return this.GetProperty(LcidProperty); }
            set { this.SetProperty(LcidProperty, value); }
        }

        public bool MSPOffline
        {
            get { return this.GetProperty(MSpOfflineProperty); }
            set { this.SetProperty(MSpOfflineProperty, value); }
        }

        /// <summary>
        /// Each delegation flag and its approver identifier are separate slots. Turning
        /// TimeApprovalDelegated on does not set DelegateTimeApproverId, so callers must set both.
        /// </summary>
        public Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?> DelegateTimeApproverId
        {
            get { return this.GetProperty(DelegateTimeApproverIdProperty); }
            set { this.SetProperty(DelegateTimeApproverIdProperty, value); }
        }

        public Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?> DelegateAltTimeApproverId
        {
            get { return this.GetProperty(DelegateAltTimeApproverIdProperty); }
            set { this.SetProperty(DelegateAltTimeApproverIdProperty, value); }
        }

        /// <summary>
        /// These accessors allow the flag to be true while the matching approver identifier is
        /// null, or false while it still holds a Guid.
        /// </summary>
        public bool TimeApprovalDelegated
        {
            get { return this.GetProperty(TimeApprovalDelegatedProperty); }
            set { this.SetProperty(TimeApprovalDelegatedProperty, value); }
        }

        public bool AltTimeApproverDelegated
        {
            get { return this.GetProperty(AltTimeApproverDelegatedProperty); }
            set { this.SetProperty(AltTimeApproverDelegatedProperty, value); }
        }

        /// <summary>
        /// This is a non-nullable Guid identity like CustomerId, so it has no null state, unlike
        /// the Guid? contact and approver identifiers.
        /// </summary>
        public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid> WorkPerformedFor
        {
            get { return this.GetProperty(WorkPerformedForProperty); }
            set { this.SetProperty(WorkPerformedForProperty, value); }
        }

        /// <summary>
        /// User and system tags are two independent strings. Nothing here parses, merges or splits
        /// them.
        /// </summary>
        public string UserMetaTags
        {
            get { return this.GetProperty(UserMetaTagsProperty); }
            set { this.SetProperty(UserMetaTagsProperty, value); }
        }

        public string SystemMetaTags
        {
            get { return this.GetProperty(SystemMetaTagsProperty); }
            set { this.SetProperty(SystemMetaTagsProperty, value); }
        }

        public bool AvailToGuest
        {
            get { return this.GetProperty(AvailToGuestProperty); }
            set { this.SetProperty(AvailToGuestProperty, value); }
        }

        public decimal? RevTentExp
        {
            get { return this.GetProperty(RevTentExpProperty); }
            set { this.SetProperty(RevTentExpProperty, value); }
        }

        public decimal? RevRecExp
        {
            get { return this.GetProperty(RevRecExpProperty); }
            set { this.SetProperty(RevRecExpProperty, value); }
        }

        /// <summary>
        /// RevAdj, RevAdjTime and RevAdjExp are three separate nullable amounts. None is the sum of
        /// the others, and a combined figure must handle null as the budgets do.
        /// </summary>
        public decimal? RevAdjTime
        {
            get { return this.GetProperty(RevAdjTimeProperty); }
            set { this.SetProperty(RevAdjTimeProperty, value); }
        }

        public decimal? RevAdjExp
        {
            get { return this.GetProperty(RevAdjExpProperty); }
            set { this.SetProperty(RevAdjExpProperty, value); }
        }

        /// <summary>
        /// The rollup dates and the rollup remaining figures are stored values with setters. They
        /// are not computed in these accessors, so they hold whatever was last assigned.
        /// </summary>
        public Csla.SmartDate RollupForecastStart
        {
            get { return this.GetProperty(RollupForecastStartProperty); }
            set { this.SetProperty(RollupForecastStartProperty, value); }
        }

        public Csla.SmartDate RollupForecastFinish
        {
            get { return this.GetProperty(RollupForecastFinishProperty); }
            set { this.SetProperty(RollupForecastFinishProperty, value); }
        }

        /// <summary>
        /// The remaining hours, days and FTE are again three independent nullable figures with no
        /// conversion between them.
        /// </summary>
        public decimal? RollupRemainingHours
        {
            get { return this.GetProperty(RollupRemainingHoursProperty); }
            set { this.SetProperty(RollupRemainingHoursProperty, value); }
        }

        public decimal? RollupRemainingDays
        {
            get { return this.GetProperty(RollupRemainingDaysProperty); }
            set { this.SetProperty(RollupRemainingDaysProperty, value); }
        }

        public decimal? RollupRemainingFTE
        {
            get { return this.GetProperty(RollupRemainingFteProperty); }
            set { this.SetProperty(RollupRemainingFteProperty, value); }
        }

        public Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?> OpportunityId
        {
            get { return this.GetProperty(OpportunityIdProperty); }
            set { this.SetProperty(OpportunityIdProperty, value); }
        }

        public bool AllowTaskExpenses
        {
            get { return this.GetProperty(AllowTaskExpensesProperty); }
            set { this.SetProperty(AllowTaskExpensesProperty, value); }
        }

        /// <summary>
        /// Phase and ProposedPhase are two separate nullable identifiers. Assigning ProposedPhase
        /// does not change Phase.
        /// </summary>
        public Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?> Phase
        {
            get { return this.GetProperty(PhaseProperty); }
            set { this.SetProperty(PhaseProperty, value); }
        }

        public bool MSPUpdateStatus
        {
            get { return this.GetProperty(MSpUpdateStatusProperty); }
            set { this.SetProperty(MSpUpdateStatusProperty, value); }
        }

        public Csla.SmartDate RollupLastDate
        {
            get { return this.GetProperty(RollupLastDateProperty); }
            set { this.SetProperty(RollupLastDateProperty, value); }
        }

        public Csla.SmartDate RollupFiscalPeriodLastDate
        {
            get { return this.GetProperty(RollupFiscalPeriodLastDateProperty); }
            set { this.SetProperty(RollupFiscalPeriodLastDateProperty, value); }
        }

        public bool ProjectAllocation
        {
            get { return this.GetProperty(ProjectAllocationProperty); }
            set { this.SetProperty(ProjectAllocationProperty, value); }
        }

        public Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?> ProposedPhase
        {
            get { return this.GetProperty(ProposedPhaseProperty); }
            set { this.SetProperty(ProposedPhaseProperty, value); }
        }

        /// <summary>
        /// The CoMgr and SumMgr flags are six independent booleans. These accessors set no
        /// precedence among them, so any combination of values can be stored.
        /// </summary>
        public bool CoMgrAssignSumTask
        {
            get { return this.GetProperty(CoMgrAssignSumTaskProperty); }
            set { this.SetProperty(CoMgrAssignSumTaskProperty, value); }
        }

        public bool CoMgrAddNewTask
        {
            get { return this.GetProperty(CoMgrAddNewTaskProperty); }
            set { this.SetProperty(CoMgrAddNewTaskProperty, value); }
        }

        public bool CoMgrDeleteTask
        {
            get { return this.GetProperty(CoMgrDeleteTaskProperty); }
            set { this.SetProperty(CoMgrDeleteTaskProperty, value); }
        }

        public bool SumMgrEditTask
        {
            get { return this.GetProperty(SumMgrEditTaskProperty); }
            set { this.SetProperty(SumMgrEditTaskProperty, value); }
        }

        public bool SumMgrAddNewTask
        {
            get { return this.GetProperty(SumMgrAddNewTaskProperty); }
            set { this.SetProperty(SumMgrAddNewTaskProperty, value); }
        }

        public bool SumMgrDeleteTask
        {
            get { return this.GetProperty(SumMgrDeleteTaskProperty); }
            set { this.SetProperty(SumMgrDeleteTaskProperty, value); }
        }

        /// <summary>
        /// CostCenterId is a non-nullable Guid identity, so unlike the Guid? slots it has no null
        /// state.
        /// </summary>
        public Albezo.CommonServices.BO.DataTypes.IdentityField<System.Guid> CostCenterId
        {
            get { return this.GetProperty(CostCenterIdProperty); }
            set { this.SetProperty(CostCenterIdProperty, value); }
        }

        public bool AllowCreateSubProject
        {
            get { return this.GetProperty(AllowCreateSubProjectProperty); }
            set { this.SetProperty(AllowCreateSubProjectProperty, value); }
        }

        public bool DisplaySubProject
        {
            get { return this.GetProperty(DisplaySubProjectProperty); }
            set { this.SetProperty(DisplaySubProjectProperty, value); }
        }

        public bool IncludePlannedInRollup
        {
            get { return this.GetProperty(IncludePlannedInRollupProperty); }
            set { this.SetProperty(IncludePlannedInRollupProperty, value); }
        }

        public bool InheritProjectManager
        {
            get { return this.GetProperty(InheritProjectManagerProperty); }
            set { this.SetProperty(InheritProjectManagerProperty, value); }
        }

        public bool MSPNonWorkingDayNotSync
        {
            get { return this.GetProperty(MSpNonWorkingDayNotSyncProperty); }
            set { this.SetProperty(MSpNonWorkingDayNotSyncProperty, value); }
        }

        /// <summary>
        /// MSPStartDate is stored separately from the planned, baseline and actual start dates.
        /// </summary>
        public Csla.SmartDate MSPStartDate
        {
            get { return this.GetProperty(MSpStartDateProperty); }
            set { this.SetProperty(MSpStartDateProperty, value); }
        }

        public bool SystemNonWorkingDayChanged
        {
            get { return this.GetProperty(SystemNonWorkingDayChangedProperty); }
            set { this.SetProperty(SystemNonWorkingDayChangedProperty, value); }
        }

        public bool DisableRequestRestriction
        {
            get { return this.GetProperty(DisableRequestRestrictionProperty); }
            set { this.SetProperty(DisableRequestRestrictionProperty, value); }
        }

        public string MSPCOMAddinVersion
        {
            get { return this.GetProperty(MSpcomAddinVersionProperty); }
            set { this.SetProperty(MSpcomAddinVersionProperty, value); }
        }

        /// <summary>
        /// BaselineID is a bare Guid? rather than an IdentityField, unlike the other nullable
        /// identifiers, so callers read it as a plain nullable Guid.
        /// </summary>
        public System.Guid? BaselineID
        {
            get { return this.GetProperty(BaselineIdProperty); }
            set { this.SetProperty(BaselineIdProperty, value); }
        }

        public bool AllowCoMgrSaveBaselines
        {
            get { return this.GetProperty(AllowCoMgrSaveBaselinesProperty); }
            set { this.SetProperty(AllowCoMgrSaveBaselinesProperty, value); }
        }

        public bool AllowSumMgrSaveBaselines
        {
            get { return this.GetProperty(AllowSumMgrSaveBaselinesProperty); }
            set { this.SetProperty(AllowSumMgrSaveBaselinesProperty, value); }
        }

        public bool AllowSBLWOUppTSK
        {
            get { return this.GetProperty(AllowSblwoUppTskProperty); }
            set { this.SetProperty(AllowSblwoUppTskProperty, value); }
        }

        /// <summary>
        /// The engagement status and billable flag are held on this project object. Setting them
        /// here changes only this object's values.
        /// </summary>
        public Albezo.CommonServices.BO.DataTypes.IdentityField<string> EngagementStatus
        {
            get { return this.GetProperty(EngagementStatusProperty); }
            set { this.SetProperty(EngagementStatusProperty, value); }
        }

        public bool EngagementBillable
        {
            get { return this.GetProperty(EngagementBillableProperty); }
            set { this.SetProperty(EngagementBillableProperty, value); }
        }

        /// <summary>
        /// AllowPrjMgrBillContact has only a getter, so it cannot be assigned through this
        /// property.
        /// </summary>
        public bool AllowPrjMgrBillContact
        {
            get { return this.GetProperty(AllowPrjMgrBillContactProperty); }
        }

        /// <summary>
        /// AllowProjectOverride is also read-only here, unlike AllowExpenseOveride, which has a
        /// setter.
        /// </summary>
        public bool AllowProjectOverride
        {
            get { return this.GetProperty(AllowProjectOverrideProperty); }
        }

        /// <summary>
        /// Manager Id
        /// </summary>
        public Albezo.CommonServices.BO.DataTypes.IdentityField<Guid> ManagerId
        {
            // ManagerId wraps a non-nullable Guid, so the manager slot has no null state, unlike
            // the nullable approver and contact identifiers.
            get { return this.GetProperty(ManagerIdProperty); }
            set { this.SetProperty(ManagerIdProperty, value); }
        }
        /// <summary>
        /// This get and set pair is written with expression bodies but behaves like the
        /// block-bodied accessors above.
        /// </summary>
        public string FPBillingOfficeDescription { get => this.GetProperty(FPBillingOfficeDescriptionProperty); set => this.SetProperty(FPBillingOfficeDescriptionProperty, value); }
    }
}
