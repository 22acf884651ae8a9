/*
 * Gathers a project's headline figures: effort in hours, days and FTE, billing and cost amounts,
 * margin, name, customer, currency and status. Every figure is a non-nullable decimal, so an unset
 * value reads as zero.
 */
namespace Albezo.WebApi.Models.Project
{
  using Albezo.WebApi.Models;
  using System;

  public class ProjectSummaryCardModel : BaseModel
  {
    #region Public Properties
    public decimal ActualDays { get; set; }

    public decimal ActualFTE { get; set; }

    public decimal ActualHours { get; set; }

    public decimal BillingAmount { get; set; }

    public decimal BillingsTotalAvailable { get; set; }

    public decimal BillingsTotalBilledToDate { get; set; }

    public IdentityModel<string> Currency { get; set; }

    public decimal CostAmount { get; set; }

    public IdentityModel<Guid> Customer { get; set; }

    /// <summary>
    /// Margin and MarginPercent are stored as given; nothing here derives them from BillingAmount
    /// and CostAmount.
    /// </summary>
    public decimal Margin { get; set; }

    public decimal MarginPercent { get; set; }

    public string Name { get; set; }

    public decimal PlannedDays { get; set; }

    public decimal PlannedFTE { get; set; }

    public decimal PlannedHours { get; set; }

    public IdentityModel<string> ProjectStatus { get; set; }

    #endregion
  }
}
