/*
 * Pairs a project identifier and a resource identifier with a name and a TaskActivationStatus
 * value; unlike the other models, it derives from no base class.
 */
namespace Albezo.WebApi.Models.ProjectPlanning
{
  using Albezo.WebApi.Models.TaskActivation;
  using System;

  public class ProjectPlanningSavingNotificationModel
  {
    #region Public Properties

    public string Name { get; set; }

    public Guid ProjectId { get; set; }

    public Guid ResourceId { get; set; }

    public TaskActivationStatus Status { get; set; }

    #endregion
  }
}
