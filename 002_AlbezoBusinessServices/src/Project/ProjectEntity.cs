using Albezo.BusinessServices.Shared;
using Albezo.BusinessServices.Task;
using Albezo.CommonServices.BackgroundJobs;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.Shared.CommandObjects;
using Csla.Core;
using Csla.Rules;
using System;
using System.Data.SqlTypes;
using System.Security.Principal;
using System.Xml;

namespace Albezo.BusinessServices.Project
{
	/// <summary>
	/// The Project Edit Object represents a single project.
	/// </summary>
	public partial class ProjectEntity : CPBusinessBase<ProjectEntity>, IPNDMetadata, IMetadata
	{
		#region Business Methods

		/// <summary>
		/// Billing office for the project, checked by ValidateFPBillingOfficeRule when it changes.
		/// </summary>
		public Guid FPBillingOfficeId
		{
			get { return GetProperty<Guid>(FPBillingOfficeIdProperty); }
			set { SetProperty(FPBillingOfficeIdProperty, value); }
		}

		/// <summary>
		/// The AwardedToCompetitorId is identifies the competitor assigned to this project.
		/// </summary>
		public Guid AwardedToCompetitorId
		{
			// Read-only here. The value comes from loading.
			get { return GetProperty(AwardedToCompetitorIdProperty); }
		}

		/// <summary>
		/// Read-only here. It is set only when the object is loaded.
		/// </summary>
		public bool EnableProjectTimeApproval
		{
			get { return GetProperty<bool>(EnableProjectTimeApprovalProperty); }
		}

		/// <summary>
		/// If this project requires requestors to request access.
		/// </summary>
		public bool RequestAccess
		{
			get { return GetProperty<bool>(RequestAccessProperty); }
		}

		/// <summary>
		/// If Availability Check is enforced on sub-tasks of this project.
		/// </summary>
		public bool EngAvailOnRequest
		{
			get { return GetProperty<bool>(EngAvailOnRequestProperty); }
		}

		/// <summary>
		/// The UseAddress is the predetermined setting for which address
		/// to use when labelling (which address to show when invoicing, etc.).
		/// </summary>
		public int UseAddress
		{
			get { return GetProperty<int>(UseAddressProperty); }
		}

		/// <summary>
		/// The BusinessAddress identifies the first line
		/// of the business address for this project.
		/// </summary>
		public string BusinessAddress
		{
			get { return GetProperty(BusinessAddressProperty); }
		}

		/// <summary>
		/// The BusinessAddressLine2 identifies the second line
		/// of the business address for this project.
		/// </summary>
		public string BusinessAddressLine2
		{
			get { return GetProperty(BusinessAddressLine2Property); }
		}

		/// <summary>
		/// The BusinessAddressLine3 identifies the third line
		/// of the business address for this project.
		/// </summary>
		public string BusinessAddressLine3
		{
			get { return GetProperty(BusinessAddressLine3Property); }
		}

		/// <summary>
		/// The BusinessCity identifies the city
		/// of the business address for this project.
		/// </summary>
		public string BusinessCity
		{
			get { return GetProperty(BusinessCityProperty); }
		}

		/// <summary>
		/// The BusinessProvince identifies the province
		/// of the business address for this project.
		/// </summary>
		public IdentityField<Guid> BusinessProvince
		{
			get { return GetProperty(BusinessProvinceProperty); }
		}

		/// <summary>
		/// The BusinessCountryId identifies the country
		/// of the business address for this project.
		/// </summary>
		public IdentityField<string> BusinessCountryId
		{
			get { return GetProperty(BusinessCountryIdProperty); }
		}

		/// <summary>
		/// The BusinessPostal identifies the postal code
		/// of the business address for this project.
		/// </summary>
		public string BusinessPostal
		{
			get { return GetProperty(BusinessPostalProperty); }
		}

		/// <summary>
		/// The HomeAddress identifies the first line
		/// of the home address for this project.
		/// </summary>
		public string HomeAddress
		{
			get { return GetProperty(HomeAddressProperty); }
		}

		/// <summary>
		/// The HomeAddressLine2 identifies the second line
		/// of the home address for this project.
		/// </summary>
		public string HomeAddressLine2
		{
			get { return GetProperty(HomeAddressLine2Property); }
		}

		/// <summary>
		/// The HomeAddressLine3 identifies the third line
		/// of the home address for this project.
		/// </summary>
		public string HomeAddressLine3
		{
			get { return GetProperty(HomeAddressLine3Property); }
		}

