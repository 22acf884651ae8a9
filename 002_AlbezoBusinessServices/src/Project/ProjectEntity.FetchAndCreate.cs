/*
 * Fills a project entity from one data-reader row and builds new project objects with starting
 * values. Fetch copies each result-set column into its registered property through CSLA's
 * LoadProperty. LoadProperty stores values without running business rules or marking the object
 * changed. The DataPortal_Create overloads cover three starts: a plain new project, a project for
 * a given customer, or a project for a given engagement whose customer and flags are looked up.
 * Each overload runs InitializeReferenceTypeProperties first and ends with
 * BusinessRules.CheckRules, so the rules judge the finished starting state.
 */
using System;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;

namespace Albezo.BusinessServices.Project
{
    public partial class ProjectEntity : CPBusinessBase<ProjectEntity>, IPNDMetadata
    {
        #region Private Items

        /// <summary>
        /// Reads only the row the reader is already on, since the method never calls Read. Every
        /// column name here must exist in the result set the caller supplies. Because all values go
        /// through LoadProperty, a fetched object does not run its rules or count as changed just
        /// from being loaded.
        /// </summary>
        private void Fetch(CPSafeDataReader reader)
        {
            // GetIdentityField builds one IdentityField from an id column plus the listed name
            // columns. This one property therefore carries both the key and its display names.
            LoadProperty<IdentityField<Guid>>(CustomerIdProperty, reader.GetIdentityField("CustomerId", "CustomerName", "AltCName", "CustomerFullName"));
            LoadProperty<IdentityField<Guid>>(EngagementIdProperty, reader.GetIdentityField("EngagementId", "EngagementName", "AltEName", "EngagementFullName"));
            LoadProperty<Guid>(ProjectIdProperty, reader.GetGuid("ProjectId"));
            LoadProperty<String>(NameProperty, reader.GetString("Name"));
            LoadProperty<String>(DescriptionProperty, reader.GetString("Description"));
            LoadProperty<String>(UserDefinedProjectIdProperty, reader.GetString("UserDefinedProjectId"));
            LoadProperty(BillableProperty, reader.GetBoolean("Billable"));
            LoadProperty(AllowExpenseOverideProperty, reader.GetBoolean("AllowExpenseOveride"));
            LoadProperty(ProjectPriorityProperty, reader.GetDecimal("ProjectPriority"));
            // GetCodeField pairs a code column with its description column in an
            // IdentityField<string>, the form used for type and status codes.
            LoadProperty<IdentityField<string>>(ProjectTypeProperty, reader.GetCodeField("ProjectType", "ProjectTypeDesc"));
            LoadProperty<IdentityField<string>>(ProjectStatusProperty, reader.GetCodeField("ProjectStatus", "ProjectStatusDesc"));
            LoadProperty(BaselineStartProperty, reader.GetSmartDate("BaselineStart"));
            LoadProperty(BaselineFinishProperty, reader.GetSmartDate("BaselineFinish"));
            // GetNullableDecimal lets this property hold null straight from the column. Properties
            // below whose values come from GetDecimal cast to Decimal? only to match the nullable
            // property type.
            LoadProperty(BaselineHoursProperty, reader.GetNullableDecimal("BaselineHours"));
            LoadProperty(PlannedStartProperty, reader.GetSmartDate("PlannedStart"));
            LoadProperty(PlannedFinishProperty, reader.GetSmartDate("PlannedFinish"));
            // The three planned-effort columns each go to their own property, one per unit. Which
            // unit applies is loaded later from the PNDUnitUsed column into PNDUnitType.
            LoadProperty(PndhPlannedUnitProperty, reader.GetDecimal("PlannedHours"));
            LoadProperty(PnddPlannedUnitProperty, reader.GetDecimal("PlannedDays"));
            LoadProperty(PndfPlannedUnitProperty, reader.GetDecimal("PlannedFTE"));
            LoadProperty(ActualStartProperty, reader.GetSmartDate("ActualStart"));
            LoadProperty(ActualFinishProperty, reader.GetSmartDate("ActualFinish"));
            LoadProperty(ActualHoursProperty, reader.GetNullableDecimal("ActualHours"));
            // The casts on the budget columns here and on the Rev columns further down adapt the
            // GetDecimal result to the nullable property type.
            LoadProperty(LabourBudgetProperty, (Decimal?)reader.GetDecimal("LabourBudget"));
            LoadProperty(ExpenseBudgetProperty, (Decimal?)reader.GetDecimal("ExpenseBudget"));
            LoadProperty(OtherExpenseBudgetProperty, (Decimal?)reader.GetDecimal("OtherExpenseBudget"));
            LoadProperty<Csla.SmartDate>(FirstStatusProperty, reader.GetSmartDate("FirstStatus"));
            LoadProperty(StatusFrequencyProperty, reader.GetInt16("StatusFrequency"));
            // MSP_ProjectID uses GetNullableInt32. The next line instead casts a GetInt32 result
            // to int?.
            LoadProperty(MSpProjectIdProperty, reader.GetNullableInt32("MSP_ProjectID"));
            LoadProperty(SubProjectOrderProperty, (int?)reader.GetInt32("SubProjectOrder"));
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
            LoadProperty<IdentityField<Guid>>(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName", "CreatedByFullName"));
            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            // UpdatedBy uses the nullable identity reader because the property type is
            // IdentityField<Guid?>. CreatedBy above uses the non-nullable form.
            LoadProperty<IdentityField<Guid?>>(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName", "UpdatedByFullName"));
            LoadProperty(DeletedProperty, reader.GetBoolean("Deleted"));
            LoadProperty(AllowTransferProperty, reader.GetBoolean("AllowTransfer"));
            LoadProperty(RRChgProperty, reader.GetBoolean("RRChg"));
            LoadProperty(RRExpChgProperty, reader.GetBoolean("RRExpChg"));
            LoadProperty(RevPrevProperty, (Decimal?)reader.GetDecimal("RevPrev"));
            LoadProperty(RevPrevDateProperty, reader.GetSmartDate("RevPrevDate"));
            LoadProperty(RevTentProperty, (Decimal?)reader.GetDecimal("RevTent"));
            LoadProperty(RevRecProperty, (Decimal?)reader.GetDecimal("RevRec"));
            LoadProperty(RevRecDateProperty, reader.GetSmartDate("RevRecDate"));
            LoadProperty(RevAdjProperty, (Decimal?)reader.GetDecimal("RevAdj"));
            LoadProperty(SecondLevelApprovalProperty, reader.GetBoolean("SecondLevelApproval"));
            // The approver fields pass three columns: an id, a name and an alternate name. The
            // calls in this method pass between one and three name columns after the id column.
            LoadProperty<IdentityField<Guid?>>(SecondLevelApprovalIdProperty, reader.GetNullableIdentityField("SecondLevelApprovalId", "SecondLevelApproverName", "SecondLevelApproverAlternateName"));
            LoadProperty<IdentityField<Guid?>>(AltSecondLevelApprovalIdProperty, reader.GetNullableIdentityField("AltSecondLevelApprovalId", "AltSecondLevelApproverName", "AltSecondLevelApprovalAlternateName"));
            LoadProperty(AlternateNameProperty, reader.GetString("AlternateName"));
            LoadProperty(FullNameProperty, reader.GetString("FullName"));
            LoadProperty<IdentityField<Guid?>>(ProjectContactIdProperty, reader.GetNullableIdentityField("ProjectContactId", "ProjectContactName"));
            LoadProperty<IdentityField<Guid?>>(BillingContactIdProperty, reader.GetNullableIdentityField("BillingContactId", "BillingContactName"));
            LoadProperty(DisplayMspwbsProperty, reader.GetBoolean("DisplayMSP_WBS"));
            // The binary column is read through the reader's indexer and cast to byte[], not
            // through a typed getter like the other columns.
            LoadProperty(MSpAttachmentProjectProperty, (byte[])reader["MSP_AttachmentProject"]);
            LoadProperty<IdentityField<Guid?>>(CPProjectTypeProperty, reader.GetNullableIdentityField("CPProjectType", "CPProjectTypeName"));
            LoadProperty(ProjectValueProperty, reader.GetDecimal("ProjectValue"));
            LoadProperty(CurrencyProperty, reader.GetString("Currency"));
            LoadProperty(CurrencyDescriptionProperty, reader.GetString("CurrencyDescription"));
            LoadProperty(ObsProperty, reader.GetString("Obs"));
            LoadProperty(LcidProperty, reader.GetInt16("Lcid"));
            LoadProperty(MSpOfflineProperty, reader.GetBoolean("MSP_Offline"));
            LoadProperty<IdentityField<Guid?>>(DelegateTimeApproverIdProperty, reader.GetNullableIdentityField("DelegateTimeApproverId", "DelegateTimeApproverName"));
            LoadProperty<IdentityField<Guid?>>(DelegateAltTimeApproverIdProperty, reader.GetNullableIdentityField("DelegateAltTimeApproverId", "DelegateAltTimeApproverName"));
            LoadProperty(TimeApprovalDelegatedProperty, reader.GetBoolean("TimeApprovalDelegated"));
            LoadProperty(AltTimeApproverDelegatedProperty, reader.GetBoolean("AltTimeApproverDelegated"));
            // WorkPerformedFor is loaded as a non-nullable IdentityField<Guid>, unlike the
            // nullable approver and contact identities around it.
            LoadProperty<IdentityField<Guid>>(WorkPerformedForProperty, reader.GetIdentityField("WorkPerformedFor", "WorkPerformedForName", "WorkPerformedForAlternateName"));
            LoadProperty(UserMetaTagsProperty, reader.GetString("UserMetaTags"));
            LoadProperty(SystemMetaTagsProperty, reader.GetString("SystemMetaTags"));
            LoadProperty(AvailToGuestProperty, reader.GetBoolean("AvailToGuest"));
            LoadProperty(CriticalPathProperty, reader.GetBoolean("CriticalPath"));
            LoadProperty(RevTentExpProperty, (Decimal?)reader.GetDecimal("RevTentExp"));
            LoadProperty(RevRecExpProperty, (Decimal?)reader.GetDecimal("RevRecExp"));
            LoadProperty(RevAdjTimeProperty, (Decimal?)reader.GetDecimal("RevAdjTime"));
            LoadProperty(RevAdjExpProperty, (Decimal?)reader.GetDecimal("RevAdjExp"));
            LoadProperty(RollupForecastStartProperty, reader.GetSmartDate("RollupForecastStart"));
            LoadProperty(RollupForecastFinishProperty, reader.GetSmartDate("RollupForecastFinish"));
            LoadProperty(RollupRemainingHoursProperty, reader.GetNullableDecimal("RollupRemainingHours"));
            LoadProperty<IdentityField<Guid?>>(OpportunityIdProperty, reader.GetNullableIdentityField("OpportunityId", "OpportunityName", "AltOppName", "OpportunityFullName"));
            LoadProperty(AllowTaskExpensesProperty, reader.GetBoolean("AllowTaskExpenses"));
            LoadProperty<IdentityField<Guid?>>(PhaseProperty,reader.GetNullableIdentityField("Phase", "PhaseDesc"));
            LoadProperty(MSpUpdateStatusProperty, reader.GetBoolean("MSP_UpdateStatus"));
            LoadProperty(RollupLastDateProperty, reader.GetSmartDate("RollupLastDate"));
            LoadProperty(RollupFiscalPeriodLastDateProperty, reader.GetSmartDate("RollupFiscalPeriodLastDate"));
            LoadProperty(ProjectAllocationProperty, reader.GetBoolean("ProjectAllocation"));
            LoadProperty<IdentityField<Guid?>>(ProposedPhaseProperty, reader.GetNullableIdentityField("ProposedPhase", "ProposedPhaseDesc"));
            LoadProperty(CoMgrAssignSumTaskProperty, reader.GetBoolean("CoMgrAssignSumTask"));
            LoadProperty(CoMgrAddNewTaskProperty, reader.GetBoolean("CoMgrAddNewTask"));
            LoadProperty(CoMgrDeleteTaskProperty, reader.GetBoolean("CoMgrDeleteTask"));
            LoadProperty(SumMgrEditTaskProperty, reader.GetBoolean("SumMgrEditTask"));
            LoadProperty(SumMgrAddNewTaskProperty, reader.GetBoolean("SumMgrAddNewTask"));
            LoadProperty(SumMgrDeleteTaskProperty, reader.GetBoolean("SumMgrDeleteTask"));
            // CostCenterId pairs only an id column with a single name column.
            LoadProperty<IdentityField<Guid>>(CostCenterIdProperty, reader.GetIdentityField("CostCenterId", "CostCenterName"));
            LoadProperty(AllowCreateSubProjectProperty, reader.GetBoolean("AllowCreateSubProject"));
            LoadProperty(DisplaySubProjectProperty, reader.GetBoolean("DisplaySubProject"));
            LoadProperty(IncludePlannedInRollupProperty, reader.GetBoolean("IncludePlannedInRollup"));
            LoadProperty(InheritProjectManagerProperty, reader.GetBoolean("InheritProjectManager"));
            LoadProperty(MSpNonWorkingDayNotSyncProperty, reader.GetBoolean("MSPNonWorkingDayNotSync"));
            LoadProperty(MSpStartDateProperty, reader.GetSmartDate("MSPStartDate"));
            LoadProperty(SystemNonWorkingDayChangedProperty, reader.GetBoolean("SystemNonWorkingDayChanged"));
            LoadProperty(DisableRequestRestrictionProperty, reader.GetBoolean("DisableRequestRestriction"));
            LoadProperty(MSpcomAddinVersionProperty, reader.GetString("MSPCOMAddinVersion"));
            LoadProperty(BaselineIdProperty, reader.GetGuid("BaselineID"));
            LoadProperty(AllowCoMgrSaveBaselinesProperty, reader.GetBoolean("AllowCoMgrSaveBaselines"));
            LoadProperty(AllowSumMgrSaveBaselinesProperty, reader.GetBoolean("AllowSumMgrSaveBaselines"));
            LoadProperty(AllowSblwoUppTskProperty, reader.GetBoolean("AllowSBLWOUppTSK"));
            // The engagement's status and billable flag are read from the project row. The
            // billable flag comes from the column named EB.
            LoadProperty<IdentityField<string>>(EngagementStatusProperty, reader.GetCodeField("EngagementStatus", "EngagementStatusDesc"));
            LoadProperty(EngagementBillableProperty, reader.GetBoolean("EB"));
            LoadProperty(AllowPrjMgrBillContactProperty, reader.GetBoolean("AllowPrjMgrBillCont"));
            // The column name here is spelled AllowProjectOveride and must stay that way to match
            // the result set, whatever the property is called.
            LoadProperty(AllowProjectOverrideProperty, reader.GetBoolean("AllowProjectOveride"));
            LoadProperty<IdentityField<Guid>>(ManagerIdProperty, reader.GetIdentityField("ManagerId", "ManagerName", "ManagerAlternateName", "ManagerFullName"));
            LoadProperty(FPBillingOfficeIdProperty, reader.GetGuid("FPBillingOfficeId"));
            LoadProperty(FPBillingOfficeDescriptionProperty, reader.GetString("FPBillingOfficeDescription"));
            LoadProperty(AwardedToCompetitorIdProperty, reader.GetGuid("AwardedToCompetitorId"));
            LoadProperty(EnableProjectTimeApprovalProperty, reader.GetBoolean("EnableProjectTimeApproval"));
            LoadProperty(RequestAccessProperty, reader.GetBoolean("RequestAccess"));
            LoadProperty(EngAvailOnRequestProperty, reader.GetBoolean("EngAvailOnRequest"));
            // UseAddress is read as an Int32. Three address blocks follow (business, home, other),
            // each with its own lines, city, province, country and postal code.
            LoadProperty(UseAddressProperty, reader.GetInt32("UseAddress"));
            LoadProperty(BusinessAddressProperty, reader.GetString("BusinessAddress"));
            LoadProperty(BusinessAddressLine2Property, reader.GetString("BusinessAddressLine2"));
            LoadProperty(BusinessAddressLine3Property, reader.GetString("BusinessAddressLine3"));
            LoadProperty(BusinessCityProperty, reader.GetString("BusinessCity"));
            // Provinces load as Guid identity fields carrying a name and an abbreviation, while
            // countries load as code fields with a description.
            LoadProperty<IdentityField<Guid>>(BusinessProvinceProperty, reader.GetIdentityField("BusinessProvince", "BusinessProvinceName", "BusinessProvinceAbbr"));
            LoadProperty(BusinessCountryIdProperty, reader.GetCodeField("BusinessCountry", "BusCountryDesc"));
            LoadProperty(BusinessPostalProperty, reader.GetString("BusinessPostal"));
            LoadProperty(HomeAddressProperty, reader.GetString("HomeAddress"));
            LoadProperty(HomeAddressLine2Property, reader.GetString("HomeAddressLine2"));
            LoadProperty(HomeAddressLine3Property, reader.GetString("HomeAddressLine3"));
            LoadProperty(HomeCityProperty, reader.GetString("HomeCity"));
            LoadProperty<IdentityField<Guid>>(HomeProvinceProperty, reader.GetIdentityField("HomeProvince", "HomeProvinceName", "HomeProvinceAbbr"));
            LoadProperty(HomeCountryIdProperty, reader.GetCodeField("HomeCountry", "HomeCountryDesc"));
            LoadProperty(HomePostalProperty, reader.GetString("HomePostal"));
            LoadProperty(OtherAddressProperty, reader.GetString("OtherAddress"));
            LoadProperty(OtherAddressLine2Property, reader.GetString("OtherAddressLine2"));
            LoadProperty(OtherAddressLine3Property, reader.GetString("OtherAddressLine3"));
            LoadProperty(OtherCityProperty, reader.GetString("OtherCity"));
            LoadProperty<IdentityField<Guid>>(OtherProvinceProperty, reader.GetIdentityField("OtherProvince", "OtherProvinceName", "OtherProvinceAbbr"));
            LoadProperty(OtherCountryIdProperty, reader.GetCodeField("OtherCountry", "OtherCountryDesc"));
            LoadProperty(OtherPostalProperty, reader.GetString("OtherPostal"));
            // The budget id, its sharing flags and its creator are read from the same row as the
            // project.
            LoadProperty(BudgetIdProperty, reader.GetGuid("BudgetId"));
            LoadProperty(AllowEditToAllProperty, reader.GetBoolean("AllowEditToAll"));
            LoadProperty(AvailableToAllProperty, reader.GetBoolean("AvailableToAll"));
            LoadProperty(BudgetCreatedByProperty, reader.GetGuid("BudgetCreatedBy"));
            LoadProperty(PNDUnitTypeProperty, reader.GetString("PNDUnitUsed"));

            // These are the day and FTE counterparts of the baseline, actual and remaining hour
            // values loaded earlier. All of them keep nulls through GetNullableDecimal.
            LoadProperty(BaselineDaysProperty, reader.GetNullableDecimal("BaselineDays"));
            LoadProperty(BaselineFteProperty, reader.GetNullableDecimal("BaselineFTE"));
            LoadProperty(ActualDaysProperty, reader.GetNullableDecimal("ActualDays"));
            LoadProperty(ActualFteProperty, reader.GetNullableDecimal("ActualFTE"));
            LoadProperty(RollupRemainingDaysProperty, reader.GetNullableDecimal("RollupRemainingDays"));
            LoadProperty(RollupRemainingFteProperty, reader.GetNullableDecimal("RollupRemainingFTE"));
            LoadProperty(ForceProjectStatusProperty, reader.GetBoolean("ForceProjectStatus"));
            LoadProperty(EngagementSplitBillingProperty, reader.GetBoolean("SplitBilling"));

            // WorkingDays and ConversionToDay are read as non-nullable numbers, unlike the
            // nullable day and FTE totals above.
            LoadProperty(WorkingDaysProperty, reader.GetInt32("WorkingDays"));
            LoadProperty(ConversionToDayProperty, reader.GetDecimal("ConversionToDay"));

            // The six restriction flags split into three levels (time, task, task assignment),
            // with one dates flag and one efforts flag per level.
            LoadProperty(RestrictTimePlannedDatesProperty, reader.GetBoolean("RestrictTimePlannedDates"));
            LoadProperty(RestrictTimePlannedEffortsProperty, reader.GetBoolean("RestrictTimePlannedEfforts"));
            LoadProperty(RestrictTaskPlannedDatesProperty, reader.GetBoolean("RestrictTaskPlannedDates"));
            LoadProperty(RestrictTaskPlannedEffortsProperty, reader.GetBoolean("RestrictTaskPlannedEfforts"));
            LoadProperty(RestrictTaskAssignmentPlannedDatesProperty, reader.GetBoolean("RestrictTaskAssignmentPlannedDates"));
            LoadProperty(RestrictTaskAssignmentPlannedEffortsProperty, reader.GetBoolean("RestrictTaskAssignmentPlannedEfforts"));

            // The flag is read once and loaded into two properties, so both hold the same database
            // value right after a fetch. The second keeps that fetched value even if the first is
            // changed later.
            bool isServiceSchedulerEnabled = reader.GetBoolean("ServiceSchedulerEnabled");
            LoadProperty(ServiceSchedulerEnabledProperty, isServiceSchedulerEnabled);
            LoadProperty(OriginalServiceSchedulerEnabledProperty, isServiceSchedulerEnabled);
            
            LoadProperty(ProjectTeamEnabledProperty, reader.GetBoolean("ProjectTeamEnabled"));
            LoadProperty(SyncProjectPlaceProperty, reader.GetBoolean("SyncProjectPlace"));
            // PPWorkspaceId and PPWorkspaceLink are plain strings loaded after the
            // SyncProjectPlace flag.
            LoadProperty(PPWorkspaceIdProperty, reader.GetString("PPWorkspaceId"));
            LoadProperty(PPWorkspaceLinkProperty, reader.GetString("PPWorkspaceLink"));
        }

        #endregion

        #region Data Access - specific data fetch parameters

        /// <summary>
        /// Loads a default object. This method is called
        /// by CPB when CPB.Create is called.
        /// </summary>
        [RunLocal]
        protected override void DataPortal_Create()
        {
            // Passes a freshly generated id to the CriteriaNewProject overload, so a create
            // without criteria gets the same defaults as one with criteria. RunLocal makes the
            // CSLA data portal run this method in the calling process.
            DataPortal_Create(new CriteriaNewProject(Guid.NewGuid()));
        }

        /// <summary>
        /// The CSLA data portal picks among the DataPortal_Create overloads by the criteria
        /// object's type. This overload takes the project id from the criteria, so the caller can
        /// know the id before the object exists.
        /// </summary>
        protected void DataPortal_Create(CriteriaNewProject criteria)
        {
            // Runs before any other load, as in each overload here. The values loaded after it
            // therefore land on properties that are already set up.
            InitializeReferenceTypeProperties();
            LoadProperty(ProjectIdProperty, criteria.NewProjectId);
            // Both flags are set to false before SetDefaultForNew runs, so that call can still
            // replace them.
            LoadProperty(ForceProjectStatusProperty, false);
            LoadProperty(EngagementSplitBillingProperty, false);
            SetDefaultForNew();
            // LoadProperty does not run rules, so this call is what evaluates validation over the
            // id and defaults just loaded. Without it, the new object's broken-rule state would
            // not reflect its starting values.
            this.BusinessRules.CheckRules();
        }

        /// <summary>
        /// Used when a project is started from a customer. The id is generated here rather than
        /// taken from the criteria.
        /// </summary>
        protected void DataPortal_Create(CriteriaCreateFromCust criteria)
        {

            InitializeReferenceTypeProperties();
            LoadProperty(ProjectIdProperty, Guid.NewGuid());
            SetDefaultForNew();

            // The customer's display name comes from GetDescriptionCommand.GetEntityName, called
            // with the code "CUS" and the customer id as a string. Its Description becomes the
            // name half of the IdentityField, so each create of this kind performs that lookup.
            LoadProperty<IdentityField<Guid>>(CustomerIdProperty,
                     new IdentityField<Guid>(criteria.CustomerId, CommonServices.Shared.CommandObjects.GetDescriptionCommand.GetEntityName("CUS", criteria.CustomerId.ToString()).Description));
            // Loaded after SetDefaultForNew, so these false values replace anything that call set
            // for the two flags.
            LoadProperty(ForceProjectStatusProperty, false);
            LoadProperty(EngagementSplitBillingProperty, false);
            this.BusinessRules.CheckRules();
        }

        /// <summary>
        /// Used when a project is started from an engagement. Besides the engagement itself, the
        /// customer and two flags are copied from it.
        /// </summary>
        protected void DataPortal_Create(CriteriaCreateFromEng criteria)
        {

            InitializeReferenceTypeProperties();
            SetDefaultForNew();
            LoadProperty(ProjectIdProperty, Guid.NewGuid());

            // The engagement name is looked up the same way as the customer name in the overload
            // above, with the code "ENG" and the engagement id as a string.
            LoadProperty<IdentityField<Guid>>(EngagementIdProperty,
                     new IdentityField<Guid>(criteria.EngagementId,
                         CommonServices.Shared.CommandObjects.GetDescriptionCommand.GetEntityName("ENG", criteria.EngagementId.ToString()).Description));

            // A single GetEngCustomer result supplies the customer id and name plus the
            // engagement's force-status and split-billing flags. The new project takes these
            // instead of the fixed false values the other overloads load.
            EngCustomerResult engCustomerResult = GetEngCustomer(criteria.EngagementId.ToString());
            LoadProperty<IdentityField<Guid>>(CustomerIdProperty,
                     new IdentityField<Guid>(engCustomerResult.custId, engCustomerResult.custName));
            LoadProperty(ForceProjectStatusProperty, engCustomerResult.forcePrjStatus);
            LoadProperty(EngagementSplitBillingProperty, engCustomerResult.engSplitBilling);

            // Runs after the engagement, customer and inherited flags are all loaded, so the rules
            // see the project as it relates to its engagement.
            this.BusinessRules.CheckRules();
        }
        #endregion
    }
}
