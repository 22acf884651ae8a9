/*
 * Adds no members to the fixed fee base, so it carries the same fields under its own type name.
 */
namespace Albezo.WebApi.Models.Contract {

  public class ContractFixedFeeScheduleModel : ContractFixedFeeBaseModel {
  }
}