		/// <summary>
		/// The HomeCity identifies the city
		/// of the home address for this project.
		/// </summary>
		public string HomeCity
		{
			get { return GetProperty(HomeCityProperty); }
		}

		/// <summary>
		/// The HomeProvince identifies the province
		/// of the home address for this project.
		/// </summary>
		public IdentityField<Guid> HomeProvince
		{
			get { return GetProperty(HomeProvinceProperty); }
		}

		/// <summary>
		/// The HomeCountryId identifies the country
		/// of the home address for this project.
		/// </summary>
		public IdentityField<string> HomeCountryId
		{
			get { return GetProperty(HomeCountryIdProperty); }
		}

		/// <summary>
		/// The HomePostal identifies the postal code
		/// of the home address for this project.
		/// </summary>
		public string HomePostal
		{
			get { return GetProperty(HomePostalProperty); }
		}

		/// <summary>
		/// The OtherAddress identifies the first line
		/// of the other address for this project.
		/// </summary>
		public string OtherAddress
		{
			get { return GetProperty(OtherAddressProperty); }
		}

		/// <summary>
		/// The OtherAddressLine2 identifies the second line
		/// of the other address for this project.
		/// </summary>
		public string OtherAddressLine2
		{
			get { return GetProperty(OtherAddressLine2Property); }
		}

		/// <summary>
		/// The OtherAddressLine3 identifies the third line
		/// of the other address for this project.
		/// </summary>
		public string OtherAddressLine3
		{
			get { return GetProperty(OtherAddressLine3Property); }
		}

		/// <summary>
		/// The OtherCity identifies the city
		/// of the other address for this project.
		/// </summary>
		public string OtherCity
		{
			get { return GetProperty(OtherCityProperty); }
		}

		/// <summary>
		/// The OtherProvince identifies the province
		/// of the other address for this project.
		/// </summary>
		public IdentityField<Guid> OtherProvince
		{
			get { return GetProperty(OtherProvinceProperty); }
		}

		/// <summary>
		/// The OtherCountryId identifies the country
		/// of the other address for this project.
		/// </summary>
		public IdentityField<string> OtherCountryId
		{
			get { return GetProperty(OtherCountryIdProperty); }
		}

		/// <summary>
		/// The OtherPostal identifies the postal code
		/// of the other address for this project.
		/// </summary>
		public string OtherPostal
		{
			get { return GetProperty(OtherPostalProperty); }
		}

		/// <summary>
		/// The BudgetId is the foreign key reference to prpb_budget.
		/// </summary>
		public Guid BudgetId
		{
			get { return GetProperty(BudgetIdProperty); }
		}

		/// <summary>
		/// The AllowEditToAll determines if all resources can edit this project.
		/// </summary>
		public bool AllowEditToAll
		{
			get { return GetProperty(AllowEditToAllProperty); }
		}

		/// <summary>
		/// The AvailableToAll determines if all resources can see this project to which they are
		/// not explicitly assigned.
		/// </summary>
		public bool AvailableToAll
		{
			get { return GetProperty(AvailableToAllProperty); }
		}

		/// <summary>
		/// The BudgetCreatedBy is the budget creator.  It is Guid.Empty if no budget is assigned.
		/// </summary>
		public Guid BudgetCreatedBy
		{
			get { return GetProperty(BudgetCreatedByProperty); }
		}

		/// <summary>
		/// RequestId identifies the request ID.
		/// </summary>
		public Guid RequestId
		{
			get { return GetProperty(RequestIdProperty); }
			set { SetProperty(RequestIdProperty, value); }
		}

		/// <summary>
		/// The ParentTaskTaskAssignmentId is the foreign key reference to acta_task_assignment.
		/// This task assginment represents a project task on the parent project that is
		/// the "Task Driver" for this subproject.
		/// </summary>
		public Guid ParentTaskTaskAssignmentId
		{
			get { return GetProperty(ParentTaskTaskAssignmentIdProperty); }
			set { SetProperty(ParentTaskTaskAssignmentIdProperty, value); }
		}

		/// <summary>
		/// Only in the business services layer so that you
		/// can perform this project status change.
		/// </summary>
		public bool ChangeAllChildrenForStatusing
		{
			// Settable flags like this one are inputs to the save process. They are not loaded
			// project settings.
			get { return GetProperty(ChangeAllChildrenForStatusingProperty); }
			set { SetProperty(ChangeAllChildrenForStatusingProperty, value); }
		}

