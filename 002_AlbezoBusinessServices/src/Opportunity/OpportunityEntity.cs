/*
 * An editable CSLA business object for a sales opportunity, holding its fields, validation rules
 * and database access. Static factory methods go through the data portal to one DataPortal_Create
 * overload per criteria class, or to DataPortal_Fetch; each reads stored-procedure result sets in
 * a fixed order, then snapshots original values and runs all rules. Insert and update write the
 * row with parameterized SQL and then, in the same transaction, request links, worksheet items,
 * history entries and child lists, rolling back on any error. Worksheet changes reported by the
 * database collect in _demandChanges and are published after a successful update, and after a
 * delete when services were loaded.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Linq;
using System.Text;
using System.Web;
using Albezo.BusinessServices.Publishers;
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.BusinessServices.Shared;
using Albezo.BusinessServices.TeamFolder;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.DbCache;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.Locking;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.Shared;
using CommandObjects = Albezo.CommonServices.Shared.CommandObjects;
using Albezo.CommonServices.Shared.CommandObjects;
using Csla;
using Csla.Core;
using Csla.Rules;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.Opportunity
{
	/// <summary>
	/// Read/Write business object for OpportunityEntity. It contains properties, business rules and data access mechanisms.
	/// </summary>
	[Serializable()]
	public partial class OpportunityEntity : CPBusinessBase<OpportunityEntity>, IRecordLock, IChangeTracking, IPropertyTracking, IMetadata
	{
		#region Fields

		/// <summary>
		/// Set to true by PropertyHasChanged when FFNum, SNum, ENum or PNum change; while it is
		/// true, SaveCopyAllocationsRule asks the database whether the chosen copy periods are
		/// available. It is a plain field rather than a registered property, so setting it does not
		/// mark the object changed.
		/// </summary>
		private bool changeRule_Changed;
		/// <summary>
		/// Delimiter1 separates the fields of a history trace and Delimiter2 sits between each
		/// label and its value, giving strings like label|2||value|1||label|2||value.
		/// </summary>
		private const string Delimiter1 = "|1||";
		private const string Delimiter2 = "|2||";
		private const string Delimiter3 = "|3||";
		private const string Delimiter4 = "|4||";

		#endregion

		#region Property Registrations

		/// <summary>
		/// Every registration takes its name from the lambda; PropertyHasChanged and the rule
		/// classes compare property names with these, so renaming a property changes which branch
		/// or rule runs.
		/// </summary>
		public static readonly PropertyInfo<bool> bFPChangedProperty = RegisterProperty<bool>(c => c.bFPChanged);
		public static readonly PropertyInfo<bool> bSaveServicesProperty = RegisterProperty<bool>(c => c.bSaveServices);
		public static readonly PropertyInfo<bool> bSaveFixedFeesProperty = RegisterProperty<bool>(c => c.bSaveFixedFees);
		public static readonly PropertyInfo<bool> bSaveExpensesProperty = RegisterProperty<bool>(c => c.bSaveExpenses);
		public static readonly PropertyInfo<bool> bSaveProductsProperty = RegisterProperty<bool>(c => c.bSaveProducts);
		public static readonly PropertyInfo<bool> bSaveAssociationsProperty = RegisterProperty<bool>(c => c.bSaveAssociations);
		/// <summary>
		/// Loaded from the same Status columns as StatusProperty in Fetch, so it keeps the loaded
		/// status while Status is edited; SetupPropertyTracking copies it into OriginalValues.
		/// </summary>
		public static readonly PropertyInfo<IdentityField<Guid?>> OriginalStatusProperty = RegisterProperty<IdentityField<Guid?>>(c => c.OriginalStatus);
		public static readonly PropertyInfo<bool> AllFiscalPeriodsProperty = RegisterProperty<bool>(c => c.AllFiscalPeriods);
		public static readonly PropertyInfo<Guid?> SourceOpportunityIdProperty = RegisterProperty<Guid?>(c => c.SourceOpportunityId);
		public static readonly PropertyInfo<int?> FFNumProperty = RegisterProperty<int?>(c => c.FFNum);
		public static readonly PropertyInfo<int?> SNumProperty = RegisterProperty<int?>(c => c.SNum);
		public static readonly PropertyInfo<int?> ENumProperty = RegisterProperty<int?>(c => c.ENum);
		public static readonly PropertyInfo<int?> PNumProperty = RegisterProperty<int?>(c => c.PNum);
		public static readonly PropertyInfo<bool> bEditPastPeriodsProperty = RegisterProperty<bool>(c => c.bEditPastPeriods);
		public static readonly PropertyInfo<IdentityField<Guid?>> RequestIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.RequestId);
		public static readonly PropertyInfo<IdentityField<Guid>> CustomerIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.CustomerId);
		public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(p => p.OpportunityId);
		public static readonly PropertyInfo<string> NameProperty = RegisterProperty<string>(p => p.Name);
		public static readonly PropertyInfo<string> DescriptionProperty = RegisterProperty<string>(p => p.Description);
		public static readonly PropertyInfo<IdentityField<Guid?>> SalesRepIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.SalesRepId);
		public static readonly PropertyInfo<IdentityField<Guid?>> PrimaryContactIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.PrimaryContactId);
		public static readonly PropertyInfo<IdentityField<Guid?>> OpportunityTypeProperty = RegisterProperty<IdentityField<Guid?>>(p => p.OpportunityType);
		public static readonly PropertyInfo<IdentityField<Guid?>> StatusProperty = RegisterProperty<IdentityField<Guid?>>(p => p.Status);
		public static readonly PropertyInfo<decimal?> ProbabilityProperty = RegisterProperty<decimal?>(p => p.Probability);
		public static readonly PropertyInfo<bool> IncludeInForecastProperty = RegisterProperty<bool>(p => p.IncludeInForecast);
		public static readonly PropertyInfo<decimal?> RevenueForecastProperty = RegisterProperty<decimal?>(p => p.RevenueForecast);
		public static readonly PropertyInfo<SmartDate> InitialCloseProperty = RegisterProperty<SmartDate>(p => p.InitialClose);
		/// <summary>
		/// Holds the revised close read at load time, from the same column as RevisedCloseProperty,
		/// for comparison when the update trace is built.
		/// </summary>
		public static readonly PropertyInfo<SmartDate> OriginalRevisedCloseProperty = RegisterProperty<SmartDate>(c => c.OriginalRevisedClose);
		public static readonly PropertyInfo<SmartDate> RevisedCloseProperty = RegisterProperty<SmartDate>(p => p.RevisedClose);
		public static readonly PropertyInfo<SmartDate> ActualCloseProperty = RegisterProperty<SmartDate>(p => p.ActualClose);
		public static readonly PropertyInfo<bool> AvailableToAllProperty = RegisterProperty<bool>(p => p.AvailableToAll);
		/// <summary>
		/// Set in Fetch to the outcome name derived from the loaded flags ("Lost", "Won",
		/// "NoDecision", "Other" or empty) and compared with the current flags when an update is
		/// traced.
		/// </summary>
		public static readonly PropertyInfo<string> OriginalOutcomeProperty = RegisterProperty<string>(c => c.OriginalOutcome);
		public static readonly PropertyInfo<bool> OutcomeWonProperty = RegisterProperty<bool>(p => p.OutcomeWon);
		public static readonly PropertyInfo<bool> OutcomeLostProperty = RegisterProperty<bool>(p => p.OutcomeLost);
		public static readonly PropertyInfo<bool> OutcomeNoDecisionProperty = RegisterProperty<bool>(p => p.OutcomeNoDecision);
		public static readonly PropertyInfo<bool> OutcomeOtherProperty = RegisterProperty<bool>(p => p.OutcomeOther);
		public static readonly PropertyInfo<IdentityField<Guid?>> AwardedToCompetitorIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.AwardedToCompetitorId);
		public static readonly PropertyInfo<string> OutcomeDescriptionProperty = RegisterProperty<string>(p => p.OutcomeDescription);
		public static readonly PropertyInfo<string> OpportunityCurrencyProperty = RegisterProperty<string>(p => p.OpportunityCurrency);
		public static readonly PropertyInfo<string> OpportunityCurrencyDescriptionProperty = RegisterProperty<string>(p => p.OpportunityCurrencyDescription);
		public static readonly PropertyInfo<IdentityField<Guid?>> CampaignIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.CampaignId);
		public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
		public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);
		public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
		public static readonly PropertyInfo<IdentityField<Guid?>> UpdatedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.UpdatedBy);
		public static readonly PropertyInfo<bool> DeletedProperty = RegisterProperty<bool>(p => p.Deleted);
		public static readonly PropertyInfo<IdentityField<Guid?>> BillingOfficeIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.BillingOfficeId);
		public static readonly PropertyInfo<IdentityField<string>> BillingTypeProperty = RegisterProperty<IdentityField<string>>(p => p.BillingType);
		public static readonly PropertyInfo<string> AlternateNameProperty = RegisterProperty<string>(p => p.AlternateName);
		public static readonly PropertyInfo<string> FullNameProperty = RegisterProperty<string>(p => p.FullName);
		public static readonly PropertyInfo<short> LcidProperty = RegisterProperty<short>(p => p.Lcid);
		public static readonly PropertyInfo<bool> LockBudgetProperty = RegisterProperty<bool>(p => p.LockBudget);
		public static readonly PropertyInfo<IdentityField<Guid?>> OpportunityPriorityProperty = RegisterProperty<IdentityField<Guid?>>(p => p.OpportunityPriority);
		public static readonly PropertyInfo<IdentityField<Guid?>> ProductProperty = RegisterProperty<IdentityField<Guid?>>(p => p.Product);
		public static readonly PropertyInfo<IdentityField<Guid>> FPBillingOfficeIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.FPBillingOfficeId);
		public static readonly PropertyInfo<IdentityField<Guid>> StaffingWorkgroupIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.StaffingWorkgroupId);
		public static readonly PropertyInfo<IdentityField<Guid>> CostCenterIdProperty = RegisterProperty<IdentityField<Guid>>(p => p.CostCenterId);
		public static readonly PropertyInfo<bool> FromUIProperty = RegisterProperty<bool>(p => p.FromUI);
		/// <summary>
		/// Has only a getter; its value comes from Fetch, where a CustAccess column of 1 gives true
		/// and any other number false.
		/// </summary>
		public static readonly PropertyInfo<bool> CustAccessProperty = RegisterProperty<bool>(c => c.CustAccess);
		/// <summary>
		/// Attachments and team folders are not read by Fetch; their getters load them on first
		/// access.
		/// </summary>
		public static readonly PropertyInfo<KnowledgeManagementAttachmentList> AttachmentsProperty = RegisterProperty<KnowledgeManagementAttachmentList>(p => p.Attachments);
		public static readonly PropertyInfo<TeamFolderEntityList> TeamFoldersProperty = RegisterProperty<TeamFolderEntityList>(p => p.TeamFolders);
		public static readonly PropertyInfo<WrkFixedFeesEntityList> FixedFeesProperty = RegisterProperty<WrkFixedFeesEntityList>(c => c.FixedFees);
		public static readonly PropertyInfo<WrkServiceEntityList> ServicesProperty = RegisterProperty<WrkServiceEntityList>(c => c.Services);
		public static readonly PropertyInfo<WrkDetailEntityList> DetailsProperty = RegisterProperty<WrkDetailEntityList>(c => c.Details);
		public static readonly PropertyInfo<WrkBudgetInfoList> BudgetInfosProperty = RegisterProperty<WrkBudgetInfoList>(c => c.BudgetInfos);
		public static readonly PropertyInfo<WrkExpenseEntityList> ExpensesProperty = RegisterProperty<WrkExpenseEntityList>(c => c.Expenses);
		public static readonly PropertyInfo<SalesTeamEntityList> SalesTeamsProperty = RegisterProperty<SalesTeamEntityList>(c => c.SalesTeams);
		public static readonly PropertyInfo<OpportunityAvailableToEntityList> AvailableToListProperty = RegisterProperty<OpportunityAvailableToEntityList>(c => c.AvailableToList);
		public static readonly PropertyInfo<string> HistoryCommentProperty = RegisterProperty<string>(c => c.HistoryComment);
		public static readonly PropertyInfo<OpportunityCustomerHistoryEntityList> CustomerHistoryProperty = RegisterProperty<OpportunityCustomerHistoryEntityList>(c => c.CustomerHistory);
		public static readonly PropertyInfo<StatusHistoryEntityList> StatusHistoryProperty = RegisterProperty<StatusHistoryEntityList>(c => c.StatusHistory);
		public static readonly PropertyInfo<CompetitorEntityList> CompetitorsProperty = RegisterProperty<CompetitorEntityList>(c => c.Competitors);

		#endregion

		#region Properties

		/// <summary>
		/// Flag indicating whether the office flag is changed.
		/// </summary>
		public bool bFPChanged
		{
			// Besides direct sets, PropertyHasChanged sets this to true whenever FPBillingOfficeId
			// changes; SaveChildrenItems sends it as @FPChanged.
			get { return GetProperty(bFPChangedProperty); }
			set { SetProperty(bFPChangedProperty, value); }
		}

		/// <summary>
		/// Flag indicating whether the services list should be refreshed on save.
		/// </summary>
		public bool bSaveServices
		{
			// This flag and bSaveFixedFees, bSaveExpenses, bSaveProducts and bSaveAssociations
			// decide whether a save touches worksheet items at all: if any is true, insert and
			// update run SaveChildrenItems, and update first clears the source links.
			get { return GetProperty(bSaveServicesProperty); }
			set { SetProperty(bSaveServicesProperty, value); }
		}

		/// <summary>
		/// Flag indicating whether the fixed fees list should be refreshed on save.
		/// </summary>
		public bool bSaveFixedFees
		{
			get { return GetProperty(bSaveFixedFeesProperty); }
			set { SetProperty(bSaveFixedFeesProperty, value); }
		}

		/// <summary>
		/// Flag indicating whether the expenses list should be refreshed on save.
		/// </summary>
		public bool bSaveExpenses
		{
			get { return GetProperty(bSaveExpensesProperty); }
			set { SetProperty(bSaveExpensesProperty, value); }
		}

		/// <summary>
		/// Flag indicating whether the products list should be refreshed on save.
		/// </summary>
		public bool bSaveProducts
		{
			// Sent to Opp_SaveOpportunityItems under the name @bSaveDetails.
			get { return GetProperty(bSaveProductsProperty); }
			set { SetProperty(bSaveProductsProperty, value); }
		}

		/// <summary>
		/// Flag indicating whether the associations list should be refreshed on save.
		/// </summary>
		public bool bSaveAssociations
		{
			get { return GetProperty(bSaveAssociationsProperty); }
			set { SetProperty(bSaveAssociationsProperty, value); }
		}

		/// <summary>
		/// Field that stores the original opportunity status when it was loaded.
		/// </summary>
		public IdentityField<Guid?> OriginalStatus
		{
			// Has a public setter, but the update trace reads the snapshot in OriginalValues, so
			// changing this after SetupPropertyTracking does not alter what is logged.
			get { return GetProperty(OriginalStatusProperty); }
			set { SetProperty(OriginalStatusProperty, value); }
		}

		/// <summary>
		/// Field to indicate if all fiscal periods should be used in calcuations for budget information.
		/// </summary>
		public bool AllFiscalPeriods
		{
			get { return GetProperty(AllFiscalPeriodsProperty); }
			set { SetProperty(AllFiscalPeriodsProperty, value); }
		}

		/// <summary>
		/// Retreives the Copy From Opportunity Id if the value is not null. 
		/// </summary>
		///
		/// <remarks>
		/// If this value is not null it means that we are creating an Opportunity
		/// as a copy of another Opportunity. From the source Opportunity we need
		/// to copy all the work on the Services List for the range of periods.
		/// </remarks>
		public Guid? SourceOpportunityId
		{
			// Set by the copy create path; when it has a value on insert,
			// SaveCopyOpportunityAllocations copies worksheet data from this opportunity.
			// SaveCopyAllocationsRule reads its Value, so it must be set before FFNum, SNum, ENum
			// or PNum are changed.
			get { return GetProperty(SourceOpportunityIdProperty); }
			set { SetProperty(SourceOpportunityIdProperty, value); }
		}

		/// <summary>
		/// Retreives the FFNum for the Copy From Opportunity Start Period.
		/// </summary>
		public int? FFNum
		{
			// FFNum, SNum, ENum and PNum set the copy period range, and a change to any of them
			// turns on the copy-period check. A null value is sent as DBNull to the copy procedure
			// and as an empty string to the availability check; a value of 3 is sent as "3".
			get { return GetProperty(FFNumProperty); }
			set { SetProperty(FFNumProperty, value); }
		}

		/// <summary>
		/// Retreives the SNum for the Copy From Opportunity Start Period.
		/// </summary>
		public int? SNum
		{
			get { return GetProperty(SNumProperty); }
			set { SetProperty(SNumProperty, value); }
		}

		/// <summary>
		/// Retreives the ENum for the Copy From Opportunity End Period.
		/// </summary>
		public int? ENum
		{
			get { return GetProperty(ENumProperty); }
			set { SetProperty(ENumProperty, value); }
		}

		/// <summary>
		/// Retreives the PNum for the Copy From Opportunity End Period.
		/// </summary>
		public int? PNum
		{
			get { return GetProperty(PNumProperty); }
			set { SetProperty(PNumProperty, value); }
		}

		/// <summary>
		/// Retreives the bEditPastPeriods flag for the Copy From Opportunity Processing.
		/// </summary>
		public bool bEditPastPeriods
		{
			// Passed to the availability check as it stands and to the copy procedure as @MPP.
			get { return GetProperty(bEditPastPeriodsProperty); }
			set { SetProperty(bEditPastPeriodsProperty, value); }
		}

		/// <summary>
		/// Gets or sets request Id.
		/// </summary>
		public IdentityField<Guid?> RequestId
		{
			// When not empty on insert or update, a request link row is written for this
			// opportunity.
			get { return GetProperty(RequestIdProperty); }
			set { SetProperty(RequestIdProperty, value); }
		}

		/// <summary>
		/// Gets or sets customer Id.
		/// </summary>
		public IdentityField<Guid> CustomerId
		{
			// Used with OpportunityId in the update's WHERE clause, so an update affects a row
			// only while this equals the customer stored for the opportunity.
			get { return GetProperty(CustomerIdProperty); }
			set { SetProperty(CustomerIdProperty, value); }
		}

		/// <summary>
		/// Represents the opportunity id.
		/// </summary>
		public Guid OpportunityId
		{
			// Primary key; each create path loads it from its criteria, and DeleteSelf passes it
			// to DataPortal_Delete.
			get { return GetProperty(OpportunityIdProperty); }
			set { SetProperty(OpportunityIdProperty, value); }
		}

		/// <summary>
		/// Represents the opportunity name.
		/// </summary>
		public String Name
		{
			get { return GetProperty(NameProperty); }
			set { SetProperty(NameProperty, value); }
		}

		/// <summary>
		/// Represents the opportunity description.
		/// </summary>
		public String Description
		{
			get { return GetProperty(DescriptionProperty); }
			set { SetProperty(DescriptionProperty, value); }
		}

		/// <summary>
		/// Gets or sets sales rep Id.
		/// </summary>
		public IdentityField<Guid?> SalesRepId
		{
			get { return GetProperty(SalesRepIdProperty); }
			set { SetProperty(SalesRepIdProperty, value); }
		}

		/// <summary>
		/// Represents the primary contact Id.
		/// </summary>
		public IdentityField<Guid?> PrimaryContactId
		{
			get { return GetProperty(PrimaryContactIdProperty); }
			set { SetProperty(PrimaryContactIdProperty, value); }
		}

		/// <summary>
		/// Gets or sets opportunity type.
		/// </summary>
		public IdentityField<Guid?> OpportunityType
		{
			get { return GetProperty(OpportunityTypeProperty); }
			set { SetProperty(OpportunityTypeProperty, value); }
		}

		/// <summary>
		/// Gets or sets status.
		/// </summary>
		public IdentityField<Guid?> Status
		{
			// On update its id is compared with the loaded status to decide whether a
			// status-history row and a status trace field are written.
			get { return GetProperty(StatusProperty); }
			set { SetProperty(StatusProperty, value); }
		}

		/// <summary>
		/// Represents the probability percentage of the opportunity.
		/// </summary>
		public Decimal? Probability
		{
			// Compared with the loaded probability on update; any difference, including null to a
			// value, adds a status-history row.
			get { return GetProperty(ProbabilityProperty); }
			set { SetProperty(ProbabilityProperty, value); }
		}

		/// <summary>
		/// Represents the boolean flag if this opportunity needs to be considered for forecast calculation.
		/// </summary>
		public Boolean IncludeInForecast
		{
			get { return GetProperty(IncludeInForecastProperty); }
			set { SetProperty(IncludeInForecastProperty, value); }
		}

		/// <summary>
		/// Represents the revenue forecast.
		/// </summary>
		public Decimal? RevenueForecast
		{
			// Rules keep it between 0 and 100,000,000,000,000; it is written with DbType.Currency.
			get { return GetProperty(RevenueForecastProperty); }
			set { SetProperty(RevenueForecastProperty, value); }
		}

		/// <summary>
		/// Represents the initial close.
		/// </summary>
		public SmartDate InitialClose
		{
			// Every create path starts it at the current date and time; the request path then
			// replaces it with the request's DateRequired.
			get { return GetProperty(InitialCloseProperty); }
			set { SetProperty(InitialCloseProperty, value); }
		}

		/// <summary>
		/// Represents the original revised close.
		/// </summary>
		public SmartDate OriginalRevisedClose
		{
			get { return GetProperty(OriginalRevisedCloseProperty); }
			set { SetProperty(OriginalRevisedCloseProperty, value); }
		}

		/// <summary>
		/// Represents the revised close.
		/// </summary>
		public SmartDate RevisedClose
		{
			get { return GetProperty(RevisedCloseProperty); }
			set { SetProperty(RevisedCloseProperty, value); }
		}

		/// <summary>
		/// Represents the actual close.
		/// </summary>
		public SmartDate ActualClose
		{
			// Required, as a date later than the SmartDate minimum, whenever one of the four
			// outcome flags is set; PropertyHasChanged rechecks it when any flag changes.
			get { return GetProperty(ActualCloseProperty); }
			set { SetProperty(ActualCloseProperty, value); }
		}

		/// <summary>
		/// Represents the boolean flag if this opportunity is avaliable to all or not.
		/// </summary>
		public Boolean AvailableToAll
		{
			get { return GetProperty(AvailableToAllProperty); }
			set { SetProperty(AvailableToAllProperty, value); }
		}

		/// <summary>
		/// Property to track changed values for outcome
		/// </summary>
		public String OriginalOutcome
		{
			get { return GetProperty(OriginalOutcomeProperty); }
			set { SetProperty(OriginalOutcomeProperty, value); }
		}

		/// <summary>
		/// Gets or sets a value indicating whether [outcome won].
		/// </summary>
		public Boolean OutcomeWon
		{
			// One of four outcome flags; OutcomeRule reports an error when more than one is true,
			// and GetOriginalOutcome ranks Lost before Won, NoDecision and Other when several are.
			get { return GetProperty(OutcomeWonProperty); }
			set { SetProperty(OutcomeWonProperty, value); }
		}

		/// <summary>
		/// Gets or sets a value indicating whether [outcome lost].
		/// </summary>
		public Boolean OutcomeLost
		{
			get { return GetProperty(OutcomeLostProperty); }
			set { SetProperty(OutcomeLostProperty, value); }
		}

		/// <summary>
		/// Gets or sets a value indicating whether [outcome no decision].
		/// </summary>
		public Boolean OutcomeNoDecision
		{
			get { return GetProperty(OutcomeNoDecisionProperty); }
			set { SetProperty(OutcomeNoDecisionProperty, value); }
		}

		/// <summary>
		/// Gets or sets a value indicating whether [outcome other].
		/// </summary>
		public Boolean OutcomeOther
		{
			get { return GetProperty(OutcomeOtherProperty); }
			set { SetProperty(OutcomeOtherProperty, value); }
		}

		/// <summary>
		/// Represents the competitor Id awarded the opportunity.
		/// </summary>
		public IdentityField<Guid?> AwardedToCompetitorId
		{
			// Required when OutcomeLost is set, but only when the company profile in the global
			// context is PSO.
			get { return GetProperty(AwardedToCompetitorIdProperty); }
			set { SetProperty(AwardedToCompetitorIdProperty, value); }
		}

		/// <summary>
		/// Represents the description of the outcome.
		/// </summary>
		public String OutcomeDescription
		{
			get { return GetProperty(OutcomeDescriptionProperty); }
			set { SetProperty(OutcomeDescriptionProperty, value); }
		}

		/// <summary>
		/// Represents the opportunity currency code.
		/// </summary>
		public String OpportunityCurrency
		{
			get { return GetProperty(OpportunityCurrencyProperty); }
			set { SetProperty(OpportunityCurrencyProperty, value); }
		}

		/// <summary>
		/// Represents the opportunity currency description.
		/// </summary>
		public String OpportunityCurrencyDescription
		{
			get { return GetProperty(OpportunityCurrencyDescriptionProperty); }
			set { SetProperty(OpportunityCurrencyDescriptionProperty, value); }
		}

		/// <summary>
		/// Gets or sets campaign Id.
		/// </summary>
		public IdentityField<Guid?> CampaignId
		{
			get { return GetProperty(CampaignIdProperty); }
			set { SetProperty(CampaignIdProperty, value); }
		}

		/// <summary>
		/// Represents the created date.
		/// </summary>
		public SmartDate CreatedOn
		{
			get { return GetProperty(CreatedOnProperty); }
			set { SetProperty(CreatedOnProperty, value); }
		}

		/// <summary>
		/// Represents the user who created this opportunity.
		/// </summary>
		public IdentityField<Guid> CreatedBy
		{
			get { return GetProperty(CreatedByProperty); }
			set { SetProperty(CreatedByProperty, value); }
		}

		/// <summary>
		/// Represents the updated date.
		/// </summary>
		public SmartDate UpdatedOn
		{
			get { return GetProperty(UpdatedOnProperty); }
			set { SetProperty(UpdatedOnProperty, value); }
		}

		/// <summary>
		/// Represents the user id who has last updated this opportunity.
		/// </summary>
		public IdentityField<Guid?> UpdatedBy
		{
			get { return GetProperty(UpdatedByProperty); }
			set { SetProperty(UpdatedByProperty, value); }
		}

		/// <summary>
		/// Represents the deleted flag.
		/// </summary>
		public Boolean Deleted
		{
			get { return GetProperty(DeletedProperty); }
			set { SetProperty(DeletedProperty, value); }
		}

		/// <summary>
		/// Gets or sets date billing office.
		/// </summary>
		public IdentityField<Guid?> BillingOfficeId
		{
			get { return GetProperty(BillingOfficeIdProperty); }
			set { SetProperty(BillingOfficeIdProperty, value); }
		}

		/// <summary>
		/// Gets or sets the Billing Type
		/// </summary>
		public IdentityField<string> BillingType
		{
			get { return GetProperty(BillingTypeProperty); }
			set { SetProperty(BillingTypeProperty, value); }
		}

		/// <summary>
		/// Gets or sets the Opportunity alternate name
		/// </summary>
		public string AlternateName
		{
			get { return GetProperty(AlternateNameProperty); }
			set { SetProperty(AlternateNameProperty, value); }
		}

		/// <summary>
		/// Gets the opportunity full name
		/// </summary>
		public string FullName
		{
			// Read in Fetch but not part of the INSERT or UPDATE statements.
			get { return GetProperty(FullNameProperty); }
			set { SetProperty(FullNameProperty, value); }
		}

		/// <summary>
		/// Gets or sets the locale identifier of the opportunity
		/// </summary>
		public Int16 Lcid
		{
			// Written as a 16-bit integer by both insert and update.
			get { return GetProperty(LcidProperty); }
			set { SetProperty(LcidProperty, value); }
		}

		/// <summary>
		/// True if users are restricted from changing an opportunity budget
		/// </summary>
		public bool LockBudget
		{
			get { return GetProperty(LockBudgetProperty); }
			set { SetProperty(LockBudgetProperty, value); }
		}

		/// <summary>
		/// Gets or sets the opportunity priority
		/// </summary>
		public IdentityField<Guid?> OpportunityPriority
		{
			get { return GetProperty(OpportunityPriorityProperty); }
			set { SetProperty(OpportunityPriorityProperty, value); }
		}

		/// <summary>
		/// The opportunity product id.
		/// </summary>
		public IdentityField<Guid?> Product
		{
			get { return GetProperty(ProductProperty); }
			set { SetProperty(ProductProperty, value); }
		}

		/// <summary>
		/// Field that carries the Id of the office in which all future work will be planned if not at the lowest level of individual work items.
		/// </summary>
		public IdentityField<Guid> FPBillingOfficeId
		{
			get { return GetProperty(FPBillingOfficeIdProperty); }
			set { SetProperty(FPBillingOfficeIdProperty, value); }
		}

		/// <summary>
		/// Field that carries the id of the creating wrkgroup of the opportunity combined with the rate group
		/// in which this opportunities resources can be staffed. This is also the value that determines the financial Views
		/// shown for resource utilization.
		/// </summary>
		public IdentityField<Guid> StaffingWorkgroupId
		{
			get { return GetProperty(StaffingWorkgroupIdProperty); }
			set { SetProperty(StaffingWorkgroupIdProperty, value); }
		}

		/// <summary>
		/// Gets or sets cost center Id.
		/// </summary>
		public IdentityField<Guid> CostCenterId
		{
			get { return GetProperty(CostCenterIdProperty); }
			set { SetProperty(CostCenterIdProperty, value); }
		}

		/// <summary>
		/// Gets or sets a Boolean flag indicating if the opportunity was created/updated from the UI
		/// </summary>
		public bool FromUI
		{
			get { return GetProperty(FromUIProperty); }
			set { SetProperty(FromUIProperty, value); }
		}

		/// <summary>
		/// Field indicating whether the current user has access to the customer linked to this opportunity
		/// </summary>
		public bool CustAccess
		{
			get { return GetProperty(CustAccessProperty); }
		}

		/// <summary>
		/// One-to-many relationship.
		/// </summary>
		public KnowledgeManagementAttachmentList Attachments
		{
			// The first access loads the list for this opportunity id and raises PropertyChanged;
			// later accesses return the loaded list. LoadProperty is used so the load itself runs
			// no rules and does not mark the object changed.
			get
			{
				if (!FieldManager.FieldExists(AttachmentsProperty))
				{
					LoadProperty(AttachmentsProperty, KnowledgeManagementAttachmentList.GetKnowledgeManagementAttachments("Opportunity", ReadProperty(OpportunityIdProperty)));
					OnPropertyChanged(AttachmentsProperty);
				}
				return GetProperty(AttachmentsProperty);
			}
		}

		/// <summary>
		/// One-to-many relationship.
		/// </summary>
		public TeamFolderEntityList TeamFolders
		{
			get
			{
				if (!FieldManager.FieldExists(TeamFoldersProperty))
				{																					
					// Loaded lazily in the same way, keyed by the "OPP" entity code and the
					// opportunity id.
					LoadProperty(TeamFoldersProperty, TeamFolderEntityList.GetTeamFoldersByEntity("OPP", ReadProperty(OpportunityIdProperty)));
					OnPropertyChanged(TeamFoldersProperty);
				}
				return GetProperty(TeamFoldersProperty);
			}
		}

        /// <summary>
		/// Metadata description list.
		/// </summary>
		public MetaDataEntityList MetaData
        {
            get
            {
                // A new MetadataCache is created on each read, and the metadata is looked up under
                // the class name.
                return new MetadataCache().Get("OpportunityEntity");
            }
        }

        /// <summary>
        /// Collects worksheet changes returned by Opp_SaveOpportunityItems and the service
        /// deletions staged in DataPortal_Delete; PublishDemandChanges sends the whole list.
        /// </summary>
        private readonly IList<DemandChange> _demandChanges = new List<DemandChange>();

		#endregion

		#region Locked Child Properties

		/// <summary>
		/// One-to-many relationship.
		/// </summary>
		public WrkFixedFeesEntityList FixedFees
		{
			// The worksheet lists are filled from the fetch result sets in a fixed order; new
			// objects start with the empty lists from InitializeLists.
			get { return GetProperty(FixedFeesProperty); }
			set { SetProperty(FixedFeesProperty, value); }
		}

		/// <summary>
		/// One-to-many relationship.
		/// </summary>
		public WrkServiceEntityList Services
		{
			get { return GetProperty(ServicesProperty); }
			set { SetProperty(ServicesProperty, value); }
		}

		/// <summary>
		/// One-to-many relationship.
		/// </summary>
		public WrkDetailEntityList Details
		{
			get { return GetProperty(DetailsProperty); }
			set { SetProperty(DetailsProperty, value); }
		}

		/// <summary>
		/// One-to-many relationship.
		/// </summary>
		public WrkBudgetInfoList BudgetInfos
		{
			get { return GetProperty(BudgetInfosProperty); }
			set { SetProperty(BudgetInfosProperty, value); }
		}

		/// <summary>
		/// One-to-many relationship.
		/// </summary>
		public WrkExpenseEntityList Expenses
		{
			get { return GetProperty(ExpensesProperty); }
			set { SetProperty(ExpensesProperty, value); }
		}

		#endregion

		#region Non Locked Children Properties
		/// <summary>
		/// One-to-many relationship.
		/// </summary>
		public SalesTeamEntityList SalesTeams
		{
			get
			{
				// Loaded by Fetch, after which each row is given this opportunity's id.
				return GetProperty(SalesTeamsProperty);
			}
			set
			{
				SetProperty(SalesTeamsProperty, value);
			}
		}
		/// <summary>
		/// One-to-many relationship.
		/// </summary>
		public OpportunityAvailableToEntityList AvailableToList
		{
			get
			{
				// AvailableToRule reports an error when this list is empty and AvailableToAll is
				// false.
				return GetProperty(AvailableToListProperty);
			}
			set
			{
				SetProperty(AvailableToListProperty, value);
			}
		}
		/// <summary>
		/// Comment about this Trace History
		/// </summary>
		public string HistoryComment
		{
			// Copied into the Comments of the customer-history entry created on save.
			get { return GetProperty(HistoryCommentProperty); }
			set { SetProperty(HistoryCommentProperty, value); }
		}

		/// <summary>
		/// One-to-many relationship. 
		/// Trace History for this Opportunity
		/// </summary>
		public OpportunityCustomerHistoryEntityList CustomerHistory
		{
			// On insert and update this list is replaced by one holding just the new trace entry
			// before children are saved.
			get { return GetProperty(CustomerHistoryProperty); }
			set { SetProperty(CustomerHistoryProperty, value); }
		}
		/// <summary>
		/// One-to-many relationship. 
		/// Retrieve status history for this opportunity. 
		/// </summary>
		public StatusHistoryEntityList StatusHistory
		{
			// Kept as loaded and appended to on save; a new list is made only when it is null.
			get { return GetProperty(StatusHistoryProperty); }
			set { SetProperty(StatusHistoryProperty, value); }
		}
		/// <summary>
		/// List of Competitors
		/// </summary>
		public CompetitorEntityList Competitors
		{
			get { return GetProperty(CompetitorsProperty); }
			set { SetProperty(CompetitorsProperty, value); }
		}
		#endregion

		#region Business Rules
		/// <summary>
		/// Adds the business rules.
		/// </summary>
		protected override void AddBusinessRules()
		{
			// Base rules are added first; then all page text codes are sent in one call, and the
			// page content and metadata it returns drive AddRules.
			base.AddBusinessRules();

            #region Page Text generated rules.

            MobileList<string> PageTextCodes = new MobileList<string>();
            PageTextCodes.Add("62024");
            PageTextCodes.Add("96211");
            PageTextCodes.Add("70284");
            PageTextCodes.Add("65135");
            PageTextCodes.Add("63233");
            PageTextCodes.Add("63251");
            PageTextCodes.Add("63243");
            PageTextCodes.Add("63245");
            PageTextCodes.Add("63247");
            PageTextCodes.Add("98801");
            PageTextCodes.Add("80261");
            PageTextCodes.Add("90629");
            PageTextCodes.Add("99465");
            PageTextCodes.Add("92494");
            PageTextCodes.Add("98203");
            PageTextCodes.Add("93661");
            PageTextCodes.Add("91928");
            PageTextCodes.Add("63234");
            PageTextCodes.Add("63235");
            PageTextCodes.Add("63236");
            PageTextCodes.Add("63261");
            PageTextCodes.Add("70058");
            PageTextCodes.Add("70153");
            PageTextCodes.Add("97606");
            // The class name tells the loader which entity's metadata to return.
            BusinessRulesLoaderCommand command = BusinessRulesLoaderCommand.Execute(PageTextCodes, "OpportunityEntity");
            AddRules(command.PageContent, command.MetaData);
            #endregion
        }

        /// <summary>
        /// Metadata rules are added first; the fixed rules below are added only when page content
        /// was returned, so a null pc leaves the object with the metadata rules alone.
        /// </summary>
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            if (metaData != null)
            {
                metaData.AddMetaDataRules(BusinessRules, FieldManager);
            }

            if (pc != null)
            {
	            // Name is required, limited to 200 characters and checked for special characters;
	            // all three rules use the same caption.
	            BusinessRules.AddRule(new StringRequiredRule(NameProperty, pc.GetPageContentValue("62024")));
	            BusinessRules.AddRule(new StringMaxLengthRule(NameProperty, pc.GetPageContentValue("62024"), 200));
	            BusinessRules.AddRule(new ValidateSpecialCharRule(NameProperty, pc.GetPageContentValue("62024"), "96211", -1));

	            //customer field sometimes not set.
                BusinessRules.AddRule(new GuidRequiredRule(CustomerIdProperty, CommandObjects.GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Customer").Description, "70284"));
                // A required check on the key itself, with a fixed message id and error code
                // instead of the caption lookups used above.
                BusinessRules.AddRule(new GuidRequiredRule(OpportunityIdProperty, pc.GetPageContentValue("X-OpportunityId"), "60055", -9));

                //do not support any special characters
                BusinessRules.AddRule(new ValidateSpecialCharRule(DescriptionProperty, pc.GetPageContentValue("65135"), "96211", -1));
                // Description and outcome description share the special-character check used for
                // Name.
                BusinessRules.AddRule(new ValidateSpecialCharRule(OutcomeDescriptionProperty, pc.GetPageContentValue("97606"), "96211", -1));

            	//"98203"
				BusinessRules.AddRule(new StringMaxLengthRule(OpportunityCurrencyProperty, pc.GetPageContentValue("98203"), 3));

				//93661
				BusinessRules.AddRule(new StringMaxLengthRule(BillingTypeProperty, pc.GetPageContentValue("93661"), 3));

                //91928
                BusinessRules.AddRule(new StringMaxLengthRule(AlternateNameProperty, pc.GetPageContentValue("91928"), 200));
                // AlternateName gets the same 200-character limit and special-character check as
                // Name, but is not required.
                BusinessRules.AddRule(new ValidateSpecialCharRule(AlternateNameProperty, pc.GetPageContentValue("91928"), "96211", -1));

                //greater than 0
                BusinessRules.AddRule(new MinValueRule<decimal>(RevenueForecastProperty, pc.GetPageContentValue("63234"), 0));
                // Together with the minimum rule this bounds the forecast to 0 through
                // 100,000,000,000,000; e.g. -1 fails the minimum.
                BusinessRules.AddRule(new MaxValueRule<decimal>(RevenueForecastProperty, pc.GetPageContentValue("63234"), 100000000000000));
                // Just one Outcome option. 
                
                BusinessRules.AddRule(new OutcomeRule(OutcomeWonProperty, pc.GetPageContentValue("63243")));
                // OutcomeRule is registered on each of the four flags so the one-outcome check
                // runs whichever flag is edited; PropertyHasChanged reruns it on the others.
                BusinessRules.AddRule(new OutcomeRule(OutcomeLostProperty, pc.GetPageContentValue("63245")));
                BusinessRules.AddRule(new OutcomeRule(OutcomeOtherProperty, pc.GetPageContentValue("63247")));
                BusinessRules.AddRule(new OutcomeRule(OutcomeNoDecisionProperty, pc.GetPageContentValue("98801")));

                // Awarded to Competitor is required if Lost

                BusinessRules.AddRule(new AwardedToCompetitor(OutcomeLostProperty, pc.GetPageContentValue("71546")));
                // Registered on OutcomeLost and on AwardedToCompetitorId, but Execute acts only
                // for the AwardedToCompetitorId registration; PropertyHasChanged rechecks that
                // property when OutcomeLost changes.
                BusinessRules.AddRule(new AwardedToCompetitor(AwardedToCompetitorIdProperty, pc.GetPageContentValue("71546")));

                //Actual Close is required for outcome
                BusinessRules.AddRule(new OutcomeActualCloseRule(ActualCloseProperty,pc.GetPageContentValue("63261")));
                // Likewise only the ActualClose registration of OutcomeActualCloseRule can add an
                // error; the flag registrations run without effect.
                BusinessRules.AddRule(new OutcomeActualCloseRule(OutcomeWonProperty, pc.GetPageContentValue("63243")));
                BusinessRules.AddRule(new OutcomeActualCloseRule(OutcomeLostProperty, pc.GetPageContentValue("63245")));
                BusinessRules.AddRule(new OutcomeActualCloseRule(OutcomeOtherProperty, pc.GetPageContentValue("63247")));
                BusinessRules.AddRule(new OutcomeActualCloseRule(OutcomeNoDecisionProperty, pc.GetPageContentValue("98801")));

                // Object-level rule with no primary property, checking AvailableToAll and
                // AvailableToList together.
                BusinessRules.AddRule(new AvailableToRule());

                // Object-level rule whose database check runs only after a copy period field has
                // changed.
                BusinessRules.AddRule(new SaveCopyAllocationsRule(null, "X-Move fiscal Period"));     // 71242
            }
        }
		#endregion

		#region Rules

		/// <summary>
		/// Rule to check that the fiscal periods selected for copying allocations from a source opportunity are available.
		/// </summary>
		private class SaveCopyAllocationsRule : CPBusinessRule
		{

			/// <summary>
			/// Default message id used by the two-argument constructor, which also sets error code
			/// -9.
			/// </summary>
			private const string DEFAULT_PAGECONTENTID = "71242";

			public SaveCopyAllocationsRule(IPropertyInfo primaryProperty, string fieldCaption)
				: base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, -9)
			{
			}

			public SaveCopyAllocationsRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
				: base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
			{
			}

			/// <summary>
			/// Tests whether the copy fiscal periods are available.
			/// </summary>
			/// <param name="context"></param>
			protected override void Execute(IRuleContext context)
			{
				// When no copy period has changed, the rule passes without touching the database.
				OpportunityEntity target = (OpportunityEntity)context.Target;
				if (target.changeRule_Changed)
				{
					bool bRule = false;
					string sPageTextID = string.Empty;

					// SourceOpportunityId.Value throws InvalidOperationException when no source is
					// set; the period numbers go as strings, where a null int? becomes an empty
					// string.
					var copyResults = OpportunityCommand.IsCopyFiscalPeriodsAvailable(
						target.SourceOpportunityId.Value, 
						target.FFNum.ToString(), 
						target.SNum.ToString(),
						target.ENum.ToString(), 
						target.PNum.ToString(), 
						target.bEditPastPeriods);

					// Only -3 and -1 fail, each with its own message id; every other result, such
					// as 0 or -2, passes.
					switch (copyResults.iReturn)
					{
						case -3:
							bRule = false;
							sPageTextID = "70153";
							break;

						case -1:
							bRule = false;
							sPageTextID = "70058";
							break;

						default:
							bRule = true;
							break;
					}

					if (!bRule)
					{
						// The message text is fetched for just the chosen id and added as an
						// object-level error.
						var oPageContent = PageContentNameValueList.GetStrings(sPageTextID);
						string sErrMsg = oPageContent.GetPageContentValue(sPageTextID);
						context.AddErrorResult(sErrMsg);
					}
				}
			}
		}


		/// <summary>
		/// Rule to check whether the given property formats to int
		/// </summary>
		internal class IntFieldRequiredRule : CPBusinessRule
		{
			/// <summary>
			/// Checks that a property's text parses as an int: "12" passes, while "", "12.5" and
			/// "abc" fail with the message formatted with the field caption.
			/// </summary>
			private const string DEFAULT_PAGECONTENTID = "60055"; //{0} is not valid.

			/// <summary>
			/// Constructor that takes in metadata and a primary property.
			/// </summary>
			/// <param name="primaryProperty"></param>
			/// <param name="fieldCaption"></param>
			public IntFieldRequiredRule(IPropertyInfo primaryProperty, string fieldCaption) 
				: base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, -9)
			{
				// Declaring the primary property as input makes its value available through
				// context.InputPropertyValues in Execute.
				this.InputProperties = new List<IPropertyInfo>() { primaryProperty };
			}

			/// <summary>
			/// Constructor that takes in a primary property and error args.
			/// </summary>
			/// <param name="primaryProperty"></param>
			/// <param name="pageContentId"></param>
			/// <param name="fieldCaption"></param>
			/// <param name="apiErrorCode"></param>
			public IntFieldRequiredRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
				: base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
			{
				this.InputProperties = new List<IPropertyInfo>() { primaryProperty };
			}
			/// <summary>
			/// Test whether the property maps to an Integer value
			/// </summary>
			/// <param name="context"></param>
			protected override void Execute(IRuleContext context)
			{
				string propertyValue = context.InputPropertyValues[this.PrimaryProperty].ToString();
				// Run a simple required validaton against the property
				bool isInt = false;
				int convertedValue = 0;
				// An empty string fails without parsing; TryParse handles the rest, so values
				// outside the int range fail as well.
				if (string.IsNullOrEmpty(propertyValue))
					isInt = false;
				else
					isInt = int.TryParse(propertyValue, out convertedValue);
				if (!isInt)
				{
					var oPageContent = PageContentNameValueList.GetStrings(this.PageContentId);
					string sErrMsg = oPageContent.GetPageContentValue(this.PageContentId, new[] { this.FieldCaption });
					context.AddErrorResult(this.PrimaryProperty, sErrMsg);
				}
			}
		}

		/// <summary>
		/// Requires an actual close date whenever an outcome is chosen.
		/// </summary>
		private class OutcomeActualCloseRule : CPBusinessRule
		{
			private const string DEFAULT_PAGECONTENTID = "92573";

			public OutcomeActualCloseRule(IPropertyInfo primaryProperty, string fieldCaption)
				: base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, -9)
			{
				this.InputProperties = new List<IPropertyInfo>() { primaryProperty };
			}

			public OutcomeActualCloseRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
				: base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
			{
				this.InputProperties = new List<IPropertyInfo>() { primaryProperty };
			}

			protected override void Execute(IRuleContext context)
			{
				// The rule is registered on five properties, but only the ActualClose registration
				// checks anything, so the error is always attached to ActualClose.
				if (this.PrimaryProperty.Name == "ActualClose")
				{
					var target = (OpportunityEntity)context.Target;
					bool bRule = false;

					if (target.OutcomeWon || target.OutcomeLost || target.OutcomeOther || target.OutcomeNoDecision)
					{
						// The date must compare later than a SmartDate built from the minimum-date
						// empty value, so an unset actual close fails once an outcome is chosen;
						// with no outcome the date is not checked.
						bRule = (target.ActualClose > new SmartDate(SmartDate.EmptyValue.MinDate));
					}
					else
					{
						bRule = true;
					}

					if (!bRule)
					{
						var oPageContent = PageContentNameValueList.GetStrings(this.PageContentId);
						string sErrMsg = oPageContent.GetPageContentValue(this.PageContentId);
						context.AddErrorResult(this.PrimaryProperty, sErrMsg);
					}
				}
			}
		}

		/// <summary>
		/// Reports an error when more than one of the four outcome flags is true.
		/// </summary>
		private class OutcomeRule : CPBusinessRule
		{
			private const string DEFAULT_PAGECONTENTID = "x-Can only select one outcome!";

			public OutcomeRule(IPropertyInfo primaryProperty, string fieldCaption)
				: base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, -9)
			{
				this.InputProperties = new List<IPropertyInfo>() { primaryProperty };
			}

			public OutcomeRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
				: base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
			{
				this.InputProperties = new List<IPropertyInfo>() { primaryProperty };
			}

			protected override void Execute(IRuleContext context)
			{
				var target = (OpportunityEntity)context.Target;
				// Counts the set flags; e.g. Won and Lost both true gives 2, which fails, while a
				// single flag or none passes.
				int iCount = 0;

				//Won
				if (target.OutcomeWon)
					iCount += 1;

				//Lost
				if (target.OutcomeLost)
					iCount += 1;

				//Other
				if (target.OutcomeOther)
					iCount += 1;

				//No Decision
				if (target.OutcomeNoDecision)
					iCount += 1;

				if (iCount > 1) //see if more than one option table
				{
					// The error text is PageContentId used as it stands, without a page-content
					// lookup; with the two-argument constructor that is the default constant text.
					var sErrMsg = this.PageContentId;
					context.AddErrorResult(this.PrimaryProperty, sErrMsg);
				}
			}
		}

		/// <summary>
		/// Requires a competitor when an opportunity is lost, for one company profile only.
		/// </summary>
		private class AwardedToCompetitor : CPBusinessRule
		{
			public AwardedToCompetitor(IPropertyInfo primaryProperty, string pageContentId)
				: base(primaryProperty, pageContentId, "", -9)
			{
				this.InputProperties = new List<IPropertyInfo>() { primaryProperty };
			}

			public AwardedToCompetitor(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
				: base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
			{
				this.InputProperties = new List<IPropertyInfo>() { primaryProperty };
			}

			protected override void Execute(IRuleContext context)
			{
                // The profile is upper-cased before comparison, so "pso" and "Pso" match as well.
                if ((ApplicationContext.GlobalContext["CompanyProfile"].ToString().ToUpper()).Equals("PSO"))
                {

                    if (this.PrimaryProperty.Name == "AwardedToCompetitorId")
                    {
                        var target = (OpportunityEntity)context.Target;
                        // An empty AwardedToCompetitorId with OutcomeLost set fails; with any
                        // other outcome the competitor may stay empty.
                        if ((target.OutcomeLost) && (target.AwardedToCompetitorId.IsEmpty))
                        {
                            var oPageContent = PageContentNameValueList.GetStrings(this.PageContentId);
                            string sErrMsg = oPageContent.GetPageContentValue(this.PageContentId);
                            context.AddErrorResult(this.PrimaryProperty, sErrMsg);
                        }
                    }
                }
			}
		}

		/// <summary>
		/// Requires at least one entry in AvailableToList when the opportunity is not available to
		/// all.
		/// </summary>
		private class AvailableToRule : CPBusinessRule
		{
			public AvailableToRule()
				: base(null, string.Empty, string.Empty, -9)
			{
			}

			protected override void Execute(IRuleContext context)
			{
				var oEntity = (OpportunityEntity)context.Target;
				// AvailableToList is non-null after create or fetch because InitializeLists or
				// Fetch loads it.
				if (oEntity.AvailableToAll.Equals(false) && oEntity.AvailableToList.Count == 0)
				{
					var sDescCommand = CommandObjects.GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Resource");
					var oPageContent = PageContentNameValueList.GetStrings("95816");
					// The singular caption for Resource is passed as the message argument.
					string sErrMsg = oPageContent.GetPageContentValue(oPageContent.GetPageContentValue("95816"), new[] { sDescCommand.Description });
					context.AddErrorResult(sErrMsg);
				}
			}
		}

		#endregion

		#region Criteria

		/// <summary>
		/// Criteria used to create a new opportunity for a customer.
		/// </summary>
		[Serializable()]
		protected internal class CriteriaCreateFromCustomer : CPCriteriaBase<CriteriaCreateFromCustomer>
		{
			/// <summary>
			/// Registered properties let the criteria values travel through the data portal; the
			/// criteria type selects the matching DataPortal_Create overload.
			/// </summary>
			public static readonly PropertyInfo<Guid> NewOpportunityIdProperty = RegisterProperty<Guid>(p => p.NewOpportunityId);
			public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);

			internal Guid NewOpportunityId
			{
				get { return ReadProperty(NewOpportunityIdProperty); }
				set { LoadProperty(NewOpportunityIdProperty, value); }
			}

			internal Guid CustomerId
			{
				get { return ReadProperty(CustomerIdProperty); }
				set { LoadProperty(CustomerIdProperty, value); }
			}

			/// <summary>
			/// Parameterless constructor so the framework can build the object when it is
			/// deserialized.
			/// </summary>
			internal CriteriaCreateFromCustomer()
			{
			}

			internal CriteriaCreateFromCustomer(Guid opportunityId, Guid customerId)
			{
				NewOpportunityId = opportunityId;
				CustomerId = customerId;
			}
		}

		/// <summary>
		/// Criteria used to create a new opportunity from a request.
		/// </summary>
		[Serializable()]
		protected internal class CriteriaCreateFromRequest : CPCriteriaBase<CriteriaCreateFromRequest>
		{
			/// <summary>
			/// Carries the request to copy from as well as the new id and the customer.
			/// </summary>
			public static readonly PropertyInfo<Guid> RequestIdProperty = RegisterProperty<Guid>(c => c.RequestId);
			public static readonly PropertyInfo<Guid> NewOpportunityIdProperty = RegisterProperty<Guid>(c => c.NewOpportunityId);
			public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);

			internal Guid RequestId
			{
				get { return ReadProperty(RequestIdProperty); }
				set { LoadProperty(RequestIdProperty, value); }
			}

			internal Guid NewOpportunityId
			{
				get { return ReadProperty(NewOpportunityIdProperty); }
				set { LoadProperty(NewOpportunityIdProperty, value); }
			}

			internal Guid CustomerId
			{
				get { return ReadProperty(CustomerIdProperty); }
				set { LoadProperty(CustomerIdProperty, value); }
			}

			internal CriteriaCreateFromRequest()
			{
			}

			internal CriteriaCreateFromRequest(Guid opportunityId, Guid requestId, Guid customerId)
			{
				NewOpportunityId = opportunityId;
				RequestId = requestId;
				CustomerId = customerId;
			}
		}

		/// <summary>
		/// Criteria used to copy an existing opportunity.
		/// </summary>
		[Serializable()]
		protected internal class CriteriaCopyOpportunity : CPCriteriaBase<CriteriaCopyOpportunity>
		{
			/// <summary>
			/// OriginalOpportunityId becomes SourceOpportunityId on the new object.
			/// </summary>
			public static readonly PropertyInfo<Guid> NewOpportunityIdProperty = RegisterProperty<Guid>(c => c.NewOpportunityId);
			public static readonly PropertyInfo<Guid> OriginalOpportunityIdProperty = RegisterProperty<Guid>(c => c.OriginalOpportunityId);
			public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);

			internal Guid NewOpportunityId
			{
				get { return ReadProperty(NewOpportunityIdProperty); }
				set { LoadProperty(NewOpportunityIdProperty, value); }
			}

			internal Guid OriginalOpportunityId
			{
				get { return ReadProperty(OriginalOpportunityIdProperty); }
				set { LoadProperty(OriginalOpportunityIdProperty, value); }
			}

			internal Guid CustomerId
			{
				get { return ReadProperty(CustomerIdProperty); }
				set { LoadProperty(CustomerIdProperty, value); }
			}

			internal CriteriaCopyOpportunity()
			{
			}

			internal CriteriaCopyOpportunity(Guid newOpportunityId, Guid originalOpportunityId, Guid customerId)
			{
				NewOpportunityId = newOpportunityId;
				OriginalOpportunityId = originalOpportunityId;
				CustomerId = customerId;
			}
		}

		/// <summary>
		/// Criteria used to fetch an existing opportunity.
		/// </summary>
		[Serializable()]
		protected internal class CriteriaGetOpportunity : CPCriteriaBase<CriteriaGetOpportunity>
		{
			public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(c => c.OpportunityId);
			public static readonly PropertyInfo<bool> DeleteWrkItmesProperty = RegisterProperty<bool>(c => c.DeleteWrkItmes);
			public static readonly PropertyInfo<bool> ExternalClientProperty = RegisterProperty<bool>(c => c.ExternalClient);
			public static readonly PropertyInfo<bool> FromProfileProperty = RegisterProperty<bool>(c => c.FromProfile);
			public static readonly PropertyInfo<bool> BypassAccessCheckProperty = RegisterProperty<bool>(c => c.BypassAccessCheck);

			internal Guid OpportunityId
			{
				get { return ReadProperty(OpportunityIdProperty); }
				set { LoadProperty(OpportunityIdProperty, value); }
			}

			internal bool DeleteWrkItmes
			{
				get { return ReadProperty(DeleteWrkItmesProperty); }
				set { LoadProperty(DeleteWrkItmesProperty, value); }
			}

			internal bool ExternalClient
			{
				get { return ReadProperty(ExternalClientProperty); }
				set { LoadProperty(ExternalClientProperty, value); }
			}

			internal bool FromProfile
			{
				get { return ReadProperty(FromProfileProperty); }
				set { LoadProperty(FromProfileProperty, value); }
			}

			internal bool BypassAccessCheck
			{
				get { return ReadProperty(BypassAccessCheckProperty); }
				set { LoadProperty(BypassAccessCheckProperty, value); }
			}

			internal CriteriaGetOpportunity()
			{
			}

			/// <summary>
			/// bypassAccessCheck defaults to false, so the shorter GetOpportunity overloads never
			/// bypass the check.
			/// </summary>
			internal CriteriaGetOpportunity(Guid opportunityId, bool bDeleteWrkItms, bool bExternalClient, bool fromProfile, bool bypassAccessCheck = false)
			{
				OpportunityId = opportunityId;
				DeleteWrkItmes = bDeleteWrkItms;
				ExternalClient = bExternalClient;
				FromProfile = fromProfile;
				BypassAccessCheck = bypassAccessCheck;
			}
		}

		#endregion

		#region Business Methods

		/// <summary>
		/// Default constructor.
		/// </summary>
		public OpportunityEntity()
		{
			// Turns off IEditableObject handling, so BeginEdit and CancelEdit calls from data
			// binding have no effect on this object.
			DisableIEditableObject = true;
		}

		/// <summary>
		/// Used to ensure that a new id is generated for all identity fields
		/// </summary>
		public static OpportunityEntity NewOpportunity()
		{
            // Generates the key here so callers that do not supply one still get a unique id
            // before the create runs.
            Guid newOpportunityId = Guid.NewGuid();
			return NewOpportunity(newOpportunityId);
		}

		/// <summary>
		/// Used to ensure that the id is passed for the primary key identity field since the Opp add
		/// button dispatches all identity for an object combined in a single result array.
		/// </summary>
		public static OpportunityEntity NewOpportunity(Guid newOpportunityEntityId)
		{
			// SingleCriteria routes to the DataPortal_Create overload that calls
			// daOpportunity_Create without customer or request parameters.
			return DataPortal.Create<OpportunityEntity>(new SingleCriteria<OpportunityEntity, Guid>(newOpportunityEntityId));
		}

		/// <summary>
		/// Create a new opportunity using the customer Id as a filter for initial loads into an opprotunity
		/// that match the same customer.
		/// </summary>
        /// <param name="newOpportunityEntityId">The New Opportunity Id</param>
		/// <param name="customerId">CustomerId initialize from</param>
		public static OpportunityEntity NewOpportunityFromCustomer(Guid newOpportunityEntityId, Guid customerId)
		{
			// Routes to the customer overload, which also reads the customer's defaults when
			// customerId is not empty.
			return DataPortal.Create<OpportunityEntity>(new CriteriaCreateFromCustomer(newOpportunityEntityId, customerId));
		}

		/// <summary>
		/// Create a new opportunity using the requestId and the customerId as filters.
		/// This is used to import data from Request entity and save it in the opp tables.
		/// </summary>
		/// <param name="newOpportunityId">The opportunity Id to use for the new opportunity</param>
		/// <param name="requestId">The request Id to copy from</param>
		/// <param name="customerId">The customerId the request belongs to. Needed for the results</param>
		/// <returns></returns>
		public static OpportunityEntity NewOpportunityFromRequest(Guid newOpportunityId, Guid requestId, Guid customerId)
		{
			// Routes to the request overload, which fills name, description, contact, priority,
			// product, type, forecast and close date from the request.
			return DataPortal.Create<OpportunityEntity>(new CriteriaCreateFromRequest(newOpportunityId, requestId, customerId));
		}

		/// <summary>
		/// Create a new opportunity using original opportunity id as the filter.
		/// This saves the copied to and copied from opportunity ids
		/// </summary>
		/// <param name="newOpportunityId">The new opportunitys id</param>
		/// <param name="originalOpportunitytId">the original opp used to create the copy</param>
		/// <param name="customerId">the customer of the new opportunity</param>
		public static OpportunityEntity CopyOpportunity(Guid newOpportunityId, Guid originalOpportunitytId, Guid customerId)
		{
			// Routes to the copy overload, which runs daOpportunity_Copy and records the original
			// as the source for copying allocations on insert.
			return DataPortal.Create<OpportunityEntity>(new CriteriaCopyOpportunity(newOpportunityId, originalOpportunitytId, customerId));
		}

		/// <summary>
		/// Get a single opportunity by its identity field.
		/// </summary>
		/// <param name="id"></param>
		/// <returns></returns>
		public static OpportunityEntity GetOpportunity(Guid id)
		{
			// Passes true for DeleteWrkItmes and false for the external and profile flags.
			return DataPortal.Fetch<OpportunityEntity>(new CriteriaGetOpportunity(id, true, false, false));
		}

		/// <summary>
		/// Get a single opportunity by its identity field and a 
		/// flag indicating if the worksheet items should be deleted
		/// </summary>
		/// <param name="id"></param>
		/// <param name="bDeleteWrkItems">when true any enabled work items are disabled by setting resourceid to guid.empty.</param>
		/// <returns></returns>
		public static OpportunityEntity GetOpportunity(Guid id, bool bDeleteWrkItems)
		{
			return DataPortal.Fetch<OpportunityEntity>(new CriteriaGetOpportunity(id, bDeleteWrkItems, false, false));
		}

		/// <summary>
		/// Get a single opportunity by its identity field and a 
		/// flag indicating if the worksheet items should be deleted
		/// </summary>
		/// <param name="id"></param>
		/// <param name="bDeleteWrkItems">when true any enabled work items are disabled by setting resourceid to guid.empty.</param>
		/// <param name="bExternalClient">True, when the result is intended for an external client; else, false. Default=false.</param>
		/// <returns></returns>
		public static OpportunityEntity GetOpportunity(Guid id, bool bDeleteWrkItems, bool bExternalClient, bool fromProfile = false)
		{
			return DataPortal.Fetch<OpportunityEntity>(new CriteriaGetOpportunity(id, bDeleteWrkItems, bExternalClient, fromProfile));
		}

		/// <summary>
		/// Get a single opportunity by its identity field and a
		/// flag indicating if the worksheet items should be deleted
		/// </summary>
		/// <param name="id"></param>
		/// <param name="bDeleteWrkItems">when true any enabled work items are disabled by setting resourceid to guid.empty.</param>
		/// <param name="bExternalClient">True, when the result is intended for an external client; else, false. Default=false.</param>
		/// <param name="bypassAccessCheck">Flag indicating whether the access check should be bypassed</param>
		/// <returns></returns>
		public static OpportunityEntity GetOpportunity(Guid id, bool bDeleteWrkItems, bool bExternalClient, bool fromProfile = false, bool bypassAccessCheck = false)
		{
			return DataPortal.Fetch<OpportunityEntity>(new CriteriaGetOpportunity(id, bDeleteWrkItems, bExternalClient, fromProfile, bypassAccessCheck));
		}

		/// <summary>
		/// Delete an opportunity by its identity field.
		/// </summary>
		/// <param name="id"></param>
		public static void DeleteOpportunity(Guid id)
		{
			// Goes to DataPortal_Delete, which throws RecordNotDeletedWarning when the procedure
			// reports no deletion.
			DataPortal.Delete<OpportunityEntity>(new SingleCriteria<OpportunityEntity, Guid>(id));
		}

		/// <summary>
		/// Initializes lists if the do not exist.
		/// </summary>
		protected void InitializeLists()
		{
			//Locked Collections
			LoadProperty(FixedFeesProperty, WrkFixedFeesEntityList.NewList());
			// Every child list gets an empty instance so getters return non-null lists on new
			// objects; Fetch replaces most of them from result sets, and LoadWrkBugetInfoList
			// replaces BudgetInfos.
			LoadProperty(ServicesProperty, WrkServiceEntityList.NewList());
			LoadProperty(DetailsProperty, WrkDetailEntityList.NewList());
			LoadProperty(ExpensesProperty, WrkExpenseEntityList.NewList());
			LoadProperty(BudgetInfosProperty, WrkBudgetInfoList.NewList());
			//Normal Collections
			LoadProperty(SalesTeamsProperty, SalesTeamEntityList.NewList());
			LoadProperty(AvailableToListProperty, OpportunityAvailableToEntityList.NewList());
			LoadProperty(CustomerHistoryProperty, OpportunityCustomerHistoryEntityList.NewList());
			LoadProperty(StatusHistoryProperty, StatusHistoryEntityList.NewList());
			LoadProperty(CompetitorsProperty, CompetitorEntityList.NewList());
		}
		
		/// <summary>
		/// Create a new object by creating a database record and retreiving it.
		/// </summary>
		protected void DataPortal_Create(SingleCriteria<OpportunityEntity, Guid> criteria)
		{
			//This initializes all the Id on the CSL Objet to NULL
			InitializeIdentityFields();
			// Runs after identity fields are reset and before any database read, so the lists
			// exist even when a read fails partway.
			InitializeLists();
			
			// The key comes from the criteria; nothing read from the database overrides it.
			LoadProperty(OpportunityIdProperty, criteria.Value);

			SqlDatabase oDatabase = CPUtilities.CreateDatabase();
			using (DbCommand oCommand = CPUtilities.GetStoredProcCommand(oDatabase, "daOpportunity_Create"))
			{
				// The logged-in user and language come from the CSLA global context; a missing or
				// non-GUID user entry throws before the procedure runs.
				oDatabase.AddInParameter(oCommand, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())); //Used to Filter base on "LoggedIn" Users. 
				oDatabase.AddInParameter(oCommand, "@Language", DbType.String, ApplicationContext.GlobalContext["Language"].ToString());

				using ( CPSafeDataReader reader = new CPSafeDataReader(oDatabase.ExecuteReader(oCommand)))
				{
					// Only the first row of the first result set is used, for the default
					// currency; an empty result throws RecordNotFoundException.
					if (reader.Read())
					{
						LoadProperty(OpportunityCurrencyProperty, reader.GetString("OpportunityCurrency"));
                        LoadProperty(InitialCloseProperty, new SmartDate(DateTime.Now));
					}
					else
					{
						throw new RecordNotFoundException();
					}
				}
			}

			// The tracking snapshot is taken first, then all rules run once, because LoadProperty
			// runs no rules on its own.
			SetupPropertyTracking();
			BusinessRules.CheckRules();
		}

		/// <summary>
		/// Create a new object by creating a database record and retreiving it.
		/// </summary>
		protected void DataPortal_Create(CriteriaCreateFromCustomer criteria)
		{
			//This initializes all the Id on the CSL Objet to NULL
			InitializeIdentityFields();
			InitializeLists();
			
			LoadProperty(OpportunityIdProperty, criteria.NewOpportunityId);

			SqlDatabase oDatabase = CPUtilities.CreateDatabase();
			using (DbCommand oCommand = CPUtilities.GetStoredProcCommand(oDatabase, "daOpportunity_Create"))
			{
				oDatabase.AddInParameter(oCommand, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())); //Used to Filter base on "LoggedIn" Users. 
				oDatabase.AddInParameter(oCommand, "@Language", DbType.String, ApplicationContext.GlobalContext["Language"].ToString());
				oDatabase.AddInParameter(oCommand, "@CustomerId", DbType.Guid, criteria.CustomerId);
				oDatabase.AddInParameter(oCommand, "@RequestId", DbType.Guid, Guid.Empty);

				using (CPSafeDataReader reader = new CPSafeDataReader(oDatabase.ExecuteReader(oCommand)))
				{
					if (reader.Read())
					{
						LoadProperty(OpportunityCurrencyProperty, reader.GetString("OpportunityCurrency"));
						LoadProperty(InitialCloseProperty, new SmartDate(DateTime.Now));
					}
					else
					{
						throw new RecordNotFoundException();
					}

					// The later result sets are read only when a customer was given: customer,
					// then campaign, then staffing workgroup with default billing office.
					// NextResult is called even when the previous set had no row, so an empty set
					// does not shift the others.
					if (!criteria.CustomerId.Equals(Guid.Empty))
					{
						reader.NextResult();
						if (reader.Read())
						{
							LoadProperty(CustomerIdProperty, reader.GetIdentityField("CustomerId", "CustomerName", "CustomerAltName"));
						}

						reader.NextResult();
						if (reader.Read())
						{
							LoadProperty(CampaignIdProperty, reader.GetNullableIdentityField("CampaignId", "Name"));
						}

						reader.NextResult();
						if (reader.Read())
						{
							LoadProperty(StaffingWorkgroupIdProperty, reader.GetIdentityField("WorkgroupId", "Name", "AlternateName"));
							LoadProperty(BillingOfficeIdProperty, reader.GetNullableIdentityField("DefaultBillingOfficeId", "Description"));		
						}
					}
				}
			}
			
			// Same closing order as the plain create: snapshot first, then a full rule run.
			SetupPropertyTracking();
			BusinessRules.CheckRules();
		}


		/// <summary>
		/// Create a new object by creating a database record and retreiving it.
		/// </summary>
		protected void DataPortal_Create(CriteriaCreateFromRequest criteria)
		{
			//This initializes all the Id on the CSL Objet to NULL
			InitializeIdentityFields();
			InitializeLists();
			
			LoadProperty(OpportunityIdProperty, criteria.NewOpportunityId);

			SqlDatabase oDatabase = CPUtilities.CreateDatabase();
			using (DbCommand oCommand = CPUtilities.GetStoredProcCommand(oDatabase, "daOpportunity_Create"))
			{
				oDatabase.AddInParameter(oCommand, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())); //Used to Filter base on "LoggedIn" Users. 
				oDatabase.AddInParameter(oCommand, "@Language", DbType.String, ApplicationContext.GlobalContext["Language"].ToString());
				oDatabase.AddInParameter(oCommand, "@CustomerId", DbType.Guid, criteria.CustomerId);
				oDatabase.AddInParameter(oCommand, "@RequestId", DbType.Guid, criteria.RequestId);

				using (CPSafeDataReader reader = new CPSafeDataReader(oDatabase.ExecuteReader(oCommand)))
				{
					if (reader.Read())
					{
						LoadProperty(OpportunityCurrencyProperty, reader.GetString("OpportunityCurrency"));
						LoadProperty(InitialCloseProperty, new SmartDate(DateTime.Now));

					}
					else
					{
						throw new RecordNotFoundException();
					}

					// In this path the second result set gives customer and sales rep, the third
					// is skipped, the fourth gives workgroup and billing office, and the fifth
					// gives the request's own fields.
					reader.NextResult();
					if (reader.Read())
					{
						LoadProperty(CustomerIdProperty, reader.GetIdentityField("CustomerId", "CustomerName", "CustomerAltName"));
						// The sales rep is loaded only when the column holds a non-empty GUID;
						// otherwise the field keeps its initialized value.
						if (!reader.GetGuid("SalesRepId").Equals(Guid.Empty))
                            LoadProperty(SalesRepIdProperty, reader.GetNullableIdentityField("SalesRepId", "SalesRepName", "SalesRepAltName"));
					}

					// Two calls advance past the third result set without reading it.
					reader.NextResult();
					reader.NextResult();
					if (reader.Read())
					{
						LoadProperty(StaffingWorkgroupIdProperty, reader.GetIdentityField("WorkgroupId", "Name", "AlternateName"));
					    LoadProperty(BillingOfficeIdProperty, reader.GetNullableIdentityField("DefaultBillingOfficeId", "Description"));
                    }

					reader.NextResult();
					// Values from the request overwrite earlier ones: InitialClose becomes
					// DateRequired, and SalesRepId and StaffingWorkgroupId are replaced when the
					// request's responsible and WorkgroupId are non-empty. For example, an empty
					// responsible keeps the sales rep from the second result set.
					if (reader.Read())
					{
						LoadProperty(NameProperty, reader.GetString("Description"));
						LoadProperty(DescriptionProperty, reader.GetString("Details"));
						LoadProperty(PrimaryContactIdProperty, reader.GetNullableIdentityField("resourceid", "Name", "AlternateName"));
						LoadProperty(RequestIdProperty, reader.GetNullableIdentityField("requestid", "requestnum"));
						LoadProperty(OpportunityPriorityProperty, reader.GetNullableIdentityField("RequestPriority", "OpportunityPriority"));
						LoadProperty(ProductProperty, reader.GetNullableIdentityField("Product", "ProductName"));
						LoadProperty(OpportunityTypeProperty, reader.GetNullableIdentityField("RequestCategory", "OpportunityType"));
						// The request's BudgedTotal column becomes the revenue forecast.
						LoadProperty(RevenueForecastProperty, reader.GetDecimal("BudgedTotal"));
						LoadProperty(InitialCloseProperty, reader.GetDateTime("DateRequired"));
						if (!reader.GetGuid("responsible").Equals(Guid.Empty))
							LoadProperty(SalesRepIdProperty, reader.GetNullableIdentityField("responsible", "SalesRepName", "SalesRepAltName"));
						if (!reader.GetGuid("WorkgroupId").Equals(Guid.Empty))
							LoadProperty(StaffingWorkgroupIdProperty, reader.GetIdentityField("WorkgroupId", "WorkgroupName", "WorkgroupAltName"));
					}

				}
			}

			SetupPropertyTracking();
			BusinessRules.CheckRules();
		}

		/// <summary>
		/// Create a new opportunity record using original opportunity id as the filter
		/// </summary>
		protected void DataPortal_Create(CriteriaCopyOpportunity criteria)
		{
			//This initializes all the Id on the CSL Objet to NULL
			InitializeIdentityFields();
			InitializeLists();
			
			LoadProperty(OpportunityIdProperty, criteria.NewOpportunityId);
			// Setting the source makes DataPortal_Insert copy worksheet allocations from the
			// original opportunity.
			LoadProperty(SourceOpportunityIdProperty, criteria.OriginalOpportunityId);

			SqlDatabase oDatabase = CPUtilities.CreateDatabase();
			using (DbCommand oCommand = CPUtilities.GetStoredProcCommand(oDatabase, "daOpportunity_Copy"))
			{
				oDatabase.AddInParameter(oCommand, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())); //Used to Filter base on "LoggedIn" Users. 
				oDatabase.AddInParameter(oCommand, "@Language", DbType.String, ApplicationContext.GlobalContext["Language"].ToString());
				oDatabase.AddInParameter(oCommand, "@CustomerId", DbType.Guid, criteria.CustomerId);
				// The original opportunity's id is sent as @OpportunityId, so the procedure reads
				// from the source.
				oDatabase.AddInParameter(oCommand, "@OpportunityId", DbType.Guid, criteria.OriginalOpportunityId);


				using (CPSafeDataReader reader = new CPSafeDataReader(oDatabase.ExecuteReader(oCommand)))
				{
					// Unlike the other create paths, an empty first result set does not throw; the
					// fields simply keep their initial values.
					if (reader.Read())
					{
						LoadProperty(CampaignIdProperty, reader.GetNullableIdentityField("CampaignId", "CampaignName", "Description"));
						LoadProperty(CustomerIdProperty, reader.GetIdentityField("CustomerId", "Name", "AlternateName"));
						LoadProperty(InitialCloseProperty, new SmartDate(DateTime.Now));
					}

					reader.NextResult();
					if (reader.Read())
					{
						LoadProperty(StaffingWorkgroupIdProperty, reader.GetIdentityField("WorkgroupId", "Name", "AlternateName"));
					}

					reader.NextResult();
					if (reader.Read())
					{
						LoadProperty(BillingOfficeIdProperty, reader.GetNullableIdentityField("BillingOfficeId", "BillingOffice"));
						LoadProperty(FPBillingOfficeIdProperty, reader.GetIdentityField("FPBillingOfficeId", "FPBillingOffice"));
						// BillingType is read as a code field, matching its string-keyed
						// IdentityField.
						LoadProperty(BillingTypeProperty, reader.GetCodeField("BillingType", "BillingTypeDescription"));
						LoadProperty(OpportunityCurrencyProperty, reader.GetString("OpportunityCurrency"));
					}
				}
			}

			SetupPropertyTracking();
			BusinessRules.CheckRules();
		}

		/// <summary>
		/// Load an existing opportunity object from the database based on the id.
		/// </summary>
		protected void DataPortal_Fetch(CriteriaGetOpportunity criteria)
		{
			//This initializes all the Id on the CSL Objet to NULL
			InitializeIdentityFields();
			InitializeLists();
			
			SqlDatabase oDatabase = CPUtilities.CreateDatabase();
			// The opportunity and its child lists come from one procedure returning several result
			// sets.
			DbCommand oCommand = CPUtilities.GetStoredProcCommand(oDatabase, "daOpportunity_GetPK");
			oDatabase.AddInParameter(oCommand, "@OpportunityId", DbType.Guid, criteria.OpportunityId);
			oDatabase.AddInParameter(oCommand, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
			oDatabase.AddInParameter(oCommand, "@Language", DbType.String, ApplicationContext.GlobalContext["Language"].ToString());
			// DeleteWrkItmes is sent under the name @PopulateWrkItems.
			oDatabase.AddInParameter(oCommand, "@PopulateWrkItems", DbType.Boolean, criteria.DeleteWrkItmes);
			oDatabase.AddInParameter(oCommand, "@bExternal", DbType.Boolean, criteria.ExternalClient);
			oDatabase.AddInParameter(oCommand, "@FromProfile", DbType.Boolean, criteria.FromProfile);
			oDatabase.AddInParameter(oCommand, "@BypassAccessCheck", DbType.Boolean, criteria.BypassAccessCheck);

			using (CPSafeDataReader reader = new CPSafeDataReader(oDatabase.ExecuteReader(oCommand)))
			{
				// A missing row throws RecordNotFoundException before any child list is read.
				if (reader.Read())
				{
					Fetch(reader);
				}
				else
				{
					throw new RecordNotFoundException();
				}

				// Result sets are consumed in a fixed order: fixed fees, services, details,
				// expenses, sales teams, available-to, customer history, status history,
				// competitors; the procedure's output order must match.
				reader.NextResult();
				LoadProperty(FixedFeesProperty, WrkFixedFeesEntityList.GetList(reader));

				reader.NextResult();
				LoadProperty(ServicesProperty, WrkServiceEntityList.GetList(reader));

				reader.NextResult();
				LoadProperty(DetailsProperty, WrkDetailEntityList.GetList(reader));

				reader.NextResult();
				LoadProperty(ExpensesProperty, WrkExpenseEntityList.GetList(reader));

				reader.NextResult();
				LoadProperty(SalesTeamsProperty, SalesTeamEntityList.GetList(reader));

				// Each sales team row is stamped with this opportunity's id after loading.
				foreach (var oSales in SalesTeams)
				{
					oSales.OpportunityId = this.OpportunityId;
				}

				reader.NextResult();
				LoadProperty(AvailableToListProperty, OpportunityAvailableToEntityList.GetList(reader));

				foreach (var oAvailable in AvailableToList)
				{
					oAvailable.OpportunityId = this.OpportunityId;
				}

				reader.NextResult();
				LoadProperty(CustomerHistoryProperty, OpportunityCustomerHistoryEntityList.GetList(reader));

				reader.NextResult();
				LoadProperty(StatusHistoryProperty, StatusHistoryEntityList.GetList(reader));

				reader.NextResult();
				LoadProperty(CompetitorsProperty, CompetitorEntityList.GetList(reader));
			}

			// Budget info comes from a second procedure run after the main reader is closed;
			// BillingOfficeId.Id.Value throws InvalidOperationException when the loaded
			// opportunity has no billing office.
			LoadWrkBugetInfoList(this.OpportunityId, this.FPBillingOfficeId.Id, 
				new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), this.AllFiscalPeriods, this.BillingType.Id, this.BillingOfficeId.Id.Value);
			

			// The snapshot is taken only after every field and list is loaded, so OriginalValues
			// reflects the stored row.
			SetupPropertyTracking();
			//run rules to make sure object is valid
			BusinessRules.CheckRules();
		}

		/// <summary>
		/// A seperate call to populate the dates for the sales heads subgrids.
		/// </summary>
		/// <param name="OpportunityId"></param>
		/// <param name="FPBillingOfficeId"></param>
		/// <param name="ResourceId"></param>
		/// <param name="AllFiscalPeriods"></param>
		/// <param name="billingType"></param>
		/// <param name="billingOfficeId"></param>
		private void LoadWrkBugetInfoList(Guid OpportunityId, Guid FPBillingOfficeId, Guid ResourceId, bool AllFiscalPeriods, string billingType, Guid billingOfficeId)
		{
			// The planning unit for this user on "OPP" records is looked up first and sent as
			// @UnitUsed.
			string unitUsed = PlanningInDays.UserUnitType(ResourceId, "OPP");
			SqlDatabase oDatabase = CPUtilities.CreateDatabase();
			using (DbCommand oCommand = CPUtilities.GetStoredProcCommand(oDatabase, "Opp_GetSummaryWorkSheet"))
			{
				oDatabase.AddInParameter(oCommand, "@OpportunityId", DbType.Guid, OpportunityId);
				oDatabase.AddInParameter(oCommand, "@FPBillingOfficeId", DbType.Guid, FPBillingOfficeId);
				oDatabase.AddInParameter(oCommand, "@ResourceId", DbType.Guid, ResourceId);
				oDatabase.AddInParameter(oCommand, "@AllFiscalPeriods", DbType.Boolean, true);
				oDatabase.AddInParameter(oCommand, "@BillingType", DbType.String, billingType);
				oDatabase.AddInParameter(oCommand, "@UnitUsed", DbType.String, unitUsed);
				oDatabase.AddInParameter(oCommand, "@BillingOfficeId", DbType.Guid, billingOfficeId);

				using (CPSafeDataReader reader = new CPSafeDataReader(oDatabase.ExecuteReader(oCommand)))
				{
					// The whole result set is handed to WrkBudgetInfoList, replacing the empty
					// list from InitializeLists.
					LoadProperty(BudgetInfosProperty, WrkBudgetInfoList.GetList(reader));
				}
			}

		}

		/// <summary>
		/// This sets the data from the datareader into the properties.
		/// </summary>
		/// <param name="reader"></param>
		private void Fetch(CPSafeDataReader reader)
		{
			// Maps the first row's columns to properties with LoadProperty, which runs no rules
			// and does not mark fields changed.
			LoadProperty(CustomerIdProperty, reader.GetIdentityField("CustomerId", "CustomerName", "CustomerAltName"));

			LoadProperty(OpportunityIdProperty, reader.GetGuid("OpportunityId"));
			LoadProperty(NameProperty, reader.GetString("Name"));
			LoadProperty(DescriptionProperty, reader.GetString("Description"));
			LoadProperty(SalesRepIdProperty, reader.GetNullableIdentityField("SalesRepId", "SalesRepName", "SalesRepAlternateName"));
			LoadProperty(PrimaryContactIdProperty, reader.GetNullableIdentityField("PrimaryContactId", "COName"));
			LoadProperty(OpportunityTypeProperty, reader.GetNullableIdentityField("OpportunityType", "OpportunityTypeDesc"));
			// Status and OriginalStatus read the same columns, so they start equal.
			LoadProperty(StatusProperty, reader.GetNullableIdentityField("Status", "OpportunityStatusDesc"));
			LoadProperty(OriginalStatusProperty, reader.GetNullableIdentityField("Status", "OpportunityStatusDesc"));
			
			LoadProperty(ProbabilityProperty, reader.GetNullableDecimal("Probability"));
			LoadProperty(IncludeInForecastProperty, reader.GetBoolean("IncludeInForecast"));
			LoadProperty(RevenueForecastProperty, reader.GetNullableDecimal("RevenueForecast"));
			LoadProperty(InitialCloseProperty, reader.GetSmartDate("InitialClose"));
			// RevisedClose and OriginalRevisedClose likewise start equal.
			LoadProperty(RevisedCloseProperty, reader.GetSmartDate("RevisedClose"));
			LoadProperty(OriginalRevisedCloseProperty, reader.GetSmartDate("RevisedClose"));
			LoadProperty(ActualCloseProperty, reader.GetSmartDate("ActualClose"));
			LoadProperty(AvailableToAllProperty, reader.GetBoolean("AvailableToAll"));
			LoadProperty(OutcomeWonProperty, reader.GetBoolean("OutcomeWon"));
			LoadProperty(OutcomeLostProperty, reader.GetBoolean("OutcomeLost"));
			LoadProperty(OutcomeNoDecisionProperty, reader.GetBoolean("OutcomeNoDecision"));
			LoadProperty(OutcomeOtherProperty, reader.GetBoolean("OutcomeOther"));
			LoadProperty(AwardedToCompetitorIdProperty, reader.GetNullableIdentityField("AwardedToCompetitorId", "CompetitorName"));
			LoadProperty(OutcomeDescriptionProperty, reader.GetString("OutcomeDescription"));
			LoadProperty(OpportunityCurrencyProperty, reader.GetString("OpportunityCurrency"));
			LoadProperty(OpportunityCurrencyDescriptionProperty, reader.GetString("OpportunityCurrencyDesc"));
			LoadProperty(CampaignIdProperty, reader.GetNullableIdentityField("CampaignId", "CAName"));
			LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
			LoadProperty(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
			LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
			LoadProperty(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
			LoadProperty(DeletedProperty, reader.GetBoolean("Deleted"));
			LoadProperty(BillingOfficeIdProperty, reader.GetNullableIdentityField("BillingOfficeId", "BillingOfficeDesc"));
			LoadProperty(BillingTypeProperty, reader.GetCodeField("BillingType", "BillingTypeDesc"));
			LoadProperty(AlternateNameProperty, reader.GetString("AlternateName"));
            LoadProperty(FullNameProperty, reader.GetString("FullName"));
            LoadProperty(LcidProperty, reader.GetInt16("LCID"));
			LoadProperty(LockBudgetProperty, reader.GetBoolean("LockBudget"));
			LoadProperty(OpportunityPriorityProperty, reader.GetNullableIdentityField("OpportunityPriority", "OpportunityPriorityDesc"));
			LoadProperty(ProductProperty, reader.GetNullableIdentityField("Product", "ProductName"));
			LoadProperty(FPBillingOfficeIdProperty, reader.GetIdentityField("FPBillingOfficeId", "FPBillingOfficeDesc"));
			LoadProperty(StaffingWorkgroupIdProperty, reader.GetIdentityField("StaffingWorkgroupId", "StaffingWorkgroupName", "StaffingWorkgroupAlternateName"));
			LoadProperty(CostCenterIdProperty, reader.GetIdentityField("CostCenterId", "CostCenterName"));
			LoadProperty(RequestIdProperty, reader.GetNullableIdentityField("RequestId", "RequestNum"));
			LoadProperty(FromUIProperty, reader.GetBoolean("FromUI"));
			// Must follow the four outcome flag loads, because GetOriginalOutcome reads them
			// through ReadProperty.
			LoadProperty(OriginalOutcomeProperty, GetOriginalOutcome());
			// Any CustAccess value other than 1 gives false.
			LoadProperty(CustAccessProperty, reader.GetInt32("CustAccess") == 1 ? true : false);
		}
		
		/// <summary>
		/// Returns a single name even when several flags are set, checking Lost, Won, NoDecision
		/// and Other in that order; e.g. Won and Lost both true gives "Lost", and none gives an
		/// empty string.
		/// </summary>
		private string GetOriginalOutcome()
		{
			if (ReadProperty(OutcomeLostProperty))
			{
				return "Lost";
			}
			else if (ReadProperty(OutcomeWonProperty))
			{
				return "Won";
			}
			else if (ReadProperty(OutcomeNoDecisionProperty))
			{
				return "NoDecision";
			}
			else if (ReadProperty(OutcomeOtherProperty))
			{
				return "Other";
			}

			return string.Empty;
		}
		
		/// <summary>
		/// Insert a database record with the properties from this object.
		/// </summary>
		protected override void DataPortal_Insert()
		{
			// CreatedBy is set to the logged-in user before the row is written; SaveChildrenItems
			// also uses it as the resource id for new objects.
			LoadProperty(CreatedByProperty, new IdentityField<Guid>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

			SqlDatabase oDatabase = CPUtilities.CreateDatabase();
			StringBuilder sbQuery = new StringBuilder();
			// CreatedOn is filled by the server's GetDate(), so there is no @CreatedOn parameter;
			// every other column value goes in as a parameter.
			sbQuery.Append("INSERT INTO  [Opportunity] (");
			sbQuery.Append("             CustomerId ");
			sbQuery.Append("            ,OpportunityId ");
			sbQuery.Append("            ,Name ");
			sbQuery.Append("            ,Description ");
			sbQuery.Append("            ,SalesRepId ");
			sbQuery.Append("            ,PrimaryContactId ");
			sbQuery.Append("            ,OpportunityType ");
			sbQuery.Append("            ,Status ");
			sbQuery.Append("            ,Probability ");
			sbQuery.Append("            ,IncludeInForecast ");
			sbQuery.Append("            ,RevenueForecast ");
			sbQuery.Append("            ,InitialClose ");
			sbQuery.Append("            ,RevisedClose ");
			sbQuery.Append("            ,ActualClose ");
			sbQuery.Append("            ,AvailableToAll ");
			sbQuery.Append("            ,OutcomeWon ");
			sbQuery.Append("            ,OutcomeLost ");
			sbQuery.Append("            ,OutcomeNoDecision ");
			sbQuery.Append("            ,OutcomeOther ");
			sbQuery.Append("            ,AwardedToCompetitorId ");
			sbQuery.Append("            ,OutcomeDescription ");
			sbQuery.Append("            ,OpportunityCurrency ");
			sbQuery.Append("            ,CampaignId ");
			sbQuery.Append("            ,CreatedOn ");
			sbQuery.Append("            ,CreatedBy ");
			sbQuery.Append("            ,UpdatedOn ");
			sbQuery.Append("            ,UpdatedBy ");
			sbQuery.Append("            ,Deleted ");
			sbQuery.Append("            ,BillingOfficeId ");
			sbQuery.Append("            ,BillingType ");
			sbQuery.Append("            ,AlternateName ");
			sbQuery.Append("            ,Lcid ");
			sbQuery.Append("            ,LockBudget ");
			sbQuery.Append("            ,OpportunityPriority ");
			sbQuery.Append("            ,Product ");
			sbQuery.Append("            ,FPBillingOfficeId ");
			sbQuery.Append("            ,StaffingWorkgroupId ");
			sbQuery.Append("            ,CostCenterId ");
			sbQuery.Append("            ,FromUI ");
			sbQuery.Append(") VALUES (");
			sbQuery.Append("             @CustomerId ");
			sbQuery.Append("            ,@OpportunityId ");
			sbQuery.Append("            ,@Name ");
			sbQuery.Append("            ,@Description ");
			sbQuery.Append("            ,@SalesRepId ");
			sbQuery.Append("            ,@PrimaryContactId ");
			sbQuery.Append("            ,@OpportunityType ");
			sbQuery.Append("            ,@Status ");
			sbQuery.Append("            ,@Probability ");
			sbQuery.Append("            ,@IncludeInForecast ");
			sbQuery.Append("            ,@RevenueForecast ");
			sbQuery.Append("            ,@InitialClose ");
			sbQuery.Append("            ,@RevisedClose ");
			sbQuery.Append("            ,@ActualClose ");
			sbQuery.Append("            ,@AvailableToAll ");
			sbQuery.Append("            ,@OutcomeWon ");
			sbQuery.Append("            ,@OutcomeLost ");
			sbQuery.Append("            ,@OutcomeNoDecision ");
			sbQuery.Append("            ,@OutcomeOther ");
			sbQuery.Append("            ,@AwardedToCompetitorId ");
			sbQuery.Append("            ,@OutcomeDescription ");
			sbQuery.Append("            ,@OpportunityCurrency ");
			sbQuery.Append("            ,@CampaignId ");
			sbQuery.Append("            ,GetDate() ");
			sbQuery.Append("            ,@CreatedBy ");
			sbQuery.Append("            ,@UpdatedOn ");
			sbQuery.Append("            ,@UpdatedBy ");
			sbQuery.Append("            ,@Deleted ");
			sbQuery.Append("            ,@BillingOfficeId ");
			sbQuery.Append("            ,@BillingType ");
			sbQuery.Append("            ,@AlternateName ");
			sbQuery.Append("            ,@Lcid ");
			sbQuery.Append("            ,@LockBudget ");
			sbQuery.Append("            ,@OpportunityPriority ");
			sbQuery.Append("            ,@Product ");
			sbQuery.Append("            ,@FPBillingOfficeId ");
			sbQuery.Append("            ,@StaffingWorkgroupId ");
			sbQuery.Append("            ,@CostCenterId ");
			sbQuery.Append("            ,@FromUI ");
			sbQuery.Append(")");
			// All statements of the insert share this connection and one transaction.
			using (SqlConnection cnn = (SqlConnection)oDatabase.CreateConnection())
			{
				cnn.Open();
				DbTransaction tx = cnn.BeginTransaction();
				try
				{
					//Insert New Opportunity
					using (DbCommand oCommand = CPUtilities.GetSqlStringCommand(oDatabase, sbQuery.ToString()))
					{
						oCommand.Connection = cnn;
						oCommand.Transaction = tx;

						// The DBValue form is used for identity and date fields, and the raw value
						// for strings, booleans and numbers.
						oDatabase.AddInParameter(oCommand, "@CustomerId", DbType.Guid, ReadProperty(CustomerIdProperty).DBValue);
						oDatabase.AddInParameter(oCommand, "@OpportunityId", DbType.Guid, ReadProperty(OpportunityIdProperty));
						oDatabase.AddInParameter(oCommand, "@Name", DbType.String, ReadProperty(NameProperty));
						oDatabase.AddInParameter(oCommand, "@Description", DbType.String, ReadProperty(DescriptionProperty));
						oDatabase.AddInParameter(oCommand, "@SalesRepId", DbType.Guid, ReadProperty(SalesRepIdProperty).DBValue);
						oDatabase.AddInParameter(oCommand, "@PrimaryContactId", DbType.Guid, ReadProperty(PrimaryContactIdProperty).DBValue);
						oDatabase.AddInParameter(oCommand, "@OpportunityType", DbType.Guid, ReadProperty(OpportunityTypeProperty).DBValue);
						oDatabase.AddInParameter(oCommand, "@Status", DbType.Guid, ReadProperty(StatusProperty).DBValue);
						oDatabase.AddInParameter(oCommand, "@Probability", DbType.Decimal, ReadProperty(ProbabilityProperty));
						oDatabase.AddInParameter(oCommand, "@IncludeInForecast", DbType.Boolean, ReadProperty(IncludeInForecastProperty));
						// The forecast is sent as DbType.Currency rather than Decimal.
						oDatabase.AddInParameter(oCommand, "@RevenueForecast", DbType.Currency, ReadProperty(RevenueForecastProperty));
						oDatabase.AddInParameter(oCommand, "@InitialClose", DbType.DateTime, ReadProperty(InitialCloseProperty).DBValue);
						oDatabase.AddInParameter(oCommand, "@RevisedClose", DbType.DateTime, ReadProperty(RevisedCloseProperty).DBValue);
						oDatabase.AddInParameter(oCommand, "@ActualClose", DbType.DateTime, ReadProperty(ActualCloseProperty).DBValue);
						oDatabase.AddInParameter(oCommand, "@AvailableToAll", DbType.Boolean, ReadProperty(AvailableToAllProperty));
						oDatabase.AddInParameter(oCommand, "@OutcomeWon", DbType.Boolean, ReadProperty(OutcomeWonProperty));
						oDatabase.AddInParameter(oCommand, "@OutcomeLost", DbType.Boolean, ReadProperty(OutcomeLostProperty));
						oDatabase.AddInParameter(oCommand, "@OutcomeNoDecision", DbType.Boolean, ReadProperty(OutcomeNoDecisionProperty));
						oDatabase.AddInParameter(oCommand, "@OutcomeOther", DbType.Boolean, ReadProperty(OutcomeOtherProperty));
						oDatabase.AddInParameter(oCommand, "@AwardedToCompetitorId", DbType.Guid, ReadProperty(AwardedToCompetitorIdProperty).DBValue);
						oDatabase.AddInParameter(oCommand, "@OutcomeDescription", DbType.String, ReadProperty(OutcomeDescriptionProperty));
						// Currency code and billing type are sent as AnsiString.
						oDatabase.AddInParameter(oCommand, "@OpportunityCurrency", DbType.AnsiString, ReadProperty(OpportunityCurrencyProperty));
						oDatabase.AddInParameter(oCommand, "@CampaignId", DbType.Guid, ReadProperty(CampaignIdProperty).DBValue);
						oDatabase.AddInParameter(oCommand, "@CreatedBy", DbType.Guid, ReadProperty(CreatedByProperty).DBValue);
						oDatabase.AddInParameter(oCommand, "@UpdatedOn", DbType.DateTime, ReadProperty(UpdatedOnProperty).DBValue);
						oDatabase.AddInParameter(oCommand, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
						oDatabase.AddInParameter(oCommand, "@Deleted", DbType.Boolean, ReadProperty(DeletedProperty));
						oDatabase.AddInParameter(oCommand, "@BillingOfficeId", DbType.Guid, ReadProperty(BillingOfficeIdProperty).DBValue);
						oDatabase.AddInParameter(oCommand, "@BillingType", DbType.AnsiString, ReadProperty(BillingTypeProperty).DBValue);
						oDatabase.AddInParameter(oCommand, "@AlternateName", DbType.String, ReadProperty(AlternateNameProperty));
                        oDatabase.AddInParameter(oCommand, "@Lcid", DbType.Int16, ReadProperty(LcidProperty));
                        oDatabase.AddInParameter(oCommand, "@LockBudget", DbType.Boolean, ReadProperty(LockBudgetProperty));
						oDatabase.AddInParameter(oCommand, "@OpportunityPriority", DbType.Guid, ReadProperty(OpportunityPriorityProperty).DBValue);
						oDatabase.AddInParameter(oCommand, "@Product", DbType.Guid, ReadProperty(ProductProperty).DBValue);
						oDatabase.AddInParameter(oCommand, "@FPBillingOfficeId", DbType.Guid, ReadProperty(FPBillingOfficeIdProperty).DBValue);
						oDatabase.AddInParameter(oCommand, "@StaffingWorkgroupId", DbType.Guid, ReadProperty(StaffingWorkgroupIdProperty).DBValue);
						oDatabase.AddInParameter(oCommand, "@CostCenterId", DbType.Guid, ReadProperty(CostCenterIdProperty).DBValue);
						oDatabase.AddInParameter(oCommand, "@FromUI", DbType.Boolean, ReadProperty(FromUIProperty));

						// The opportunity row is inserted first so the later steps can refer to it
						// inside the same transaction.
						oCommand.ExecuteNonQuery();
					}

					//Copy the worksheet allocations from the source opportunity.
					if (ReadProperty(SourceOpportunityIdProperty).HasValue)
					{
						// Runs only on the copy path, where SourceOpportunityId was set at create
						// time.
						SaveCopyOpportunityAllocations(tx);
					}

					//Save RequestEntity
					if (!ReadProperty(RequestIdProperty).IsEmpty)
					{
						// Links the new opportunity to its request when one was given.
						InsertRequestEntity(tx);
					}

					// Save changes to worksheet items only if neccessary
					if (this.bSaveServices || this.bSaveExpenses || this.bSaveFixedFees || this.bSaveProducts || this.bSaveAssociations)
					{
						// Worksheet items are saved only when a save flag is set; otherwise this
						// step is skipped.
						SaveChildrenItems(tx);
					}

					// History entries are created just before the children are saved, so they are
					// written in the same transaction; on insert a status row is always added.
					CreateTraceHistoryRecordForInsert();
                    CreateStatusHistoryRecordForInsert();

                    //update all children
                    FieldManager.UpdateChildren(tx);

					// Nothing is committed until every step, including the child updates, has
					// succeeded.
					tx.Commit();
				}
				catch (Exception)
				{
					// Any failure rolls back every step, and throw without an argument keeps the
					// original stack trace.
					tx.Rollback();
					throw;
				}
			}
		}

		private void PublishDemandChanges()
		{
			// TryParse leaves Guid.Empty when an entry is missing or not a GUID, so publishing
			// does not throw for a missing user or session.
			Guid.TryParse(ApplicationContext.GlobalContext["LoggedInUser"]?.ToString(), out var loggedInUserId);
			Guid.TryParse(ApplicationContext.GlobalContext["SessionId"]?.ToString(),    out var sessionId);
			
			// The request URL is null when there is no current HTTP context, such as outside a web
			// request.
			DemandChangePublisher.PublishDemandChanges(loggedInUserId, sessionId, HttpContext.Current?.Request.Url, _demandChanges, DemandType.Opportunity);
		}

		/// <summary>
		/// Call stored procedure to copy opportunity worksheet data from one Opportunity to another
		/// </summary>
		private void SaveCopyOpportunityAllocations(DbTransaction tx)
		{
			SqlDatabase oDatabase = CPUtilities.CreateDatabase();
			using (DbCommand oCommand = CPUtilities.GetStoredProcCommand(oDatabase, "Opp_CopyOpportunityAllocations"))
			{
				// Uses the caller's connection and transaction so the copy is rolled back with the
				// rest of the insert.
				oCommand.Connection = tx.Connection;
				oCommand.Transaction = tx;
				oDatabase.AddInParameter(oCommand, "@SourceOpportunityId", DbType.Guid, this.SourceOpportunityId.Value);
				oDatabase.AddInParameter(oCommand, "@TargetOpportunityId", DbType.Guid, this.OpportunityId);
				oDatabase.AddInParameter(oCommand, "@TargetCustomerId", DbType.Guid, this.CustomerId.DBValue);
				oDatabase.AddInParameter(oCommand, "@BillingOfficeId", DbType.Guid, this.FPBillingOfficeId.DBValue);
				oDatabase.AddInParameter(oCommand, "@ResourceId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
				// Each null period number is sent as DBNull; otherwise its value goes as a 16-bit
				// integer.
				if (this.FFNum.HasValue)
					oDatabase.AddInParameter(oCommand, "@FFNum", DbType.Int16, this.FFNum.Value);
				else
					oDatabase.AddInParameter(oCommand, "@FFNum", DbType.Int16, DBNull.Value);
				if (this.SNum.HasValue)
					oDatabase.AddInParameter(oCommand, "@SNum", DbType.Int16, this.SNum.Value);
				else
					oDatabase.AddInParameter(oCommand, "@SNum", DbType.Int16, DBNull.Value);
				if (this.ENum.HasValue)
					oDatabase.AddInParameter(oCommand, "@ENum", DbType.Int16, this.ENum.Value);
				else
					oDatabase.AddInParameter(oCommand, "@ENum", DbType.Int16, DBNull.Value);
				if (this.PNum.HasValue)
					oDatabase.AddInParameter(oCommand, "@PNum", DbType.Int16, this.PNum.Value);
				else
					oDatabase.AddInParameter(oCommand, "@PNum", DbType.Int16, DBNull.Value);
				// bEditPastPeriods is sent under the name @MPP.
				oDatabase.AddInParameter(oCommand, "@MPP", DbType.Boolean, this.bEditPastPeriods);
				
				oCommand.ExecuteNonQuery();
			}

		}

		/// <summary>
		/// Adds a new RequestEntity as a child item. 
		/// </summary>
		private void InsertRequestEntity(DbTransaction tx)
		{
			SqlDatabase oDatabase = CPUtilities.CreateDatabase();
			using (DbCommand oCommand = CPUtilities.GetStoredProcCommand(oDatabase, "AddRequestEntity"))
			{
				oCommand.Connection = tx.Connection;
				oCommand.Transaction = tx;
				oDatabase.AddInParameter(oCommand, "@RequestId", DbType.Guid, ReadProperty(RequestIdProperty).DBValue);
				// Type "O" and action "C" are fixed codes sent with the request and entity ids.
				oDatabase.AddInParameter(oCommand, "@Type", DbType.String, "O");
				oDatabase.AddInParameter(oCommand, "@EntityId", DbType.Guid, ReadProperty(OpportunityIdProperty));
				oDatabase.AddInParameter(oCommand, "@Action", DbType.String, "C");

				oCommand.ExecuteNonQuery();
			}
		}

		/// <summary>
		/// Update a database record with the properties from this object.
		/// </summary>
		protected override void DataPortal_Update()
		{
			// UpdatedBy is set to the logged-in user first; the row update, DeleteIPAssociations
			// and SaveChildrenItems all read it.
			LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

			SqlDatabase oDatabase = CPUtilities.CreateDatabase();
			StringBuilder sbQuery = new StringBuilder();
			sbQuery.Append("UPDATE  [Opportunity] ");
			sbQuery.Append("SET     Name = @Name ");
			sbQuery.Append("       ,Description = @Description ");
			sbQuery.Append("       ,SalesRepId = @SalesRepId ");
			sbQuery.Append("       ,PrimaryContactId = @PrimaryContactId ");
			sbQuery.Append("       ,OpportunityType = @OpportunityType ");
			sbQuery.Append("       ,Status = @Status ");
			sbQuery.Append("       ,Probability = @Probability ");
			sbQuery.Append("       ,IncludeInForecast = @IncludeInForecast ");
			sbQuery.Append("       ,RevenueForecast = @RevenueForecast ");
			sbQuery.Append("       ,InitialClose = @InitialClose ");
			sbQuery.Append("       ,RevisedClose = @RevisedClose ");
			sbQuery.Append("       ,ActualClose = @ActualClose ");
			sbQuery.Append("       ,AvailableToAll = @AvailableToAll ");
			sbQuery.Append("       ,OutcomeWon = @OutcomeWon ");
			sbQuery.Append("       ,OutcomeLost = @OutcomeLost ");
			sbQuery.Append("       ,OutcomeNoDecision = @OutcomeNoDecision ");
			sbQuery.Append("       ,OutcomeOther = @OutcomeOther ");
			sbQuery.Append("       ,AwardedToCompetitorId = @AwardedToCompetitorId ");
			sbQuery.Append("       ,OutcomeDescription = @OutcomeDescription ");
			sbQuery.Append("       ,OpportunityCurrency = @OpportunityCurrency ");
			sbQuery.Append("       ,CampaignId = @CampaignId ");
			// UpdatedOn is set by the server's GetDate(); CustomerId and OpportunityId are only
			// matched, never changed.
			sbQuery.Append("       ,UpdatedOn = GetDate() ");
			sbQuery.Append("       ,UpdatedBy = @UpdatedBy ");
			sbQuery.Append("       ,Deleted = @Deleted ");
			sbQuery.Append("       ,BillingOfficeId = @BillingOfficeId ");
			sbQuery.Append("       ,BillingType = @BillingType ");
			sbQuery.Append("       ,AlternateName = @AlternateName ");
			sbQuery.Append("       ,Lcid = @Lcid ");
			sbQuery.Append("       ,LockBudget = @LockBudget ");
			sbQuery.Append("       ,OpportunityPriority = @OpportunityPriority ");
			sbQuery.Append("       ,Product = @Product ");
			sbQuery.Append("       ,FPBillingOfficeId = @FPBillingOfficeId ");
			sbQuery.Append("       ,StaffingWorkgroupId = @StaffingWorkgroupId ");
			sbQuery.Append("       ,CostCenterId = @CostCenterId ");
			sbQuery.Append("       ,FromUI = @FromUI ");
			// The row is matched on both keys; a changed CustomerId matches no row, and the
			// statement then updates nothing without raising an error.
			sbQuery.Append("WHERE   CustomerId = @CustomerId ");
			sbQuery.Append("AND     OpportunityId = @OpportunityId ");

			using (SqlConnection cnn = (SqlConnection)oDatabase.CreateConnection())
			{
				cnn.Open();
				DbTransaction tx = cnn.BeginTransaction();
				try
				{
					// Save changes to Opportunity
					using (DbCommand oCommand = CPUtilities.GetSqlStringCommand(oDatabase, sbQuery.ToString()))
					{
						oCommand.Connection = cnn;
						oCommand.Transaction = tx;
						oDatabase.AddInParameter(oCommand, "@CustomerId", DbType.Guid, ReadProperty(CustomerIdProperty).DBValue);
						oDatabase.AddInParameter(oCommand, "@OpportunityId", DbType.Guid, ReadProperty(OpportunityIdProperty));
						oDatabase.AddInParameter(oCommand, "@Name", DbType.String, ReadProperty(NameProperty));
						oDatabase.AddInParameter(oCommand, "@Description", DbType.String, ReadProperty(DescriptionProperty));
						oDatabase.AddInParameter(oCommand, "@SalesRepId", DbType.Guid, ReadProperty(SalesRepIdProperty).DBValue);
						oDatabase.AddInParameter(oCommand, "@PrimaryContactId", DbType.Guid, ReadProperty(PrimaryContactIdProperty).DBValue);
						oDatabase.AddInParameter(oCommand, "@OpportunityType", DbType.Guid, ReadProperty(OpportunityTypeProperty).DBValue);
						oDatabase.AddInParameter(oCommand, "@Status", DbType.Guid, ReadProperty(StatusProperty).DBValue);
						oDatabase.AddInParameter(oCommand, "@Probability", DbType.Decimal, ReadProperty(ProbabilityProperty));
						oDatabase.AddInParameter(oCommand, "@IncludeInForecast", DbType.Boolean, ReadProperty(IncludeInForecastProperty));
						oDatabase.AddInParameter(oCommand, "@RevenueForecast", DbType.Currency, ReadProperty(RevenueForecastProperty));
						oDatabase.AddInParameter(oCommand, "@InitialClose", DbType.DateTime, ReadProperty(InitialCloseProperty).DBValue);
						oDatabase.AddInParameter(oCommand, "@RevisedClose", DbType.DateTime, ReadProperty(RevisedCloseProperty).DBValue);
						oDatabase.AddInParameter(oCommand, "@ActualClose", DbType.DateTime, ReadProperty(ActualCloseProperty).DBValue);
						oDatabase.AddInParameter(oCommand, "@AvailableToAll", DbType.Boolean, ReadProperty(AvailableToAllProperty));
						oDatabase.AddInParameter(oCommand, "@OutcomeWon", DbType.Boolean, ReadProperty(OutcomeWonProperty));
						oDatabase.AddInParameter(oCommand, "@OutcomeLost", DbType.Boolean, ReadProperty(OutcomeLostProperty));
						oDatabase.AddInParameter(oCommand, "@OutcomeNoDecision", DbType.Boolean, ReadProperty(OutcomeNoDecisionProperty));
						oDatabase.AddInParameter(oCommand, "@OutcomeOther", DbType.Boolean, ReadProperty(OutcomeOtherProperty));
						oDatabase.AddInParameter(oCommand, "@AwardedToCompetitorId", DbType.Guid, ReadProperty(AwardedToCompetitorIdProperty).DBValue);
						oDatabase.AddInParameter(oCommand, "@OutcomeDescription", DbType.String, ReadProperty(OutcomeDescriptionProperty));
						oDatabase.AddInParameter(oCommand, "@OpportunityCurrency", DbType.AnsiString, ReadProperty(OpportunityCurrencyProperty));
						oDatabase.AddInParameter(oCommand, "@CampaignId", DbType.Guid, ReadProperty(CampaignIdProperty).DBValue);
						oDatabase.AddInParameter(oCommand, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
						oDatabase.AddInParameter(oCommand, "@Deleted", DbType.Boolean, ReadProperty(DeletedProperty));
						oDatabase.AddInParameter(oCommand, "@BillingOfficeId", DbType.Guid, ReadProperty(BillingOfficeIdProperty).DBValue);
						oDatabase.AddInParameter(oCommand, "@BillingType", DbType.AnsiString, ReadProperty(BillingTypeProperty).DBValue);
						oDatabase.AddInParameter(oCommand, "@AlternateName", DbType.String, ReadProperty(AlternateNameProperty));
                        oDatabase.AddInParameter(oCommand, "@Lcid", DbType.Int16, ReadProperty(LcidProperty));
                        oDatabase.AddInParameter(oCommand, "@LockBudget", DbType.Boolean, ReadProperty(LockBudgetProperty));
						oDatabase.AddInParameter(oCommand, "@OpportunityPriority", DbType.Guid, ReadProperty(OpportunityPriorityProperty).DBValue);
						oDatabase.AddInParameter(oCommand, "@Product", DbType.Guid, ReadProperty(ProductProperty).DBValue);
						oDatabase.AddInParameter(oCommand, "@FPBillingOfficeId",DbType.Guid, ReadProperty(FPBillingOfficeIdProperty).DBValue);
						oDatabase.AddInParameter(oCommand, "@StaffingWorkgroupId",DbType.Guid, ReadProperty(StaffingWorkgroupIdProperty).DBValue);
						oDatabase.AddInParameter(oCommand, "@CostCenterId", DbType.Guid, ReadProperty(CostCenterIdProperty).DBValue);
						oDatabase.AddInParameter(oCommand, "@FromUI", DbType.Boolean, ReadProperty(FromUIProperty));

						oCommand.ExecuteNonQuery();
					}

					//Delete the Link to a Request if any to re-create the new one if any. 
					DeleteRequestEntity(tx);

					//Save RequestEntity
					if (!ReadProperty(RequestIdProperty).IsEmpty)
					{
						// After the old link is removed, a new one is written only when a request
						// is set, so clearing RequestId removes the link.
						InsertRequestEntity(tx);
					}

					//Save Children on Save flags to tells us what we need to actually do vs save all transaction objects
					if (this.bSaveServices || this.bSaveExpenses || this.bSaveFixedFees || this.bSaveProducts || this.bSaveAssociations)
					{
						DeleteIPAssociations(tx); //Will delete previous assoications. Also this doesn't allow to boost the number of associations.
						// Source links are deleted just before the items are saved, in the same
						// transaction.
						SaveChildrenItems(tx);
					}

					// The update trace and, when status or probability changed, a status-history
					// row are added before children are saved.
					CreateTraceHistoryRecordForUpdate();
                    CreateStatusHistoryRecordForUpdate();

					//update all children
					FieldManager.UpdateChildren(tx);

					tx.Commit();
				}
				catch (Exception)
				{
					tx.Rollback();
					throw;
				}

				// Reached only when the commit succeeded, because the catch rethrows; the changes
				// gathered by SaveChildrenItems are published here.
				PublishDemandChanges();
			}
		}

		/// <summary>
		/// Deletes a RequestEntity if any exists ahead of insertion.
		/// Should only be one.. 
		/// </summary>
		protected void DeleteRequestEntity(DbTransaction tx)
		{
			// Removes every 'O' request link for this opportunity, however many exist.
			SqlDatabase oDatabase = CPUtilities.CreateDatabase();

			StringBuilder sbQuery = new StringBuilder();
			sbQuery.Append("Delete RequestEntity ");
			sbQuery.Append("WHERE  RequestEntityType = 'O' ");
			sbQuery.Append("AND    EntityID = @EntityId ");

			using (DbCommand oCommand = CPUtilities.GetSqlStringCommand(oDatabase, sbQuery.ToString()))
			{
				oCommand.Connection = tx.Connection;
				oCommand.Transaction = tx;
				oDatabase.AddInParameter(oCommand, "@EntityId", DbType.Guid, ReadProperty(OpportunityIdProperty));
				oCommand.ExecuteNonQuery();
			}
		}

		/// <summary>
		/// Deletes from our worksheet sourcelinks only. Happens before Save Child Items.
		/// </summary>
		protected void DeleteIPAssociations(DbTransaction tx)
		{
			//Deletes the previous associatons in the other Sources of IP Opp Worksheets
			SqlDatabase oDatabase = CPUtilities.CreateDatabase();
			// Sends four DELETE statements as one batch, one per source-link table; each deletes
			// this opportunity's rows unless a RecordLock row of type 'FSA' for it was created by
			// the current user. With such a lock, none of the four tables lose rows.
			StringBuilder sbQuery = new StringBuilder();

			sbQuery.Append("DELETE FROM IP_OppServiceWrkSourceLink WHERE OpportunityId = @OpportunityId AND OpportunityId NOT IN ");
            // NOLOCK reads the lock table without waiting on other transactions' locks.
            sbQuery.Append("(SELECT RecordId FROM RecordLock WITH (NOLOCK) WHERE RecordType='FSA' AND CreatedBy = @CreatedBy) ");
			sbQuery.Append("DELETE FROM IP_OppFixedFeeWrkSourceLink WHERE OpportunityId = @OpportunityId AND OpportunityId NOT IN ");
            sbQuery.Append("(SELECT RecordId FROM RecordLock WITH (NOLOCK) WHERE RecordType='FSA' AND CreatedBy = @CreatedBy) ");
			sbQuery.Append("DELETE FROM IP_OppDetailWrkSourceLink where OpportunityId = @OpportunityId and OpportunityId NOT IN ");
            sbQuery.Append("(SELECT RecordId FROM RecordLock WITH (NOLOCK) WHERE RecordType='FSA' AND CreatedBy = @CreatedBy) ");
			sbQuery.Append("DELETE FROM IP_OppExpenseWrkSourceLink where OpportunityId = @OpportunityId AND OpportunityId NOT IN ");
            sbQuery.Append("(SELECT RecordId FROM RecordLock WITH (NOLOCK) WHERE RecordType='FSA' AND CreatedBy = @CreatedBy) ");

			using (DbCommand oCommand = CPUtilities.GetSqlStringCommand(oDatabase, sbQuery.ToString()))
			{
				oCommand.Connection = tx.Connection;
				oCommand.Transaction = tx;
				oDatabase.AddInParameter(oCommand, "@OpportunityId", DbType.Guid, ReadProperty(OpportunityIdProperty));
				// The current user is taken from UpdatedBy, so DataPortal_Update must have set it
				// before this runs.
				oDatabase.AddInParameter(oCommand, "@CreatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
				oCommand.ExecuteNonQuery();
			}

		}



		/// <summary>
		/// This calls SaveOpportunityItems.
		/// It gets and sets all the items that are from CP worksheets into the IP Opp Worksheets, uses the Opp BillingOfficeId. 
		/// </summary>
		/// <param name="tx">Database Transaction</param>
		protected void SaveChildrenItems(DbTransaction tx)
		{
			// Calls Opp_SaveOpportunityItems in the caller's transaction and records each row it
			// returns as a demand change.
			SqlDatabase oDatabase = CPUtilities.CreateDatabase();
			using (DbCommand oCommand = CPUtilities.GetStoredProcCommand(oDatabase, "Opp_SaveOpportunityItems"))
			{
				oCommand.Connection = tx.Connection;
				oCommand.Transaction = tx;
				oDatabase.AddInParameter(oCommand, "@OpportunityId", DbType.Guid, ReadProperty(OpportunityIdProperty));
				oDatabase.AddInParameter(oCommand, "@FPBillingOfficeId", DbType.Guid, ReadProperty(FPBillingOfficeIdProperty).DBValue);
				// New objects pass CreatedBy as the resource and existing ones UpdatedBy, matching
				// the user set at the start of insert or update.
				oDatabase.AddInParameter(oCommand, "@ResourceId", DbType.Guid, 
					this.IsNew ? ReadProperty(CreatedByProperty).DBValue : ReadProperty(UpdatedByProperty).DBValue);

				oDatabase.AddInParameter(oCommand, "@FPChanged", DbType.Boolean, ReadProperty(bFPChangedProperty));
				//Used for callout based on Save flags
				oDatabase.AddInParameter(oCommand, "@bSaveServices", DbType.Boolean, ReadProperty(bSaveServicesProperty));
				oDatabase.AddInParameter(oCommand, "@bSaveDetails", DbType.Boolean, ReadProperty(bSaveProductsProperty));
				oDatabase.AddInParameter(oCommand, "@bSaveExpenses", DbType.Boolean, ReadProperty(bSaveExpensesProperty));
				oDatabase.AddInParameter(oCommand, "@bSaveFixedFees", DbType.Boolean, ReadProperty(bSaveFixedFeesProperty));
				oDatabase.AddInParameter(oCommand, "@bSaveAssosiation", DbType.Boolean, ReadProperty(bSaveAssociationsProperty));
				oDatabase.AddInParameter(oCommand, "@bExternal", DbType.Boolean, ExternalClient);
				
				// The reader is opened inside the transaction, so the returned changes are read
				// before the transaction commits.
				using (var reader = oDatabase.ExecuteReader(oCommand, tx))
				{
					// The unboxing casts need column 1 to hold an int and column 2 a GUID; any
					// other type throws InvalidCastException.
					while (reader.Read())
					{
						//0:Date, 1:ChangeType, 2:EntityId
						//Read all changes so they can be pushed to the UI for grid updates.
						_demandChanges.Add(new DemandChange(
							(ChangeType)(int)reader[1], (Guid)reader[2]));
					}
				}
			}
		}

		/// <summary>
		/// Delete an opportunity object from the database based on the id.
		/// </summary>
		protected override void DataPortal_DeleteSelf()
		{
			// Deletes using this object's own key through the same path as the static delete.
			DataPortal_Delete(new SingleCriteria<OpportunityEntity, Guid>(ReadProperty(OpportunityIdProperty)));
		}

		/// <summary>
		/// Delete an opportunity object from the database based on the id.
		/// </summary>
		protected void DataPortal_Delete(SingleCriteria<OpportunityEntity, Guid> criteria)
		{
			// The deleting user is recorded in UpdatedBy and passed to the procedure as
			// @ResourceId.
			LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

			SqlDatabase oDatabase = CPUtilities.CreateDatabase();
			bool bDeleted = false;

			using (SqlConnection cnn = (SqlConnection)oDatabase.CreateConnection())
			{
				cnn.Open();
				using (DbCommand oCommand = CPUtilities.GetStoredProcCommand(oDatabase, "DeleteOpportunity"))
				{
					oCommand.Connection = cnn;
					oDatabase.AddInParameter(oCommand, "@OpportunityId", DbType.Guid, criteria.Value);
					oDatabase.AddInParameter(oCommand, "@ResourceId", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
					// The procedure reports success through the @Deleted output parameter.
					oDatabase.AddOutParameter(oCommand, "@Deleted", DbType.Boolean, 1);

					oCommand.ExecuteNonQuery();
					bDeleted = Convert.ToBoolean(oDatabase.GetParameterValue(oCommand, "@Deleted"));
				} //using sqlcommand
			} //using sqlconnection

			// A false result throws RecordNotDeletedWarning before anything is published.
			if (!bDeleted)
				throw new RecordNotDeletedWarning();
			
			// With no loaded services there is nothing to stage, and nothing is published.
			if (Services == null || !Services.Any())
				return;
			
			//stage wrk item deletions so when grids ask for updates they have it cached locally. Allows url ajax calls from client to have cached changes.
			foreach (var oService in Services)
			{
				// One delete change is staged per loaded service, keyed by its
				// OpportunityServiceId.
				_demandChanges.Add(new DemandChange(ChangeType.Delete, oService.OpportunityServiceId));
			}

			PublishDemandChanges();
		}
		#endregion

		/// <summary>
		/// After a property change refresh the business rules as required
		/// </summary>
		/// <param name="property"></param>
		protected override void PropertyHasChanged(IPropertyInfo property)
		{
			// The base call runs first; the switch then reruns rules on related properties by
			// name.
			base.PropertyHasChanged (property);
			switch (property.Name)
			{
				case "OutcomeWon":
				case "OutcomeNoDecision":
				case "OutcomeOther":
					// Changing Won, NoDecision or Other reruns the one-outcome rule on all four
					// flags and the actual-close rule, so an error on one flag clears once the
					// conflicting flag is reset.
					BusinessRules.CheckRules(OutcomeWonProperty);
					BusinessRules.CheckRules(OutcomeLostProperty);
					BusinessRules.CheckRules(OutcomeNoDecisionProperty);
					BusinessRules.CheckRules(OutcomeOtherProperty);
					BusinessRules.CheckRules(ActualCloseProperty);
					break;
				// Lost also reruns the competitor rule, since a lost opportunity may need
				// AwardedToCompetitorId.
				case "OutcomeLost":
					BusinessRules.CheckRules(OutcomeWonProperty);
					BusinessRules.CheckRules(OutcomeNoDecisionProperty);
					BusinessRules.CheckRules(OutcomeOtherProperty);
					BusinessRules.CheckRules(ActualCloseProperty);
					BusinessRules.CheckRules(AwardedToCompetitorIdProperty);
					break;
				case "FPBillingOfficeId":
					// LoadProperty sets the flag without another PropertyHasChanged call, so this
					// switch is not re-entered.
					LoadProperty(OpportunityEntity.bFPChangedProperty, true);
					break;
				// these properties are related to data that gets copied from a source opportunity
				// set the flag that will trigger validation of these property values
				// next time data is saved
				case "FFNum":
				case "SNum":
				case "ENum":
				case "PNum":
					this.changeRule_Changed = true;
					break;

				default:
					break;
			}
		}
	}
}
