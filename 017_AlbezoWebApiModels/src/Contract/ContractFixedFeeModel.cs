/*
 * Extends the fixed fee base fields with two display flags, ShowMilestone and ShowSchedule.
 */
namespace Albezo.WebApi.Models.Contract {

  public class ContractFixedFeeModel : ContractFixedFeeBaseModel {
    public bool ShowMilestone { get; set; }

    public bool ShowSchedule { get; set; }
  }
}