		/// <summary>
		/// Only in the business services layer so that
		/// you can set some other options later.
		/// </summary>
		public bool UpdateDisplaySubProject
		{
			get { return GetProperty(UpdateDisplaySubProjectProperty); }
			set { SetProperty(UpdateDisplaySubProjectProperty, value); }
		}

		/// <summary>
		/// Only in the business services layer.
		/// </summary>
		public bool LockedTasks
		{
			get { return GetProperty(LockedTasksProperty); }
			set { SetProperty(LockedTasksProperty, value); }
		}

		/// <summary>
		/// Only in the business services layer.
		/// </summary>
		public bool TaskBillableChangedDate
		{
			get { return GetProperty(TaskBillableChangedDateProperty); }
			set { SetProperty(TaskBillableChangedDateProperty, value); }
		}

		/// <summary>
		/// Only in the business services layer.
		/// </summary>
		public bool UpdateIncludePlanned
		{
			get { return GetProperty(UpdateIncludePlannedProperty); }
			set { SetProperty(UpdateIncludePlannedProperty, value); }
		}

		/// <summary>
		/// Only in the business services layer.
		/// </summary>
		public bool UpdateAllowSBLWOUppTSK
		{
			get { return GetProperty(UpdateAllowSblwoUppTskProperty); }
			set { SetProperty(UpdateAllowSblwoUppTskProperty, value); }
		}

		/// <summary>
		/// Only in the business services layer.
		/// </summary>
		public bool UpdateInheritManager
		{
			get { return GetProperty(UpdateInheritManagerProperty); }
			set { SetProperty(UpdateInheritManagerProperty, value); }
		}

		/// <summary>
		/// Sometimes builders of orders want to ignore product defaults (which set work types) -
		/// in which case they should set this to true.
		/// </summary>
		public bool IgnoreProduct
		{
			get { return GetProperty(IgnoreProductProperty); }
			set { SetProperty(IgnoreProductProperty, value); }
		}

		/// <summary>
		/// The CriticalPath determines if this project is a Critical Path project.
		/// </summary>
		public bool CriticalPath
		{
			// Writable, unlike ForceProjectStatus, which is read-only here.
			get { return GetProperty(CriticalPathProperty); }
			set { SetProperty(CriticalPathProperty, value); }
		}

		/// <summary>
		/// The ForceProjectStatus determines if the status type of
		/// project status should be enforced:
		/// In the following project statuses, all the tasks,
		/// time entered and expenses related to this project
		/// can no longer be edited:
		/// Rejected, Closed, Cancelled
		/// </summary>
		public bool ForceProjectStatus
		{
			get { return GetProperty(ForceProjectStatusProperty); }
		}

		/// <summary>
		/// Xml string that represents the Expense Resource table
		/// </summary>
		public string ExpenseResourceXML
		{
			// The XML strings are settable so a caller can pass table data as text.
			get { return GetProperty(ExpenseResourceXmlProperty); }
			set { SetProperty(ExpenseResourceXmlProperty, value); }
		}

		/// <summary>
		/// Xml string that represents the Objectives table
		/// </summary>
		public string ObjectivesXML
		{
			get { return GetProperty(ObjectivesXmlProperty); }
			set { SetProperty(ObjectivesXmlProperty, value); }
		}

		/// <summary>
		/// Xml string that represents the Viewers table
		/// </summary>
		public string ViewersXML
		{
			get { return GetProperty(ViewersXmlProperty); }
			set { SetProperty(ViewersXmlProperty, value); }
		}

		/// <summary>
		/// Xml string that represents the Editors table
		/// </summary>
		public string EditorsXML
		{
			get { return GetProperty(EditorsXmlProperty); }
			set { SetProperty(EditorsXmlProperty, value); }
		}

		/// <summary>
		/// Xml string that represents the ProjectTeam table
		/// </summary>
		public string ProjectTeamXML
		{
			get { return GetProperty(ProjectTeamXmlProperty); }
			set { SetProperty(ProjectTeamXmlProperty, value); }
		}

		/// <summary>
		/// Xml string that represents the Qualification table
		/// </summary>
		public string QualificationXML
		{
			get { return GetProperty(QualificationXmlProperty); }
			set { SetProperty(QualificationXmlProperty, value); }
		}

		/// <summary>
		/// RequestId to find in WF_SessionExtMaxTbl.ID for performing time approvals work and
		/// other unapproved work.
		/// </summary>
		public Guid SessionRequestId
		{
			// Id of a session request, separate from RequestId.
			get { return GetProperty(SessionRequestIdProperty); }
			set { SetProperty(SessionRequestIdProperty, value); }
		}

