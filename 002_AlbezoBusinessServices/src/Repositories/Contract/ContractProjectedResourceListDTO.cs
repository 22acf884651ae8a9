#pragma warning disable 1591

using System.Collections.Generic;

namespace Albezo.BusinessServices.Repositories.Contract
{
	/// <summary>
	/// Data transfer object represeting the information related to the collection of Contract projected resources.
	/// </summary>
	public class ContractProjectedResourceListDTO
	{
		/// <summary>
		/// True if BillingOfficeEnableProjectTaskRestriction is enabled.
		/// </summary>
		public bool BillingOfficeEnableProjectTaskRestriction { get; set; }

		/// <summary>
		/// True if EnableResourceRequestProjectLevel is enabled.
		/// </summary>
		public bool EnableResourceRequestProjectLevel { get; set; }

		/// <summary>
		/// True if EnableResourceRequestTaskLevel is enabled.
		/// </summary>
		public bool EnableResourceRequestTaskLevel { get; set; }

		/// <summary>
		/// True if overrideTaskRestriction is enabled.
		/// </summary>
		public bool OverrideTaskRestriction { get; set; }

		/// <summary>
		/// List of Contract projected Resources.
		/// </summary>
		public IEnumerable<ContractProjectedResourceDTO> ProjectedResources { get; set; }
	}
}

#pragma warning restore 1591
