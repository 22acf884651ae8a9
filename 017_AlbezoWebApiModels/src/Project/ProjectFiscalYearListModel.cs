/*
 * Defines one row of planned, actual and remaining effort in hours, days and FTE for a fiscal
 * year, and a wrapper that carries those rows with matching totals. The totals are plain settable
 * values; nothing here computes them from the rows, so whoever fills the wrapper must keep them
 * consistent with the list.
 */
namespace Albezo.WebApi.Models.Project
{
  using System.Collections.Generic;
  public class ProjectFiscalYearListModel : BaseModel
  {
    #region Public Properties
    /// <summary>
    /// Declared as IEnumerable, so consumers can only iterate it; it stays null until assigned.
    /// </summary>
    public IEnumerable<ProjectFiscalYearModel> FiscalYears { get; set; }

    public decimal TotalActualDays { get; set; }

    public decimal TotalActualFTE { get; set; }

    public decimal TotalActualHours { get; set; }

    public decimal TotalPlannedDays { get; set; }

    public decimal TotalPlannedFTE { get; set; }

    public decimal TotalPlannedHours { get; set; }

    public decimal TotalRemainingDays { get; set; }

    public decimal TotalRemainingFTE { get; set; }

    public decimal TotalRemainingHours { get; set; }

    #endregion
  }

  /// <summary>
  /// A single fiscal-year row, whose FiscalYear reference uses a non-nullable Guid key.
  /// </summary>
  public class ProjectFiscalYearModel : BaseModel
  {
    #region Public Properties
    public decimal ActualDays { get; set; }

    public decimal ActualFTE { get; set; }

    public decimal ActualHours { get; set; }

    public IdentityModel<System.Guid> FiscalYear { get; set; }

    public decimal PlannedDays { get; set; }

    public decimal PlannedFTE { get; set; }

    public decimal PlannedHours { get; set; }

    public decimal RemainingDays { get; set; }

    public decimal RemainingFTE { get; set; }

    public decimal RemainingHours { get; set; }

    #endregion
  }
}