		/// <summary>
		/// This is the Albezo Professional Services Engagements' definition of control as to how to plan tasks.
		/// If true, users of Albezo will need to plan at the project level, based on timephased planned entries,
		/// to determine task planned values.
		/// </summary>
		public bool RestrictTimePlannedDates
		{
			// The six Restrict flags are independent booleans. This class does not enforce how
			// they combine.
			get { return GetProperty(RestrictTimePlannedDatesProperty); }
			set { SetProperty(RestrictTimePlannedDatesProperty, value); }
		}

		/// <summary>
		/// This is the Albezo Professional Services Engagements' definition of control as to how to plan tasks.
		/// If true, users of Albezo will need to plan at the project level, based on time used,
		/// to determine task planned values.
		/// </summary>
		public bool RestrictTimePlannedEfforts
		{
			get { return GetProperty(RestrictTimePlannedEffortsProperty); }
			set { SetProperty(RestrictTimePlannedEffortsProperty, value); }
		}

		/// <summary>
		/// This is the Albezo Professional Services Engagements' definition of control as to how to plan tasks.
		/// If true, users of Albezo will need to plan at the project level, based on task planned dates,
		/// to determine task assignment planned values.
		/// </summary>
		public bool RestrictTaskPlannedDates
		{
			get { return GetProperty(RestrictTaskPlannedDatesProperty); }
			set { SetProperty(RestrictTaskPlannedDatesProperty, value); }
		}

		/// <summary>
		/// This is the Albezo Professional Services Engagements' definition of control as to how to plan tasks.
		/// If true, users of Albezo will need to plan at the project level, based on task planned effort,
		/// to determine task assignment planned values.
		/// </summary>
		public bool RestrictTaskPlannedEfforts
		{
			get { return GetProperty(RestrictTaskPlannedEffortsProperty); }
			set { SetProperty(RestrictTaskPlannedEffortsProperty, value); }
		}

		/// <summary>
		/// This is the Albezo Professional Services Engagements' definition of control as to how to plan tasks.
		/// If true, users of Albezo will need to plan at the project level, based on task assignment planned dates,
		/// to determine resource planned values.
		/// </summary>
		public bool RestrictTaskAssignmentPlannedDates
		{
			get { return GetProperty(RestrictTaskAssignmentPlannedDatesProperty); }
			set { SetProperty(RestrictTaskAssignmentPlannedDatesProperty, value); }
		}

		/// <summary>
		/// This is the Albezo Professional Services Engagements' definition of control as to how to plan tasks.
		/// If true, users of Albezo will need to plan at the project level, based on task assignment planned effort,
		/// to determine resource planned values.
		/// </summary>
		public bool RestrictTaskAssignmentPlannedEfforts
		{
			get { return GetProperty(RestrictTaskAssignmentPlannedEffortsProperty); }
			set { SetProperty(RestrictTaskAssignmentPlannedEffortsProperty, value); }
		}

		/// <summary>
		/// This is for EngSplitBilling.
		/// </summary>
		public bool EngagementSplitBilling
		{
			get { return GetProperty(EngagementSplitBillingProperty); }
		}

		/// <summary>
		/// Indicates whether or not the Service Scheduler is active.
		/// </summary>
		public bool ServiceSchedulerEnabled
		{
			get { return GetProperty(ServiceSchedulerEnabledProperty); }
			set { SetProperty(ServiceSchedulerEnabledProperty, value); }
		}

		/// <summary>
		/// Indicates whether or not the Service Scheduler was active, 
        /// when the project was retrieved from the database.
		/// </summary>
		private bool OriginalServiceSchedulerEnabled
		{
			// Holds the value loaded from the database. It has no setter, so only loading code
			// sets it, and it stays fixed while ServiceSchedulerEnabled is edited.
			get { return GetProperty(OriginalServiceSchedulerEnabledProperty); }
		}

		/// <summary>
		/// The number of working days on this project.
		/// </summary>
		public int WorkingDays
		{
			get { return GetProperty(WorkingDaysProperty); }
			set { SetProperty(WorkingDaysProperty, value); }
		}

		/// <summary>
		/// The conversion to days for this project.
		/// </summary>
		public decimal ConversionToDay
		{
			// Decimal value, kept separately from WorkingDays. The two are not checked against
			// each other here.
			get { return GetProperty(ConversionToDayProperty); }
			set { SetProperty(ConversionToDayProperty, value); }
		}

