#pragma warning disable 1591

using System;
using System.Collections.Generic;
using System.Data.Common;

namespace Albezo.BusinessServices.Repositories.Contract
{
	/// <summary>
	/// Data transfer object represeting the information related to a Contract's projected resource.
	/// </summary>
	public class ContractProjectedResourceDTO
	{
		/// <summary>
		/// True if user has to meet all the required skills, default value is false.
		/// </summary>
		public bool AllSkills { get; set; }

		/// <summary>
		/// Billing Office Description.
		/// </summary>
		public string BillingOfficeDescription { get; set; }

		/// <summary>
		/// Billing Office Id.
		/// </summary>
		public System.Guid BillingOfficeId { get; set; }

		/// <summary>
		/// Billing Role Description.
		/// </summary>
		public string BillingRoleDescription { get; set; }

		/// <summary>
		/// Billing Role Id.
		/// </summary>
		public Nullable<System.Guid> BillingRoleId { get; set; }
		
		/// <summary>
		/// True if the time is capital.
		/// </summary>
		public bool Capital { get; set; }

		/// <summary>
		/// Comments.
		/// </summary>
		public string Comments { get; set; }

		/// <summary>
		/// Conversion to day.
		/// </summary>
		public decimal ConversionToDay { get; set; }
		
		/// <summary>
		/// Created By Id.
		/// </summary>
		public System.Guid CreatedById { get; set; }

		/// <summary>
		/// Created By Name.
		/// </summary>
		public string CreatedByName { get; set; }
		
		/// <summary>
		/// Created On.
		/// </summary>
		public System.DateTime CreatedOn { get; set; }

		/// <summary>
		/// Estimated Days.
		/// </summary>
		public decimal? EstimatedDays { get; set; }

		/// <summary>
		/// Estimated FTE.
		/// </summary>
		public decimal? EstimatedFTE { get; set; }

		/// <summary>
		/// Estimated Hours.
		/// </summary>
		public decimal? EstimatedHours { get; set; }

		/// <summary>
		/// Finish Date.
		/// </summary>
		public DateTime FinishDate { get; set; }
		
		/// <summary>
		/// Function Id.
		/// </summary>
		public Nullable<System.Guid> FunctionId { get; set; }
		
		/// <summary>
		/// Function Name.
		/// </summary>
		public string FunctionName { get; set; }

		/// <summary>
		/// True if IgnoreRoleInSearch.
		/// </summary>
		public bool IgnoreRoleInSearch { get; set; }

		/// <summary>
		/// Initiator Id.
		/// </summary>
		public System.Guid InitiatorId { get; set; }

		/// <summary>
		/// Initiator Name.
		/// </summary>
		public string InitiatorName { get; set; }

		/// <summary>
		/// Indicates the id of the projected resource details row.
		/// </summary>
		public System.Guid ProjectedResourceId { get; set; }

		/// <summary>
		/// Indicate the qualifications and required skills associated to the projected resource
		/// </summary>
		public IEnumerable<ContractProjectedResourceQualificationDTO> Qualifications { get; set; }

		/// <summary>
		/// Requested Resource Id.
		/// </summary>
		public Nullable<Guid> RequestedResourceId { get; set; }

		/// <summary>
		/// Requested Resource Name.
		/// </summary>
		public string RequestedResourceName { get; set; }

		/// <summary>
		/// Request Id.
		/// </summary>
		public Nullable<System.Guid> RequestId { get; set; }

		/// <summary>
		/// Request Number.
		/// </summary>
		public string RequestNumber { get; set; }

		/// <summary>
		/// Request Status Code.
		/// </summary>
		public string RequestStatusCode { get; set; }

		/// <summary>
		/// Request Status Description.
		/// </summary>
		public string RequestStatusDescription { get; set; }

		/// <summary>
		/// Resource Id.
		/// </summary>
		public Nullable<System.Guid> ResourceId { get; set; }

		/// <summary>
		/// Resource Name.
		/// </summary>
		public string ResourceName { get; set; }

		/// <summary>
		/// True if resource planning updated.
		/// </summary>
		public bool ResPlanningUpdated { get; set; }

		/// <summary>
		/// True if SoftBooked.
		/// </summary>
		public bool SoftBooked { get; set; }

		/// <summary>
		/// Start Date.
		/// </summary>
		public DateTime StartDate { get; set; }

		/// <summary>
		/// True if SubmitReq.
		/// </summary>
		public bool SubmitReq { get; set; }

		/// <summary>
		/// True if the task is created.
		/// </summary>
		public bool TaskCreated { get; set; }

		/// <summary>
		/// Task Id.
		/// </summary>
		public Nullable<Guid> TaskId { get; set; }

		/// <summary>
		/// Task Name.
		/// </summary>
		public string TaskName { get; set; }

		/// <summary>
		/// Updated By Id.
		/// </summary>
		public Nullable<Guid> UpdatedById { get; set; }

		/// <summary>
		/// Updated By Name.
		/// </summary>
		public string UpdatedByName { get; set; }
		
		/// <summary>
		/// Updated On.
		/// </summary>
		public DateTime UpdatedOn { get; set; }

		/// <summary>
		/// Working Days.
		/// </summary>
		public int WorkingDays { get; set; }
	}
}

#pragma warning restore 1591
