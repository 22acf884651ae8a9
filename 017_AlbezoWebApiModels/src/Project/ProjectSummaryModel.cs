/*
 * Summarizes a project's effort and planned dates. Planned start, finish and effort are
 * non-nullable, while actual and forecast effort and the OutSide date variants are nullable and
 * may be absent.
 */
namespace Albezo.WebApi.Models.Project
{
  using Albezo.WebApi.Models;
  using System;

  public class ProjectSummaryModel : BaseModel
  {
    #region Public Properties

    public Nullable<decimal> ActualEffort { get; set; }

    public Nullable<decimal> ForecastEffort { get; set; }

    public DateTime PlannedFinish { get; set; }

    public decimal PlannedEffort { get; set; }

    public Nullable<DateTime> PlannedFinishOutSide { get; set; }

    public DateTime PlannedStart { get; set; }

    public Nullable<DateTime> PlannedStartOutSide { get; set; }

    #endregion
  }
}