		/// <summary>
		/// If this project is using projectteams
		/// </summary>
		public bool ProjectTeamEnabled
		{
			get { return GetProperty(ProjectTeamEnabledProperty); }
		}

		/// <summary>
		/// MetaData
		/// </summary>
		public MetaDataEntityList MetaData
		{
			get
			{
				// Builds a new MetadataCache on every read, and always under the key
				// "ProjectEntity", whatever the instance.
				return new MetadataCache().Get("ProjectEntity");
			}
		}

		/// <summary>
		/// The ProjectAvailableTo list property gets the list of resources currently available to this project.
		/// </summary>
		public ProjectAvailableToEntityList ProjectAvailableTo
		{
			get
			{
				// Loads the list only on first access. Later reads return the same instance, so
				// edits made to it persist for this object.
				if (!FieldManager.FieldExists(ProjectAvailableToProperty))
				{
					// LoadProperty sets the field without running rules or marking the object
					// dirty, so a load on first read does not count as an edit.
					LoadProperty(ProjectAvailableToProperty, ProjectAvailableToEntityList.GetItems(this));
					// Raises a change notification so any bound view sees the list that has just
					// appeared.
					OnPropertyChanged(ProjectAvailableToProperty);
				}
				return GetProperty(ProjectAvailableToProperty);
			}
		}

		/// <summary>
		/// The ProjectObjuectives list property gets the list of objectives for this project.
		/// </summary>
		public ProjectObjectiveEntityList ProjectObjectives
		{
			get
			{
				if (!FieldManager.FieldExists(ProjectObjectivesProperty))
				{
					// This list, and the other lists keyed by ReadProperty(ProjectIdProperty), are
					// fetched by project id. ReadProperty skips the authorization check that
					// GetProperty performs. A list read before the id is set is loaded for
					// whatever id the object holds at that moment and is not reloaded afterwards.
					LoadProperty(ProjectObjectivesProperty, ProjectObjectiveEntityList.GetItems(ReadProperty(ProjectIdProperty)));
					OnPropertyChanged(ProjectObjectivesProperty);
				}
				return GetProperty(ProjectObjectivesProperty);
			}
		}

		/// <summary>
		/// The ProjectTeams list property gets the list of the project team for this project.
		/// </summary>
		public ProjectTeamEntityList ProjectTeams
		{
			get
			{
				if (!FieldManager.FieldExists(ProjectTeamsProperty))
				{
					LoadProperty(ProjectTeamsProperty, ProjectTeamEntityList.GetItems(ReadProperty(ProjectIdProperty)));
					OnPropertyChanged(ProjectTeamsProperty);
				}
				return GetProperty(ProjectTeamsProperty);
			}
		}

		/// <summary>
		/// The ProjectExpenseResources list property gets the list of the expense object list for this project.
		/// </summary>
		public ProjectExpenseResourceEntityList ProjectExpenseResources
		{
			get
			{
				if (!FieldManager.FieldExists(ProjectExpenseResourcesProperty))
				{
					// This list and ProjectAvailableTo receive the whole entity rather than just
					// the id.
					LoadProperty(ProjectExpenseResourcesProperty, ProjectExpenseResourceEntityList.GetItems(this));
					OnPropertyChanged(ProjectExpenseResourcesProperty);
				}
				return GetProperty(ProjectExpenseResourcesProperty);
			}
		}

		/// <summary>
		/// The ProductAssociates list property gets the product associate list.
		/// </summary>
		public ProductAssociateEntityList ProductAssociates
		{
			// This list has no load on first use here. It returns only what was loaded or assigned
			// elsewhere.
			get { return GetProperty(ProductAssociatesProperty); }
			set { SetProperty(ProductAssociatesProperty, value); }
		}

		/// <summary>
		/// The PortfolioMembers list property gets the list of members for this project.
		/// </summary>
		public PortfolioMemberInfoList PortfolioMembers
		{
			get
			{
				if (!FieldManager.FieldExists(PortfolioMembersProperty))
				{
					LoadProperty(PortfolioMembersProperty, PortfolioMemberInfoList.GetItems(ReadProperty(ProjectIdProperty)));
					OnPropertyChanged(PortfolioMembersProperty);
				}
				return GetProperty(PortfolioMembersProperty);
			}
		}

