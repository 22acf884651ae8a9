namespace Albezo.BusinessServices.Task
{
	using System;
	using System.Collections.Generic;
	using System.Data;
	using System.Linq;
	using System.Text;
	using Albezo.BusinessServices.Shared;
	using Albezo.CommonServices.BO;
	using Albezo.CommonServices.BO.Data;
	using Albezo.CommonServices.BO.DataTypes;
	using Albezo.CommonServices.BO.Globalization;
	using Albezo.CommonServices.BO.Rules;
	using Albezo.CommonServices.MetaDataV2;
	using Albezo.CommonServices.Shared;
	using Albezo.CommonServices.Shared.CommandObjects;
	using Csla;
	using Csla.Core;
	using Csla.Data;
	using Csla.Rules;
	using Csla.Serialization;
	using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
	using Csla.Rules.CommonRules;
	using System.Data.Common;
	using System.Data.SqlClient;

	[Serializable]
	public class TaskAssignmentEntity : CPBusinessBase<TaskAssignmentEntity>, IPNDMetadata, IMetadata
	{
		#region Business Properties and Methods
		#region PNDUnitTypeProperty
		/// <summary>
		/// Identifies the PNDUnitType property.
		/// </summary>
		public static readonly PropertyInfo<string> PNDUnitTypeProperty = RegisterProperty<string>(c => c.PNDUnitType);

		/// <summary>
		/// Gets or sets the value Planning Unit Type.
		/// </summary>
		/// <value>The value for the PNDUnitType.</value>  
		public string PNDUnitType
		{
			get { return GetProperty(PNDUnitTypeProperty); }
			set { SetProperty(PNDUnitTypeProperty, value); }
		}
		#endregion

		#region TaskAssignmentId
		/// <summary>
		/// Identifies the TaskAssignmentId property.
		/// </summary>
		public static readonly PropertyInfo<Guid> TaskAssignmentIdProperty = RegisterProperty<Guid>(p => p.TaskAssignmentId);
		/// <summary>
		/// Gets or sets the TaskAssignmentId value.
		/// </summary>
		/// <value>The value for the TaskAssignmentId.</value>  		
		public Guid TaskAssignmentId
		{
			get { return GetProperty(TaskAssignmentIdProperty); }
			set { SetProperty(TaskAssignmentIdProperty, value); }
		}
		#endregion

		#region Task
		/// <summary>
		/// Identifies the Task property.
		/// </summary>
		public static readonly PropertyInfo<IdentityField<Guid>> TaskProperty = RegisterProperty<IdentityField<Guid>>(c => c.Task);
		/// <summary>
		/// Gets or sets the Task value.
		/// </summary>
		/// <value>The value for the Task.</value>  		
		public IdentityField<Guid> Task
		{
			get { return GetProperty(TaskProperty); }
			set { SetProperty(TaskProperty, value); }
		}
		#endregion

		#region Project
		/// <summary>
		/// Identifies the Project property.
		/// </summary>
		public static readonly PropertyInfo<IdentityField<Guid>> ProjectProperty = RegisterProperty<IdentityField<Guid>>(c => c.Project);
		/// <summary>
		/// Gets or sets the Project value.
		/// </summary>
		/// <value>The value for the Project.</value>  		
		public IdentityField<Guid> Project
		{
			get { return GetProperty(ProjectProperty); }
			set { SetProperty(ProjectProperty, value); }
		}
		#endregion

		#region Resource
		/// <summary>
		/// Identifies the Resource property.
		/// </summary>
		public static readonly PropertyInfo<IdentityField<Guid>> ResourceProperty = RegisterProperty<IdentityField<Guid>>(c => c.Resource);
		/// <summary>
		/// Gets or sets the Resource value.
		/// </summary>
		/// <value>The value for the Resource.</value>  		
		public IdentityField<Guid> Resource
		{
			get { return GetProperty(ResourceProperty); }
			set { SetProperty(ResourceProperty, value); }
		}
		#endregion

		#region PlannedStart
		/// <summary>
		/// Identifies the PlannedStart property.
		/// </summary>
		public static readonly PropertyInfo<SmartDate> PlannedStartProperty = RegisterProperty<SmartDate>(c => c.PlannedStart);
		/// <summary>
		/// Gets or sets the PlannedStart value.
		/// </summary>
		/// <value>The value for the PlannedStart.</value>  		
		public SmartDate PlannedStart
		{
			get { return GetProperty(PlannedStartProperty); }
			set { SetProperty(PlannedStartProperty, value); }
		}
		#endregion

		#region PlannedFinish
		/// <summary>
		/// Identifies the PlannedFinish property.
		/// </summary>
		public static readonly PropertyInfo<SmartDate> PlannedFinishProperty = RegisterProperty<SmartDate>(c => c.PlannedFinish);
		/// <summary>
		/// Gets or sets the PlannedFinish value.
		/// </summary>
		/// <value>The value for the PlannedFinish.</value>  		
		public SmartDate PlannedFinish
		{
			get { return GetProperty(PlannedFinishProperty); }
			set { SetProperty(PlannedFinishProperty, value); }
		}
		#endregion

		#region PNDHPlannedUnit
		/// <summary>
		/// Identifies the PNDHPlannedUnit property.
		/// </summary>
		public static readonly PropertyInfo<decimal> PNDHPlannedUnitProperty = RegisterProperty<decimal>(c => c.PNDHPlannedUnit);
		/// <summary>
		/// Gets or sets the PNDHPlannedUnit value.
		/// </summary>
		/// <value>The value for the PNDHPlannedUnit.</value>  		
		public decimal PNDHPlannedUnit
		{
			get { return GetProperty(PNDHPlannedUnitProperty); }
			set { SetProperty(PNDHPlannedUnitProperty, value); }
		}
		#endregion

		#region PNDDPlannedUnit
		/// <summary>
		/// Identifies the PNDDPlannedUnit property.
		/// </summary>
		public static readonly PropertyInfo<decimal> PNDDPlannedUnitProperty = RegisterProperty<decimal>(c => c.PNDDPlannedUnit);
		/// <summary>
		/// Gets or sets the PNDDPlannedUnit value.
		/// </summary>
		/// <value>The value for the PNDDPlannedUnit.</value>  		
		public decimal PNDDPlannedUnit
		{
			get { return GetProperty(PNDDPlannedUnitProperty); }
			set { SetProperty(PNDDPlannedUnitProperty, value); }
		}
		#endregion

		#region PNDFPlannedUnit
		/// <summary>
		/// Identifies the PNDFPlannedUnit property.
		/// </summary>
		public static readonly PropertyInfo<decimal> PNDFPlannedUnitProperty = RegisterProperty<decimal>(c => c.PNDFPlannedUnit);
		/// <summary>
		/// Gets or sets the PNDFPlannedUnit value.
		/// </summary>
		/// <value>The value for the PNDFPlannedUnit.</value>  		
		public decimal PNDFPlannedUnit
		{
			get { return GetProperty(PNDFPlannedUnitProperty); }
			set { SetProperty(PNDFPlannedUnitProperty, value); }
		}
		#endregion

		#region ActualStart
		/// <summary>
		/// Identifies the ActualStart property.
		/// </summary>
		public static readonly PropertyInfo<SmartDate> ActualStartProperty = RegisterProperty<SmartDate>(c => c.ActualStart);
		/// <summary>
		/// Gets or sets the ActualStart value.
		/// </summary>
		/// <value>The value for the ActualStart.</value>  		
		public SmartDate ActualStart
		{
			get { return GetProperty(ActualStartProperty); }
			set { SetProperty(ActualStartProperty, value); }
		}
		#endregion

		#region StatusNotRequired

		/// <summary>
		/// Identifies the StatusNotRequired property.
		/// </summary>
		public static readonly PropertyInfo<bool> StatusNotRequiredProperty = RegisterProperty<bool>(c => c.StatusNotRequired);
		/// <summary>
		/// Gets or sets the StatusNotRequired value.
		/// </summary>
		/// <value>The value for the StatusNotRequired.</value>  		
		public bool StatusNotRequired
		{
			get { return GetProperty(StatusNotRequiredProperty); }
			set { SetProperty(StatusNotRequiredProperty, value); }
		}
		#endregion

		#region ActualFinish
		/// <summary>
		/// Identifies the ActualFinish property.
		/// </summary>
		public static readonly PropertyInfo<SmartDate> ActualFinishProperty = RegisterProperty<SmartDate>(c => c.ActualFinish);
		/// <summary>
		/// Gets or sets the ActualFinish value.
		/// </summary>
		/// <value>The value for the ActualFinish.</value>  		
		public SmartDate ActualFinish
		{
			get { return GetProperty(ActualFinishProperty); }
			set { SetProperty(ActualFinishProperty, value); }
		}
		#endregion

		#region ActualHours
		/// <summary>
		/// Identifies the ActualHours property.
		/// </summary>
		public static readonly PropertyInfo<decimal?> ActualHoursProperty = RegisterProperty<decimal?>(c => c.ActualHours);
		/// <summary>
		/// Gets or sets the ActualHours value.
		/// </summary>
		/// <value>The value for the ActualHours.</value>  		
		public decimal? ActualHours
		{
			get { return GetProperty(ActualHoursProperty); }
			set { SetProperty(ActualHoursProperty, value); }
		}
		#endregion

		#region ActualDays
		/// <summary>
		/// Identifies the ActualDays property.
		/// </summary>
		public static readonly PropertyInfo<decimal?> ActualDaysProperty = RegisterProperty<decimal?>(c => c.ActualDays);
		/// <summary>
		/// Gets or sets the ActualDays value.
		/// </summary>
		/// <value>The value for the ActualDays.</value>  		
		public decimal? ActualDays
		{
			get { return GetProperty(ActualDaysProperty); }
			set { SetProperty(ActualDaysProperty, value); }
		}
		#endregion

		#region ActualFTE
		/// <summary>
		/// Identifies the ActualFTE property.
		/// </summary>
		public static readonly PropertyInfo<decimal?> ActualFTEProperty = RegisterProperty<decimal?>(c => c.ActualFTE);
		/// <summary>
		/// Gets or sets the ActualFTE value.
		/// </summary>
		/// <value>The value for the ActualFTE.</value>  		
		public decimal? ActualFTE
		{
			get { return GetProperty(ActualFTEProperty); }
			set { SetProperty(ActualFTEProperty, value); }
		}
		#endregion

		#region ForecastStart
		/// <summary>
		/// Identifies the ForecastStart property.
		/// </summary>
		public static readonly PropertyInfo<SmartDate> ForecastStartProperty = RegisterProperty<SmartDate>(c => c.ForecastStart);
		/// <summary>
		/// Gets or sets the ForecastStart value.
		/// </summary>
		/// <value>The value for the ForecastStart.</value>  		
		public SmartDate ForecastStart
		{
			get { return GetProperty(ForecastStartProperty); }
			set { SetProperty(ForecastStartProperty, value); }
		}
		#endregion

		#region ForecastFinish
		/// <summary>
		/// Identifies the ForecastFinish property.
		/// </summary>
		public static readonly PropertyInfo<SmartDate> ForecastFinishProperty = RegisterProperty<SmartDate>(c => c.ForecastFinish);
		/// <summary>
		/// Gets or sets the ForecastFinish value.
		/// </summary>
		/// <value>The value for the ForecastFinish.</value>  		
		public SmartDate ForecastFinish
		{
			get { return GetProperty(ForecastFinishProperty); }
			set { SetProperty(ForecastFinishProperty, value); }
		}
		#endregion

		#region RemainingHours
		/// <summary>
		/// Identifies the RemainingHours property.
		/// </summary>
		public static readonly PropertyInfo<decimal?> RemainingHoursProperty = RegisterProperty<decimal?>(c => c.RemainingHours);
		/// <summary>
		/// Gets or sets the RemainingHours value.
		/// </summary>
		/// <value>The value for the RemainingHours.</value>  		
		public decimal? RemainingHours
		{
			get { return GetProperty(RemainingHoursProperty); }
			set { SetProperty(RemainingHoursProperty, value); }
		}
		#endregion

		#region RemainingDays
		/// <summary>
		/// Identifies the RemainingDays property.
		/// </summary>
		public static readonly PropertyInfo<decimal?> RemainingDaysProperty = RegisterProperty<decimal?>(c => c.RemainingDays);
		/// <summary>
		/// Gets or sets the RemainingDays value.
		/// </summary>
		/// <value>The value for the RemainingDays.</value>  		
		public decimal? RemainingDays
		{
			get { return GetProperty(RemainingDaysProperty); }
			set { SetProperty(RemainingDaysProperty, value); }
		}
		#endregion

		#region RemainingFTE
		/// <summary>
		/// Identifies the RemainingFTE property.
		/// </summary>
		public static readonly PropertyInfo<decimal?> RemainingFTEProperty = RegisterProperty<decimal?>(c => c.RemainingFTE);
		/// <summary>
		/// Gets or sets the RemainingFTE value.
		/// </summary>
		/// <value>The value for the RemainingFTE.</value>  		
		public decimal? RemainingFTE
		{
			get { return GetProperty(RemainingFTEProperty); }
			set { SetProperty(RemainingFTEProperty, value); }
		}
		#endregion

		#region PercentComplete
		/// <summary>
		/// Identifies the PercentComplete property.
		/// </summary>
		public static readonly PropertyInfo<decimal?> PercentCompleteProperty = RegisterProperty<decimal?>(c => c.PercentComplete);
		/// <summary>
		/// Gets or sets the PercentComplete value.
		/// </summary>
		/// <value>The value for the PercentComplete.</value>  		
		public decimal? PercentComplete
		{
			get { return GetProperty(PercentCompleteProperty); }
			set { SetProperty(PercentCompleteProperty, value); }
		}
		#endregion

		#region Manager Comment
		/// <summary>
		/// Identifies the ManagerComment property.
		/// </summary>
		public static readonly PropertyInfo<string> ManagerCommentProperty = RegisterProperty<string>(c => c.ManagerComment);
		/// <summary>
		/// Gets or sets the ManagerComment value.
		/// </summary>
		/// <value>The value for the ManagerComment.</value>  		
		public string ManagerComment
		{
			get { return GetProperty(ManagerCommentProperty); }
			set { SetProperty(ManagerCommentProperty, value); }
		}
		#endregion

		#region UserComment
		/// <summary>
		/// Identifies the UserComment property.
		/// </summary>
		public static readonly PropertyInfo<string> UserCommentProperty = RegisterProperty<string>(c => c.UserComment);
		/// <summary>
		/// Gets or sets the Comment value.
		/// </summary>
		/// <value>The value for the Comment.</value>  		
		public string UserComment
		{
			get { return GetProperty(UserCommentProperty); }
			set { SetProperty(UserCommentProperty, value); }
		}
		#endregion

		#region Completed
		/// <summary>
		/// Identifies the Completed property.
		/// </summary>
		public static readonly PropertyInfo<bool> CompletedProperty = RegisterProperty<bool>(c => c.Completed);
		/// <summary>
		/// Gets or sets the Completed value.
		/// </summary>
		/// <value>The value for the Completed.</value>  		
		public bool Completed
		{
			get { return GetProperty(CompletedProperty); }
			set { SetProperty(CompletedProperty, value); }
		}
		#endregion

		#region StatusDescription
		/// <summary>
		/// Identifies the StatusDescription property.
		/// </summary>
		public static readonly PropertyInfo<string> StatusDescriptionProperty = RegisterProperty<string>(c => c.StatusDescription);
		/// <summary>
		/// Gets or sets the StatusDescription value.
		/// </summary>
		/// <value>The value for the StatusDescription.</value>  		
		public string StatusDescription
		{
			get { return GetProperty(StatusDescriptionProperty); }
			set { SetProperty(StatusDescriptionProperty, value); }
		}
		#endregion

		#region TaskLockedProperty
		/// <summary>
		/// Identifies the Task Locked property.
		/// </summary>
		public static readonly PropertyInfo<bool> TaskLockedProperty = RegisterProperty<bool>(c => c.TaskLocked);
		/// <summary>
		/// Gets or sets the TaskLocked value.
		/// </summary>
		/// <value>The value for the TaskLocked.</value>  		
		public bool TaskLocked
		{
			get { return GetProperty(TaskLockedProperty); }
			set { SetProperty(TaskLockedProperty, value); }
		}
		#endregion

		#region StatusFrequency
		/// <summary>
		/// Identifies the StatusFrequency property.
		/// </summary>
		public static readonly PropertyInfo<int> StatusFrequencyProperty = RegisterProperty<int>(c => c.StatusFrequency);
		/// <summary>
		/// Gets or sets the StatusFrequency value.
		/// </summary>
		/// <value>The value for the StatusFrequency.</value>  		
		public int StatusFrequency
		{
			get { return GetProperty(StatusFrequencyProperty); }
			set { SetProperty(StatusFrequencyProperty, value); }
		}
		#endregion

		#region FirstStatusDate
		/// <summary>
		/// Identifies the FirstStatusDate property.
		/// </summary>
		public static readonly PropertyInfo<SmartDate> FirstStatusDateProperty = RegisterProperty<SmartDate>(c => c.FirstStatusDate);
		/// <summary>
		/// Gets or sets the FirstStatusDate value.
		/// </summary>
		/// <value>The value for the FirstStatusDate.</value>  		
		public SmartDate FirstStatusDate
		{
			get { return GetProperty(FirstStatusDateProperty); }
			set { SetProperty(FirstStatusDateProperty, value); }
		}
		#endregion

		#region ProjectCompleted
		/// <summary>
		/// Identifies the ProjectCompleted property.
		/// </summary>
		public static readonly PropertyInfo<bool> ProjectCompletedProperty = RegisterProperty<bool>(c => c.ProjectCompleted);
		/// <summary>
		/// Gets or sets the ProjectCompleted value.
		/// </summary>
		/// <value>The value for the ProjectCompleted.</value>  		
		public bool ProjectCompleted
		{
			get { return GetProperty(ProjectCompletedProperty); }
			set { SetProperty(ProjectCompletedProperty, value); }
		}
		#endregion

		#region WorkingDaysRemaining
		/// <summary>
		/// Identifies the WorkingDaysRemaining property.
		/// </summary>
		public static readonly PropertyInfo<int> WorkingDaysRemainingProperty = RegisterProperty<int>(c => c.WorkingDaysRemaining);
		/// <summary>
		/// Gets or sets the WorkingDaysRemaining value.
		/// </summary>
		/// <value>The value for the WorkingDaysRemaining.</value>  		
		public int WorkingDaysRemaining
		{
			get { return GetProperty(WorkingDaysRemainingProperty); }
			set { SetProperty(WorkingDaysRemainingProperty, value); }
		}
		#endregion

		#region ConversionToDay
		/// <summary>
		/// Identifies the ConversionToDay property.
		/// </summary>
		public static readonly PropertyInfo<decimal> ConversionToDayProperty = RegisterProperty<decimal>(c => c.ConversionToDay);
		/// <summary>
		/// Gets or sets the ConversionToDay value.
		/// </summary>
		/// <value>The value for the ConversionToDay.</value>  		
		public decimal ConversionToDay
		{
			get { return GetProperty(ConversionToDayProperty); }
			set { SetProperty(ConversionToDayProperty, value); }
		}
		#endregion

		#region CreatedOn
		/// <summary>
		/// Identifies the CreatedOn property.
		/// </summary>
		public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
		/// <summary>
		/// Gets the CreatedOn value.
		/// </summary>
		/// <value>The value for the CreatedOn.</value>  		
		public SmartDate CreatedOn
		{
			get { return GetProperty(CreatedOnProperty); }
		}
		#endregion

		#region CreatedBy

		/// <summary>
		/// Identifies the CreatedBy property.
		/// </summary>
		public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);
		/// <summary>
		/// Gets the CreatedBy value.
		/// </summary>
		/// <value>The value for the CreatedBy.</value>  		
		public IdentityField<Guid> CreatedBy
		{
			get { return GetProperty(CreatedByProperty); }
		}
		#endregion

		#region UpdatedOn
		/// <summary>
		/// Identifies the UpdatedOn property.
		/// </summary>
		public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
		/// <summary>
		/// Gets the UpdatedOn value.
		/// </summary>
		/// <value>The value for the UpdatedOn.</value>  		
		public SmartDate UpdatedOn
		{
			get { return GetProperty(UpdatedOnProperty); }
		}
		#endregion

		#region UpdatedBy
		/// <summary>
		/// Identifies the UpdatedBy property.
		/// </summary>
		public static readonly PropertyInfo<IdentityField<Guid?>> UpdatedByProperty = RegisterProperty<IdentityField<Guid?>>(p => p.UpdatedBy);
		/// <summary>
		/// Gets the UpdatedBy value.
		/// </summary>
		/// <value>The value for the UpdatedBy.</value>  		
		public IdentityField<Guid?> UpdatedBy
		{
			get { return GetProperty(UpdatedByProperty); }
		}
		#endregion

		#region Manager
		/// <summary>
		/// Identifies the Manager property.
		/// </summary>
		public static readonly PropertyInfo<IdentityField<Guid>> ManagerProperty = RegisterProperty<IdentityField<Guid>>(c => c.Manager);
		/// <summary>
		/// Gets or sets the Manager value.
		/// </summary>
		/// <value>The value for the Manager.</value>  		
		public IdentityField<Guid> Manager
		{
			get { return GetProperty(ManagerProperty); }
			set { SetProperty(ManagerProperty, value); }
		}
		#endregion

		#region CompletedChanged
		/// <summary>
		/// Identifies the CompletedChanged property.
		/// </summary>
		public static readonly PropertyInfo<bool> CompletedChangedProperty = RegisterProperty<bool>(c => c.CompletedChanged);
		/// <summary>
		/// Gets or sets the CompletedChanged value.
		/// </summary>
		/// <value>The value for the CompletedChanged.</value>  		
		public bool CompletedChanged
		{
			get { return GetProperty(CompletedChangedProperty); }
			set { SetProperty(CompletedChangedProperty, value); }
		}
		#endregion

		#region EarliestTimeDate
		/// <summary>
		/// Identifies the EarliestTimeDate property.
		/// </summary>
		public static readonly PropertyInfo<SmartDate> EarliestTimeDateProperty = RegisterProperty<SmartDate>(c => c.EarliestTimeDate);
		/// <summary>
		/// Gets or sets the EarliestTimeDate value.
		/// </summary>
		/// <value>The value for the EarliestTimeDate.</value>  		
		public SmartDate EarliestTimeDate
		{
			get { return GetProperty(EarliestTimeDateProperty); }
			set { SetProperty(EarliestTimeDateProperty, value); }
		}
		#endregion

		#region LatestTimeDate
		/// <summary>
		/// Identifies the LatestTimeDate property.
		/// </summary>
		public static readonly PropertyInfo<SmartDate> LatestTimeDateProperty = RegisterProperty<SmartDate>(c => c.LatestTimeDate);
		/// <summary>
		/// Gets or sets the LatestTimeDate value.
		/// </summary>
		/// <value>The value for the LatestTimeDate.</value>  		
		public SmartDate LatestTimeDate
		{
			get { return GetProperty(LatestTimeDateProperty); }
			set { SetProperty(LatestTimeDateProperty, value); }
		}
		#endregion

		#region CalculateEffort

		/// <summary>
		/// Identifies the CalculateEffort property.
		/// </summary>
		public static readonly PropertyInfo<bool> CalculateEffortProperty = RegisterProperty<bool>(c => c.CalculateEffort);

		/// <summary>
		/// Gets or sets the CalculateEffort value.
		/// </summary>
		/// <value>The value for the CalculateEffort.</value>
		public bool CalculateEffort
		{
			get { return GetProperty(CalculateEffortProperty); }
			set { SetProperty(CalculateEffortProperty, value); }
		}
		#endregion

		#region RestrictTimePlannedDatesProperty

		/// <summary>
		/// Identifies the RestrictTimePlannedDates property.
		/// </summary>
		public static readonly PropertyInfo<bool> RestrictTimePlannedDatesProperty =
			RegisterProperty<bool>(p => p.RestrictTimePlannedDates);

		/// <summary>
		/// Gets or sets the RestrictTimePlannedDates value.
		/// </summary>
		public bool RestrictTimePlannedDates
		{
			get { return ReadProperty(RestrictTimePlannedDatesProperty); }
			set { SetProperty(RestrictTimePlannedDatesProperty, value); }
		}
		#endregion

		#region RestrictTimePlannedEffortsProperty

		/// <summary>
		/// Identifies the RestrictTimePlannedEfforts property.
		/// </summary>
		public static readonly PropertyInfo<bool> RestrictTimePlannedEffortsProperty =
			RegisterProperty<bool>(p => p.RestrictTimePlannedEfforts);

		/// <summary>
		/// Gets or sets the RestrictTimePlannedEfforts value.
		/// </summary>
		public bool RestrictTimePlannedEfforts
		{
			get { return ReadProperty(RestrictTimePlannedEffortsProperty); }
			set { SetProperty(RestrictTimePlannedEffortsProperty, value); }
		}

		#endregion

		/// <summary>
		/// Gets the MetaData for the task assignment.
		/// </summary>
		/// <value>The MetaData value.</value>
		public MetaDataEntityList MetaData
		{
			get
			{
				// A new cache object is made on each access, and the rules read this property
				// repeatedly while validating.
				MetadataCache mdc = new MetadataCache();
				return mdc.Get("TaskAssignmentEntity");
			}
		}

		/// <summary>
		/// Implements Business Rule overriding the base class method
		///  and additional validation rules are added.
		/// </summary>
		protected override void AddBusinessRules()
		{
			base.AddBusinessRules();
			PageContentColumnNameList pnList = new PageContentColumnNameList();

			pnList.Add(CommonTextPageID.CommonTextTaskAssignmentPercentCompletn);//"98260"
			pnList.Add(CommonTextPageID.CommonTextTaskAssignmentRemainingHrs);//98257
			pnList.Add(CommonTextPageID.CommonTextTaskAssignmentEntryWeek);//143938
			pnList.Add(CommonTextPageID.CommonTextValidateForecastBetween);//95907
			pnList.Add((CommonTextPageID.CommonTextTaskAssignmentActualstartlater));//91280
			pnList.Add((CommonTextPageID.CommonTextValidateForecastBetween));

			// Loads the page text and metadata for the listed ids in one command. The rules read
			// their messages from this.
			BusinessRulesLoaderCommand command = BusinessRulesLoaderCommand.Execute(pnList, "TaskAssignmentEntity");
			AddRules(command.PageContent, command.MetaData);
		}

		private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
		{
			// Metadata rules are added only when metadata exists. The custom rules below still
			// call MetaData at run time, and they return nothing when it lacks the field.
			if (metaData != null && metaData.Count > 0)
			{
				metaData.AddMetaDataRules(BusinessRules, FieldManager);
			}

			if (pc != null)//Should never be null...
			{
				#region Task Assignment
				// Validating the Decimal Values
				BusinessRules.AddRule(new ValidateRemainingEffortRule(RemainingHoursProperty));
				BusinessRules.AddRule(new ValidateRemainingEffortRule(RemainingDaysProperty));
				BusinessRules.AddRule(new ValidateRemainingEffortRule(RemainingFTEProperty));
				// Validating the Percent Complete Values
				BusinessRules.AddRule(new ValidatePercentCompleteRule(PercentCompleteProperty));
				
				// Validatey the Remaining Value 
				BusinessRules.AddRule(new MaxValueRule<decimal>(RemainingHoursProperty, pc.GetPageContentValue("98260"), "98257", 99999.999m));
				// Validate the Percent complete
				BusinessRules.AddRule(new ValidateDecimalValueRule(PercentCompleteProperty, "90814", decimal.Zero, 100m));
				//Validating the forecast Dates
				BusinessRules.AddRule(new ValidateForecastDate(ForecastStartProperty));
				BusinessRules.AddRule(new ValidateForecastDate(ForecastFinishProperty));
				// Check for the Dependency of forecast date on each other.
				BusinessRules.AddRule(new Dependency(ForecastStartProperty, ForecastFinishProperty));
				#endregion
			}
		}
		#endregion

		#region Validation Rules

		/// <summary>
		/// Validates the remaining-effort field that matches the user's planning unit (hours, days
		/// or FTE) against that field's metadata. The checks are mandatory, duplicate warning,
		/// maximum and minimum. The rule is registered on all three properties, and each instance
		/// returns early unless its property is the one for the current unit.
		/// </summary>
		private class ValidateRemainingEffortRule : CPBusinessRule
		{
			public ValidateRemainingEffortRule(IPropertyInfo primaryProperty)
				: base(primaryProperty, string.Empty, string.Empty)
			{
				InputProperties = new List<IPropertyInfo> { primaryProperty };
			}

			protected override void Execute(IRuleContext context)
			{
				int metaDataPropertyIndex = -1;
				TaskAssignmentEntity target = (TaskAssignmentEntity)context.Target;
				// This starts at -1 and is replaced in every recognised unit case. For an
				// unrecognised PNDUnitType the index stays -1, no metadata entity is found, and
				// nothing is validated.
				decimal? remainingEffort = (decimal?)metaDataPropertyIndex;

				//Decide the remaining property based on the Planning Unit of the user
				switch (target.PNDUnitType)
				{
					case Constants.Hour:
						remainingEffort = target.RemainingHours;
						metaDataPropertyIndex = target.MetaData.IndexOf(Constants.MetaDataTaskAssignmentRemainHrs);
						if (PrimaryProperty != RemainingHoursProperty) { return; }
						break;
					case Constants.Day:
						remainingEffort = target.RemainingDays;
						metaDataPropertyIndex = target.MetaData.IndexOf(Constants.MetaDataTaskAssignmentRemainDays);
						if (PrimaryProperty != RemainingDaysProperty) { return; }
						break;
					case Constants.FTEFull:
						remainingEffort = target.RemainingFTE;
						metaDataPropertyIndex = target.MetaData.IndexOf(Constants.MetaDataTaskAssignmentRemainFTE);
						if (PrimaryProperty != RemainingFTEProperty) { return; }
						break;
				}

				MetaDataEntity entity = metaDataPropertyIndex > -1 ? target.MetaData.ElementAt(metaDataPropertyIndex) : null;

				if (entity != null)
				{
					//Validate mandatory 
					if (!remainingEffort.HasValue && entity.IsFieldMandatory())
					{
						string mandMsg = PageContentNameValueList.GetStrings(CommonTextPageID.CommonTextSomeFieldsMayNotBeBlank).GetPageContentValue(CommonTextPageID.CommonTextSomeFieldsMayNotBeBlank, entity.FieldCaption);
						context.AddErrorResult(PrimaryProperty, mandMsg);
					}
					//Validate Unique
					if (remainingEffort.HasValue && entity.DuplicateCheck.Equals(Constants.DuplicateCheckWarn))
					{
						// This runs a database duplicate lookup every time the rule executes with
						// a value, but only when the metadata asks for a duplicate warning. The
						// current assignment Id is passed, presumably so its own row does not
						// count.
						if (DuplicateCheckCommand.GetDuplicateCheck(entity.Entity, entity.Field, remainingEffort.Value.ToString(), target.TaskAssignmentId).DuplicateFound)
						{
							string dupMsg = PageContentNameValueList.GetStrings(CommonTextPageID.CommonTextTaskAssignmentDuplWarning).GetPageContentValue(CommonTextPageID.CommonTextTaskAssignmentDuplWarning, entity.FieldCaption, remainingEffort.Value.ToString());
							context.AddErrorResult(PrimaryProperty, dupMsg);
						}
					}
					// A configured Maximum of zero means "unset", so the system maximum is used
					// instead. A resulting zero disables the maximum check. For example, Maximum 0
					// with SystemMaximum 99999 rejects 100000.
					decimal maxVal = (entity.Maximum == decimal.Zero) ? entity.SystemMaximum : entity.Maximum;
					//Validate Maximum
					if (remainingEffort.HasValue && remainingEffort.Value > maxVal && maxVal != decimal.Zero)
					{
						string maxMsg = PageContentNameValueList.GetStrings(CommonTextPageID.CommonTextTaskAssignmentRemainWrnMax).GetPageContentValue(CommonTextPageID.CommonTextTaskAssignmentRemainWrnMax, entity.FieldCaption,
							string.Format(string.Format("{{0:{0}}}", entity.Format), maxVal));
						context.AddErrorResult(PrimaryProperty, maxMsg);
					}
					// The minimum is checked only when a minimum or maximum is configured. This
					// keeps an all-zero configuration from enforcing a minimum of 0.
					if (entity.Minimum != decimal.Zero || entity.Maximum != decimal.Zero)
					{
						//Validate Minimum
						if (remainingEffort.HasValue && remainingEffort.Value < entity.Minimum)
						{
							string minMsg = PageContentNameValueList.GetStrings(CommonTextPageID.CommonTextTaskAssignmentRemainWrnMin).GetPageContentValue(CommonTextPageID.CommonTextTaskAssignmentRemainWrnMin, entity.FieldCaption,
								string.Format(String.Format("{{0:{0}}}", entity.Format), entity.Minimum));
							context.AddErrorResult(PrimaryProperty, minMsg);
						}
					}
				}
			}
		}

		/// <summary>
		/// Applies the same metadata checks as the remaining-effort rule to PercentComplete. The
		/// separate 0 to 100 range rule is registered in AddRules.
		/// </summary>
		private class ValidatePercentCompleteRule : CPBusinessRule
		{
			public ValidatePercentCompleteRule(IPropertyInfo primaryProperty)
				: base(primaryProperty, string.Empty, string.Empty)
			{
				InputProperties = new List<IPropertyInfo> { primaryProperty };
			}

			protected override void Execute(IRuleContext context)
			{
				TaskAssignmentEntity target = (TaskAssignmentEntity)context.Target;
				decimal? remainingEffort = target.PercentComplete;
				int metaDataPropertyIndex = target.MetaData.IndexOf(Constants.MetaDataTaskAssignmentPerComp);
				MetaDataEntity entity = metaDataPropertyIndex > -1 ? target.MetaData.ElementAt(metaDataPropertyIndex) : null;

				if (entity != null)
				{
					//Validate mandatory 
					if (!remainingEffort.HasValue && entity.IsFieldMandatory())
					{
						string mandMsg = PageContentNameValueList.GetStrings(CommonTextPageID.CommonTextSomeFieldsMayNotBeBlank).GetPageContentValue(CommonTextPageID.CommonTextSomeFieldsMayNotBeBlank, entity.FieldCaption);
						context.AddErrorResult(PrimaryProperty, mandMsg);
					}
					//Validate Unique
					if (remainingEffort.HasValue && entity.DuplicateCheck.Equals(Constants.DuplicateCheckWarn))
					{
						if (DuplicateCheckCommand.GetDuplicateCheck(entity.Entity, entity.Field, remainingEffort.Value.ToString(), target.TaskAssignmentId).DuplicateFound)
						{
							string dupMsg = PageContentNameValueList.GetStrings(CommonTextPageID.CommonTextTaskAssignmentDuplWarning).GetPageContentValue(CommonTextPageID.CommonTextTaskAssignmentDuplWarning, entity.FieldCaption, remainingEffort.Value.ToString());
							context.AddErrorResult(PrimaryProperty, dupMsg);
						}
					}
					decimal maxVal = (entity.Maximum == decimal.Zero) ? entity.SystemMaximum : entity.Maximum;
					//Validate Maximum
					if (remainingEffort.HasValue && remainingEffort.Value > maxVal && maxVal != decimal.Zero)
					{
						string maxMsg = PageContentNameValueList.GetStrings(CommonTextPageID.CommonTextTaskAssignmentRemainWrnMax).GetPageContentValue(CommonTextPageID.CommonTextTaskAssignmentRemainWrnMax, entity.FieldCaption,
							string.Format(string.Format("{{0:{0}}}", entity.Format), maxVal));
						context.AddErrorResult(PrimaryProperty, maxMsg);
					}
					if (entity.Minimum != decimal.Zero || entity.Maximum != decimal.Zero)
					{
						//Validate Minimum
						if (remainingEffort.HasValue && remainingEffort.Value < entity.Minimum)
						{
							string minMsg = PageContentNameValueList.GetStrings(CommonTextPageID.CommonTextTaskAssignmentRemainWrnMin).GetPageContentValue(CommonTextPageID.CommonTextTaskAssignmentRemainWrnMin, entity.FieldCaption,
								string.Format(String.Format("{{0:{0}}}", entity.Format), entity.Minimum));
							context.AddErrorResult(PrimaryProperty, minMsg);
						}
					}
				}
			}
		}

		/// <summary>
		/// Checks forecast dates. On ForecastFinish, an ActualStart later than ForecastFinish adds
		/// an error and stops, so the start/finish order error is not also reported. On either
		/// property, ForecastStart later than ForecastFinish is an error. An empty date skips its
		/// comparison.
		/// </summary>
		private class ValidateForecastDate : CPBusinessRule
		{
			#region Construction
			public ValidateForecastDate(IPropertyInfo primaryProperty)
				: base(primaryProperty, string.Empty, string.Empty)
			{
				InputProperties = new List<IPropertyInfo> { primaryProperty };
			}
			#endregion

			#region Validation
			protected override void Execute(IRuleContext context)
			{
				var target = (TaskAssignmentEntity)context.Target;

				//validate both forecast dates
				if (PrimaryProperty == ForecastFinishProperty)
				{
					//Make sure forecast finish is not less than the actual start date.
					if (!target.ActualStart.IsEmpty)
					{
						if (!target.ForecastFinish.IsEmpty && target.ActualStart > target.ForecastFinish)
						{
							string param = CommonTextPageID.CommonTextValidateForecastBetween;
							string validationMessage = PageContentNameValueList.GetStrings(param).GetPageContentValue(param, target.ActualStart);
							context.AddErrorResult(PrimaryProperty, validationMessage);
							return;
						}
					}
				}

				//Make sure forecast start isn't less than forecast finish.
				if (!target.ForecastStart.IsEmpty)
				{
					if (!target.ForecastFinish.IsEmpty && target.ForecastStart > target.ForecastFinish)
					{
						string param = CommonTextPageID.CommonTextTaskAssignmentActualstartlater;
						string validationMessage = PageContentNameValueList.GetStrings(param).GetPageContentValue(param);
						context.AddErrorResult(PrimaryProperty, validationMessage);
					}
				}

			}
			#endregion
		}

		#endregion

		#region Factory Methods

		/// <summary>
		/// Initializes a new instance of the <see cref="TaskAssignmentEntity"/> class.
		/// </summary>
		public TaskAssignmentEntity()
		{
			// Turns off IEditableObject handling, so data binding does not begin or cancel edits
			// on this object by itself.
			DisableIEditableObject = true;
		}

		/// <summary>
		/// Factory method. Creates a new <see cref="TaskAssignmentEntity"/> object in memory.
		/// </summary>
		/// <returns>A reference to the created <see cref="TaskAssignmentEntity"/> object.</returns>
		public static TaskAssignmentEntity NewTaskAssignment()
		{
			// Execute the create dataportal call.
			return DataPortal.Create<TaskAssignmentEntity>(new SingleCriteria<TaskAssignmentEntity, Guid>(Guid.NewGuid()));
		}

		/// <summary>
		/// Factory method. Creates a new <see cref="TaskAssignmentEntity"/> object.
		/// </summary>
		/// <param name="newTaskAssignmentEntityId">The Primary Key value.</param>
		/// <returns>A reference to the created <see cref="TaskAssignmentEntity"/> object.</returns>
		public static TaskAssignmentEntity NewTaskAssignment(Guid newTaskAssignmentEntityId)
		{
			// Execute the create dataportal call.
			return DataPortal.Create<TaskAssignmentEntity>(new SingleCriteria<TaskAssignmentEntity, Guid>(newTaskAssignmentEntityId));
		}

		/// <summary>
		/// Factory method. Loads a <see cref="TaskAssignmentEntity"/> object, based on given parameters.
		/// </summary>
		/// <param name="taskId">The Id parameter of the TaskAssignmentEntity to fetch.</param>
		/// <param name="resourceId">The ResourceId parameter of the TaskAssignmentEntity to fetch.</param>
		/// <returns>A reference to the fetched <see cref="TaskAssignmentEntity"/> object.</returns>
		public static TaskAssignmentEntity GetTaskAssignment(Guid taskId, Guid resourceId)
		{
			// Execute the fetch dataportal call.
			return DataPortal.Fetch<TaskAssignmentEntity>(new CriteriaGetTaskAssignment(taskId, resourceId));
		}

		/// <summary>
		/// Factory method. Deletes the TaskAssignmentEntity object, based on given parameters.
		/// </summary>
		/// <param name="id">The Id of the TaskAssignmentEntity to delete.</param>
		public static void DeleteTaskAssignment(Guid id)
		{
			DataPortal.Delete<TaskAssignmentEntity>(new SingleCriteria<TaskAssignmentEntity, Guid>(id));
		}
		#endregion
		//Initialize Lists
		/// <summary>
		/// Initialize the Lists
		/// </summary>
		protected void InitializeLists()
		{
		}

		#region Data Access - Create, Fetch
		/// <summary>
		/// Loads default values for the <see cref="TaskAssignmentEntity"/> object properties.
		/// </summary>
		protected void DataPortal_Create(SingleCriteria<TaskAssignmentEntity, Guid> criteria)
		{
			InitializeIdentityFields();
			InitializeLists();

			// The Id from the criteria, a new Guid in the parameterless factory, is loaded without
			// running the rules. CheckRules then runs once for the whole object.
			LoadProperty<Guid>(TaskAssignmentIdProperty, criteria.Value);
			BusinessRules.CheckRules();
		}

		/// <summary>
		/// Loads a <see cref="TaskAssignmentEntity"/> object from the database.
		/// </summary>
		protected void DataPortal_Fetch(CriteriaGetTaskAssignment criteria)
		{
			InitializeIdentityFields();
			InitializeLists();

			SqlDatabase db = CPUtilities.CreateDatabase();

			using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "daTaskAssignmentEdit_GetPK"))
			{
				db.AddInParameter(cmd, "@TaskId", DbType.Guid, criteria.TaskId);
				db.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
				db.AddInParameter(cmd, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
				using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
				{
					// Only the first row is used. No row throws RecordNotFoundException, so
					// callers never get an empty object.
					if (dr.Read())
					{
						Fetch(dr);
					}
					else
						throw new RecordNotFoundException();
				}
			}
			// Rules run after loading, so the broken-rule state reflects the stored values as soon
			// as the fetch ends.
			BusinessRules.CheckRules();
		}

		/// <summary>
		/// Loads properties from the current data reader row.
		/// </summary>
		/// <param name="reader">The SafeDataReader currently being used.</param>
		protected void Fetch(CPSafeDataReader reader)
		{
			LoadProperty<Guid>(TaskAssignmentIdProperty, reader.GetGuid("TaskAssignmentId"));
			LoadProperty<decimal>(PNDHPlannedUnitProperty, reader.GetDecimal("plannedhours"));
			LoadProperty<decimal>(PNDDPlannedUnitProperty, reader.GetDecimal("planneddays"));
			LoadProperty<decimal>(PNDFPlannedUnitProperty, reader.GetDecimal("plannedfte"));
			LoadProperty<IdentityField<Guid>>(ResourceProperty, reader.GetIdentityField("resourceid", "rname", "ralternatename"));
			LoadProperty<bool>(CompletedProperty, reader.GetBoolean("completed"));
			LoadProperty<string>(StatusDescriptionProperty, reader.GetString("statusdescription"));
			LoadProperty<IdentityField<Guid>>(ProjectProperty, reader.GetIdentityField("projectid", "pname", "palternatename", "pfullname"));
			LoadProperty<IdentityField<Guid>>(TaskProperty, reader.GetIdentityField("taskid", "tname"));
			LoadProperty<bool>(TaskLockedProperty, reader.GetBoolean("locked"));
			LoadProperty<SmartDate>(PlannedStartProperty, reader.GetSmartDate("plannedstart"));
			LoadProperty<SmartDate>(PlannedFinishProperty, reader.GetSmartDate("plannedfinish"));
			LoadProperty<SmartDate>(ForecastStartProperty, reader.GetSmartDate("forecaststart"));
			LoadProperty<SmartDate>(ForecastFinishProperty, reader.GetSmartDate("forecastfinish"));
			LoadProperty<decimal?>(RemainingHoursProperty, reader.GetDecimal("remaininghours"));
			LoadProperty<decimal?>(RemainingDaysProperty, reader.GetDecimal("remainingdays"));
			LoadProperty<decimal?>(RemainingFTEProperty, reader.GetDecimal("remainingfte"));
			LoadProperty<decimal?>(PercentCompleteProperty, reader.GetDecimal("percentcomplete"));
			LoadProperty<string>(ManagerCommentProperty, reader.GetString("managercomment"));
			LoadProperty<string>(UserCommentProperty, reader.GetString("usercomment"));
			LoadProperty<decimal?>(ActualHoursProperty, reader.GetDecimal("actualhours"));
			LoadProperty<decimal?>(ActualDaysProperty, reader.GetDecimal("actualdays"));
			LoadProperty<decimal?>(ActualFTEProperty, reader.GetDecimal("actualfte"));
			LoadProperty<SmartDate>(ActualStartProperty, reader.GetSmartDate("actualstart"));
			LoadProperty<SmartDate>(ActualFinishProperty, reader.GetSmartDate("actualfinish"));
			LoadProperty<bool>(StatusNotRequiredProperty, reader.GetBoolean("statusnotrequired"));
			// The column is read as a 16-bit value and widened into the int property.
			LoadProperty<int>(StatusFrequencyProperty, reader.GetInt16("statusfrequency"));
			LoadProperty<SmartDate>(FirstStatusDateProperty, reader.GetSmartDate("firststatusdate"));
			LoadProperty<bool>(ProjectCompletedProperty, reader.GetBoolean("projectcompleted"));
			LoadProperty<SmartDate>(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));
			LoadProperty<IdentityField<Guid>>(CreatedByProperty, reader.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
			LoadProperty<SmartDate>(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
			LoadProperty<IdentityField<Guid?>>(UpdatedByProperty, reader.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
			LoadProperty<IdentityField<Guid>>(ManagerProperty, reader.GetIdentityField("managerid", "managername", "manageralternatename", "managerfullname"));
			LoadProperty<SmartDate>(EarliestTimeDateProperty, reader.GetSmartDate("earliesttimedate"));
			LoadProperty<SmartDate>(LatestTimeDateProperty, reader.GetSmartDate("latesttimedate"));
			// The planning unit comes from the logged-in user rather than from the row, and the
			// effort rule relies on it to choose which remaining field to validate.
			LoadProperty<string>(PNDUnitTypeProperty, PlanningInDays.UserUnitType(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), "PRJ"));
			LoadProperty<bool>(RestrictTimePlannedDatesProperty, reader.GetBoolean("RestrictTimePlannedDates"));
			LoadProperty<bool>(RestrictTimePlannedEffortsProperty, reader.GetBoolean("RestrictTimePlannedEfforts"));			
		}
		#endregion

		#region Data Access - Insert, Update, Self Delete
		/// <summary>
		/// Inserts a new <see cref="TaskAssignmentEntity"/> object in the database.
		/// </summary>
		protected override void DataPortal_Insert()
		{
			//Not Implemented
		}

		/// <summary>
		/// Updates in the database all changes made to the <see cref="TaskAssignmentEntity"/> object.
		/// </summary>
		protected override void DataPortal_Update()
		{
			// UpdatedBy is set to the logged-in user before the SQL is built, because its DBValue
			// feeds both @UpdatedBy here and the completion procedure. The GlobalContext
			// "LoggedInUser" entry must hold a valid Guid string, or the Guid constructor throws.
			LoadProperty<IdentityField<Guid?>>(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
			bool asActive = false;
			SqlDatabase db = CPUtilities.CreateDatabase();

			// The SET list is built from the current state. The RemainingHours, PercentComplete,
			// comments and forecast dates are always written, and Statused and StatusDate are
			// always stamped. Only the status and actual-date clauses vary.
			StringBuilder strSql = new StringBuilder(512);
			strSql.Append("UPDATE   dbo.TaskAssignment ");
			strSql.Append("SET     RemainingHours = @RemainingHours ");
			strSql.Append("        ,PercentComplete = @PercentComplete ");
			strSql.Append("        ,ConversionToDay = @ConversionToDay ");
			strSql.Append("        ,WorkingDaysRemaining = @WorkingDaysRemaining ");
			strSql.Append("        ,ResourceComment = @ResourceComment ");
			strSql.Append("        ,ManagerComment = @ManagerComment ");
			strSql.Append("        ,Statused = 1 ");
			strSql.Append("        ,StatusDate = GetDate() ");

			// TaskStatus is written as 'C' when completed and as 'A' when open with an
			// ActualStart. An open assignment with no ActualStart leaves TaskStatus as it is.
			if (Completed)
			{
				strSql.Append("        ,TaskStatus = 'C' ");
			}
			else if (!Completed)
			{
				if (ActualStart.IsEmpty == false)
				{
					strSql.Append("        ,TaskStatus = 'A' ");
				}

			}

			// The four branches choose how the actual dates are written. Not completed with no
			// time booked clears ActualStart, ActualFinish and ActualHours. Not completed with
			// time booked clears only ActualFinish and takes ActualStart from the earliest time
			// date. Completed with no time booked writes ActualFinish into both dates and sets
			// ActualHours to 0. Completed with time booked writes both dates. The order matters:
			// the bare "else if (Completed)" is reached only once the no-time case has already
			// been taken out.
			if (!Completed && LatestTimeDate == DateTime.MinValue)
			{
				strSql.Append("    ,ActualFinish = NULL ,ActualStart = NULL ,ActualHours=NULL ");
			}
			else if (LatestTimeDate != DateTime.MinValue && !Completed)
			{
				strSql.Append("    ,ActualFinish = NULL ,ActualStart = @ActualStart ");
				asActive = true;
			}
			else if (Completed && LatestTimeDate == DateTime.MinValue)
			{
				strSql.Append("    ,ActualFinish = @ActualFinish ,ActualStart = @ActualFinish ,ActualHours=0 ");

			}
			else if (Completed)
			{
				strSql.Append("    ,ActualFinish = @ActualFinish ,ActualStart = @ActualStart ");
				asActive = true;
			}

			strSql.Append("        ,ForecastStart = @ForecastStart ");
			strSql.Append("        ,ForecastFinish = @ForecastFinish ");
			strSql.Append("        ,UpdatedOn = GetDate() ");
			strSql.Append("        ,UpdatedBy = @UpdatedBy ");
			strSql.Append(" WHERE TaskId = @TaskId and Resourceid = @Resourceid ");

			DbConnection conn;
			using (conn = (SqlConnection)db.CreateConnection())
			{
				conn.Open();
				// The assignment UPDATE, the task completion call and the child updates all share
				// this transaction. Any exception rolls all of them back and is rethrown to the
				// caller.
				DbTransaction tx = conn.BeginTransaction();
				try
				{	
					// Called inside the try, so an exception from it rolls back the transaction.
					// Its return value is not used.
					WorkgroupMemberInfo.GetWorkgroupMemberInfo(Resource.Id);

					using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, strSql.ToString()))
					{
						cmd.Connection = conn;
						cmd.Transaction = tx;
						// Only the hours column is written here. RemainingDays and RemainingFTE
						// are not part of the UPDATE.
						db.AddInParameter(cmd, "@RemainingHours", DbType.Decimal, ReadProperty<decimal?>(RemainingHoursProperty));
						db.AddInParameter(cmd, "@PercentComplete", DbType.Decimal, ReadProperty<decimal?>(PercentCompleteProperty));
						db.AddInParameter(cmd, "@ConversionToDay", DbType.Decimal, ReadProperty(ConversionToDayProperty));
						db.AddInParameter(cmd, "@WorkingDaysRemaining", DbType.Int32, ReadProperty<int>(WorkingDaysRemainingProperty));
						db.AddInParameter(cmd, "@ResourceComment", DbType.String, ReadProperty<string>(UserCommentProperty));
						// @ActualFinish is always added, even when the chosen branch does not use
						// it. An extra unused parameter is harmless to the statement.
						db.AddInParameter(cmd, "@ActualFinish", DbType.DateTime, ReadProperty<SmartDate>(ActualFinishProperty));
						db.AddInParameter(cmd, "@ManagerComment", DbType.String, ReadProperty<string>(ManagerCommentProperty));
						db.AddInParameter(cmd, "@ForecastStart", DbType.DateTime, ReadProperty<SmartDate>(ForecastStartProperty));
						db.AddInParameter(cmd, "@ForecastFinish", DbType.DateTime, ReadProperty<SmartDate>(ForecastFinishProperty));
						db.AddInParameter(cmd, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
						db.AddInParameter(cmd, "@TaskId", DbType.Guid, ReadProperty(TaskProperty).Id);
						db.AddInParameter(cmd, "@Resourceid", DbType.Guid, ReadProperty(ResourceProperty).Id);
						// @ActualStart is added only when a branch above put it into the SQL text,
						// so asActive has to be set in exactly those branches. It is filled from
						// EarliestTimeDate, not from the ActualStart property.
						if (asActive)
						{
							db.AddInParameter(cmd, "@ActualStart", DbType.DateTime, ReadProperty(EarliestTimeDateProperty));
						}
						cmd.ExecuteNonQuery();
					}

					// The task completion procedure runs only when CompletedChanged is set. Saving
					// with an unchanged Completed flag leaves the task status alone. The inner
					// condition is always true, so Completed only picks the direction.
					if (CompletedChanged)
					{

						if (Completed || !Completed)
						{
							CompleteUncompleteTasks(tx, Completed);
						}

					}
					// Children are saved inside the same transaction before the commit, so a
					// failure in a child also undoes the assignment update.
					FieldManager.UpdateChildren(tx);
					tx.Commit();
				}
				catch (Exception)
				{
					tx.Rollback();
					throw;
				}
				conn.Close();
			}
		}

		/// <summary>
		/// Runs the CompleteTasks procedure on the caller's connection and transaction, so the task
		/// status change commits or rolls back together with the assignment UPDATE. The procedure
		/// is keyed by project, task and resource, and the updating user is recorded.
		/// </summary>
		private void CompleteUncompleteTasks(DbTransaction tx, bool completed)
		{
			SqlDatabase db = CPUtilities.CreateDatabase();
			using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "CompleteTasks"))
			{
				cmd.Connection = tx.Connection;
				cmd.Transaction = tx;
				db.AddInParameter(cmd, "@ProjectId", DbType.Guid, ReadProperty(ProjectProperty).Id);
				db.AddInParameter(cmd, "@TaskId", DbType.Guid, ReadProperty(TaskProperty).Id);
				db.AddInParameter(cmd, "@Resourceid", DbType.Guid, ReadProperty(ResourceProperty).Id);
				db.AddInParameter(cmd, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
				// @ManualComplete is passed as -1 only when reopening. For completion the
				// parameter is left off, and the procedure's own default applies.
				if (!completed)
				{
					db.AddInParameter(cmd, "@ManualComplete", DbType.Int16, -1);				
				}

				cmd.ExecuteNonQuery();
			}
		}

		/// <summary>
		/// Self deletes the <see cref="TaskAssignmentEntity"/> object from database.
		/// </summary>
		protected override void DataPortal_DeleteSelf()
		{
			// Delegates to DataPortal_Delete with the assignment's own Id.
			DataPortal_Delete(new SingleCriteria<TaskAssignmentEntity, Guid>(ReadProperty(TaskAssignmentIdProperty)));
		}

		/// <summary>
		/// Deletes the <see cref="TaskAssignmentEntity"/> object from database.
		/// </summary>
		protected void DataPortal_Delete(SingleCriteria<TaskAssignmentEntity, Guid> criteria)
		{
			//Not Implemented  
		}

		#endregion

		#region Nested Criteria Class
		// used to get one TaskAssignment
		/// <summary>
		/// Criteria for gettiing task assignment
		/// </summary>
		[Serializable()]
		protected internal class CriteriaGetTaskAssignment : CPCriteriaBase<CriteriaGetTaskAssignment>
		{
			/// <summary>
			/// Identifies the TaskId property.
			/// </summary>
			public static readonly PropertyInfo<Guid> TaskIdProperty = RegisterProperty<Guid>(c => c.TaskId);

			internal Guid TaskId
			{
				get { return ReadProperty(TaskIdProperty); }
				set { LoadProperty(TaskIdProperty, value); }
			}

			/// <summary>
			/// Identifies the ResourceId property.
			/// </summary>
			public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);

			internal Guid ResourceId
			{
				get { return ReadProperty(ResourceIdProperty); }
				set { LoadProperty(ResourceIdProperty, value); }
			}

			internal CriteriaGetTaskAssignment()
			{
				/* Not implemented */
			}

			internal CriteriaGetTaskAssignment(Guid taskId, Guid resourceId)
			{
				this.TaskId = taskId;
				this.ResourceId = resourceId;
			}
		}

		#endregion
	}
}
