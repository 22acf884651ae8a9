/*
 * Wraps a list of projected resources with four flags that apply to the whole list.
 * ProjectedResources has no initializer, so it is null until assigned.
 */
namespace Albezo.WebApi.Models.Contract {

  using System.Collections.Generic;

  public class ContractProjectedResourceListModel : BaseModel {
    public bool BillingOfficeEnableProjectTaskRestriction { get; set; }

    public bool EnableResourceRequestProjectLevel { get; set; }

    public bool EnableResourceRequestTaskLevel { get; set; }

    public bool OverrideTaskRestriction { get; set; }

    public IList<ContractProjectedResourceModel> ProjectedResources { get; set; }
  }
}