		/// <summary>
		/// The Materials list property gets the list of materials for this project.
		/// </summary>
		public MaterialInfoList Materials
		{
			get
			{
				if (!FieldManager.FieldExists(MaterialsProperty))
				{
					LoadProperty(MaterialsProperty, MaterialInfoList.GetItems(ReadProperty(ProjectIdProperty)));
					OnPropertyChanged(MaterialsProperty);
				}
				return GetProperty(MaterialsProperty);
			}
		}

		/// <summary>
		/// Attachments linked to the project, loaded on first read.
		/// </summary>
		public KnowledgeManagementAttachmentList KnowledgeManagementAttachments
		{
			get
			{
				if (!FieldManager.FieldExists(KnowledgeManagementAttachmentsProperty))
				{
					// Attachments are looked up with the entity code "PROJECT", while TeamFolders
					// uses "PRJ". Each code belongs to its own lookup and cannot be swapped for
					// the other.
					LoadProperty(KnowledgeManagementAttachmentsProperty, KnowledgeManagementAttachmentList.GetKnowledgeManagementAttachments("PROJECT", ReadProperty(ProjectIdProperty)));
					OnPropertyChanged(KnowledgeManagementAttachmentsProperty);
				}
				return GetProperty(KnowledgeManagementAttachmentsProperty);
			}
		}

		/// <summary>
		/// The CoManageMembers list property gets the list of the co-manage members of this project.
		/// </summary>
		public ProjectCoManageMemberEntityList CoManageMembers
		{
			get
			{
				if (!FieldManager.FieldExists(CoManageMembersProperty))
				{
					LoadProperty(CoManageMembersProperty, ProjectCoManageMemberEntityList.GetItems(ReadProperty(ProjectIdProperty)));
					OnPropertyChanged(CoManageMembersProperty);
				}
				return GetProperty(CoManageMembersProperty);
			}
		}

		/// <summary>
		/// The OriginatingRequests list property gets the list of the originating requests associated with this project.
		/// </summary>
		public OriginatingRequestInfoList OriginatingRequests
		{
			get
			{
				if (!FieldManager.FieldExists(OriginatingRequestsProperty))
				{
					LoadProperty(OriginatingRequestsProperty, OriginatingRequestInfoList.GetItems(ReadProperty(ProjectIdProperty)));
					OnPropertyChanged(OriginatingRequestsProperty);
				}
				return GetProperty(OriginatingRequestsProperty);
			}
		}

		/// <summary>
		/// The ProjectTaxation list property gets the list of taxation jurisdictions for this project.
		/// </summary>
		public ProjectTaxationEntity ProjectTaxation
		{
			// Like ProductAssociates, this is not loaded on demand. It returns the stored value or
			// whatever was assigned.
			get { return GetProperty(ProjectTaxationProperty); }
			set { SetProperty(ProjectTaxationProperty, value); }
		}

		/// <summary>
		/// The ProjectDependencies list property gets the list of project dependencies for this project.
		/// </summary>
		public ProjectDependencyInfoList Dependencies
		{
			get
			{
				if (!FieldManager.FieldExists(DependenciesProperty))
				{
					LoadProperty(DependenciesProperty, ProjectDependencyInfoList.GetItems(ReadProperty(ProjectIdProperty)));
					OnPropertyChanged(DependenciesProperty);
				}
				return GetProperty(DependenciesProperty);
			}
		}

		/// <summary>
		/// Gets the list of archived projects and parent projects.
		/// </summary>
		public ProjectAndParentArchivedList ProjectAndParentArchived
		{
			get
			{
				if (!FieldManager.FieldExists(ProjectAndParentArchivedProperty))
				{
					// Requires CustomerId to be loaded, because .Id is read from it directly. The
					// list is keyed on both the project and its customer, and it is not reloaded
					// if the customer changes later.
					LoadProperty(ProjectAndParentArchivedProperty, ProjectAndParentArchivedList.GetItems(ReadProperty(ProjectIdProperty), ReadProperty(CustomerIdProperty).Id));
					OnPropertyChanged(ProjectAndParentArchivedProperty);
				}
				return GetProperty(ProjectAndParentArchivedProperty);
			}
		}

		/// <summary>
		/// Gets the list of subproject of this archived projects.
		/// </summary>
		public SubProjectArchivedList SubProjectArchived
		{
			get
			{
				if (!FieldManager.FieldExists(SubProjectArchivedProperty))
				{
					LoadProperty(SubProjectArchivedProperty, SubProjectArchivedList.GetItems(ReadProperty(ProjectIdProperty)));
					OnPropertyChanged(SubProjectArchivedProperty);
				}
				return GetProperty(SubProjectArchivedProperty);
			}
		}

		/// <summary>
		/// TeamFolder
		/// </summary>
		public TeamFolder.TeamFolderEntityList TeamFolders
		{
			get
			{
				if (!FieldManager.FieldExists(TeamFoldersProperty))
				{
					// Team folders are fetched by the entity code "PRJ" and the project id.
					LoadProperty(TeamFoldersProperty, TeamFolder.TeamFolderEntityList.GetTeamFoldersByEntity("PRJ", ReadProperty(ProjectIdProperty)));
					OnPropertyChanged(TeamFoldersProperty);
				}
				return GetProperty(TeamFoldersProperty);
			}
		}

        /// <summary>
        /// The SplitBillOverrides property that gets or sets the list of split bill overrides for the project.
        /// </summary>
        public ProjectSplitBillOverrideEntityList SplitBillOverrides
        {
            // Not loaded on demand. The object-level split-billing override rule is registered in
            // AddRules.
            get { return GetProperty(SplitBillOverridesProperty); }
            set { SetProperty(SplitBillOverridesProperty, value);}
        }

		#region Rule Methods

		/// <summary>
		/// AddBusinessRules
		/// </summary>
		protected override void AddBusinessRules()
		{
			// Runs the base class registrations first, so rules from the base type are in place
			// before the project-specific rules and the metadata rules are added below.
			base.AddBusinessRules();

			// Page content keys that the loader resolves into captions and messages for the rules
			// registered in AddRules. A key used with GetPageContentValue in AddRules should also
			// be listed here, or its lookup has nothing loaded to draw on. Some keys used below,
			// such as "75335" and "91928", are not in this list.
			MobileList<string> ids = new MobileList<string>();
			ids.Add("97424");
			ids.Add("96211");
			ids.Add("64233");
			ids.Add("75150");
			ids.Add("90356");
			ids.Add("80299");
			ids.Add("96267");
			ids.Add("75150");
			ids.Add("98250");
			ids.Add("96270");
			ids.Add("98190");
			ids.Add("60133");
			ids.Add("96951");
			ids.Add("97029");
			ids.Add("97031");
			ids.Add("97129");
			ids.Add("88013");
			ids.Add("89520");
			ids.Add("97030");
			ids.Add("73322");
			ids.Add("68424");
			ids.Add("68425");
			ids.Add("68426");
			ids.Add("68427");
			ids.Add("68428");
			ids.Add("68429");

			// One command loads both the page content for these keys and the metadata for
			// "ProjectEntity". CSLA normally calls AddBusinessRules once per type, not once per
			// instance, so this load runs once for the type.
			var rulesLoadedCmd = BusinessRulesLoaderCommand.Execute(ids, "ProjectEntity");

			// Its result decides which rules exist for every ProjectEntity, because rules
			// registered here are shared at type level.
			this.AddRules(rulesLoadedCmd.PageContent, rulesLoadedCmd.MetaData);
		}

		/// <summary>
		/// Registers rules from two sources. Metadata rules come first, then the fixed rules.
		/// Either input can be null, and each null source is simply skipped.
		/// </summary>
		private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
		{
			// With no metadata, only the fixed rules below are registered.
			if (metaData != null)
			{
				metaData.AddMetaDataRules(BusinessRules, FieldManager);
			}

			// Every fixed rule is registered only when page content was loaded. If pc is null, the
			// project has no name, type, status, budget, approver or billing rules beyond those
			// from metadata and the base class.
			if (pc != null)
			{
				// Special-character checks run on the description and alternate name. Both share
				// the "96211" text as their second message argument, which ValidateNameRule on
				// Name also uses.
				BusinessRules.AddRule(new ValidateSpecialCharRule(DescriptionProperty, pc.GetPageContentValue("75335"), pc.GetPageContentValue("96211"), -1));
				BusinessRules.AddRule(new ValidateSpecialCharRule(AlternateNameProperty, pc.GetPageContentValue("91928"), pc.GetPageContentValue("96211"), -1));

			// Project type and status are required. These rules pass explicit negative codes (-432
			// and -433) where most rules here pass -9 or -1.
			BusinessRules.AddRule(new StringRequiredRule(ProjectTypeProperty, pc.GetPageContentValue("73322"), -432));
			BusinessRules.AddRule(new StringRequiredRule(ProjectStatusProperty, pc.GetPageContentValue("88013"), -433));

			BusinessRules.AddRule(new ValidateNameRule(NameProperty, pc.GetPageContentValue("97424"), pc.GetPageContentValue("96211"), -1));
			// The rules below pass string.Empty for their message texts, so any message they show
			// is not taken from page content.
			BusinessRules.AddRule(new ValidatePlannedHoursRule(PndhPlannedUnitProperty, string.Empty, string.Empty, -9));
				// Planned start and finish each get their own date rule, so a change to either
				// date rechecks that date.
				BusinessRules.AddRule(new ValidateDateRule(PlannedStartProperty, string.Empty, string.Empty, -9));
				BusinessRules.AddRule(new ValidateDateRule(PlannedFinishProperty, string.Empty, string.Empty, -9));
			BusinessRules.AddRule(new ValidateStatusFrequencyRule(StatusFrequencyProperty, string.Empty, string.Empty, -9));
			// Each budget must lie between 0.00 and 9,999,999,999,999.99. That upper bound has 13
			// digits before the decimal point and 2 after it. For example, 12.5 passes and -0.01
			// fails. The same range applies to labour, expense and other-expense budgets.
			BusinessRules.AddRule(new ValidateDecimalValueRule(LabourBudgetProperty, String.Empty, pc.GetPageContentValue("97029"), 0.0M, 9999999999999.99M, -9));
			BusinessRules.AddRule(new ValidateDecimalValueRule(ExpenseBudgetProperty, String.Empty, pc.GetPageContentValue("97030"), 0.0M, 9999999999999.99M, -9));
			BusinessRules.AddRule(new ValidateDecimalValueRule(OtherExpenseBudgetProperty, String.Empty, pc.GetPageContentValue("97031"), 0.0M, 9999999999999.99M, -9));

			// The customer caption is fetched once for CustomerId and once for WorkPerformedFor,
			// through a separate GetCaptionDescription call each time.
			BusinessRules.AddRule(new ValidateWorkPerformedRule(CustomerIdProperty, string.Empty, GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Customer").Description, -9));
			BusinessRules.AddRule(new ValidateWorkPerformedRule(WorkPerformedForProperty, string.Empty, GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Customer").Description, -9));
			// Each approval rule is attached to both the approval flag and the approver id. A
			// change to either property then rechecks the pairing. Removing one registration would
			// let the other property change without a check.
			BusinessRules.AddRule(new ValidateTimeApproverRule(SecondLevelApprovalProperty, String.Empty, string.Empty, -9));
			BusinessRules.AddRule(new ValidateTimeApproverRule(SecondLevelApprovalIdProperty, String.Empty, string.Empty, -9));
			BusinessRules.AddRule(new ValidateTimeApproversRule(SecondLevelApprovalProperty, String.Empty, string.Empty, -9));
			BusinessRules.AddRule(new ValidateTimeApproversRule(SecondLevelApprovalIdProperty, String.Empty, string.Empty, -9));
			BusinessRules.AddRule(new ValidateAltTimeApproverRule(SecondLevelApprovalProperty, string.Empty, string.Empty, -9));
			BusinessRules.AddRule(new ValidateAltTimeApproverRule(AltSecondLevelApprovalIdProperty, String.Empty, string.Empty, -9));
			BusinessRules.AddRule(new ValidateProjectValueRule(ProjectValueProperty, string.Empty, string.Empty, -9));
			// The value-and-status rule sits on both ProjectValue and ProjectStatus, so editing
			// either one rechecks the combination.
			BusinessRules.AddRule(new ValidateProjectValueAndStatusRule(ProjectValueProperty, string.Empty, string.Empty, -9));
			BusinessRules.AddRule(new ValidateProjectValueAndStatusRule(ProjectStatusProperty, string.Empty, string.Empty, -9));
			BusinessRules.AddRule(new ValidateBillableChangeRule(BillableProperty, string.Empty, string.Empty, -9));
            // With a null primary property, CSLA treats this as an object-level rule. It is not
            // tied to a single field. In CSLA, object-level rules run on a full rule check, not on
            // a property change.
            BusinessRules.AddRule(new ValidateSplitBillingOverrideRule(null, string.Empty, -1));
			BusinessRules.AddRule(new ValidateFPBillingOfficeRule(FPBillingOfficeIdProperty, string.Empty, string.Empty, -9));
			// Watches changes to ServiceSchedulerEnabled. The value read from the database is kept
			// separately in OriginalServiceSchedulerEnabled.
			BusinessRules.AddRule(new ValidateServiceSchedulerChangeRule(ServiceSchedulerEnabledProperty, -9));
			}
		}
		#endregion Rule Methods

		#endregion Business Methods
	}

}
