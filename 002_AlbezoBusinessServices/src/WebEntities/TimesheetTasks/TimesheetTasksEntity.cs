/*
 * Describes four kinds of timesheet work item: open tasks, requests, standard tasks and tasks.
 * Most of them carry customer, engagement and project ids with names, a work code, work code
 * category, work location and location group with names, and the AllLocations, AllWorkCodes,
 * LocOverride, WorkOverride and FedAudit flags. StandardTaskDTO is the small one, with just a
 * company name, description, name, pin flag, optional date and id. TimesheetTasksEntity's
 * constructor creates all four lists empty, and their setters are private, so callers fill the
 * lists but never replace them.
 */
#region Albezo 

using System;
using System.Collections.Generic;

#endregion

namespace Albezo.BusinessServices.WebEntities.TimesheetTasks
{
    public class OpenTaskDTO
    {
        /// <summary>
        /// Because the Guid fields here are non-nullable, an unset work code or location id reads
        /// as Guid.Empty, not null.
        /// </summary>
        public bool AllLocations { get; set; }

        public bool AllWorkCodes { get; set; }

        /// <summary>
        /// Completed and Milestone are the flags that set an open task apart from a request.
        /// </summary>
        public bool Completed { get; set; }

        public Guid CustomerId { get; set; }

        public string CustomerName { get; set; }

        public Guid EngagementId { get; set; }

        public string EngagementName { get; set; }

        public bool FedAudit { get; set; }

        public bool LocOverride { get; set; }

        public bool Milestone { get; set; }

        public string Name { get; set; }

        public Guid ProjectId { get; set; }

        public string ProjectName { get; set; }

        public Guid TaskId { get; set; }

        public string WBS { get; set; }

        public Guid WorkCodeCategoryId { get; set; }

        public string WorkCodeCategoryName { get; set; }

        public Guid WorkCodeId { get; set; }

        public string WorkCodeName { get; set; }

        public Guid WorkLocationGroupId { get; set; }

        public string WorkLocationGroupName { get; set; }

        public Guid WorkLocationId { get; set; }

        public string WorkLocationName { get; set; }

        public bool WorkOverride { get; set; }
    }

    /// <summary>
    /// A request is named by both a Guid RequestId and a string RequestNumber, and, unlike an open
    /// task, it carries a Description and a Pinned flag.
    /// </summary>
    public class RequestDTO
    {
        public bool AllLocations { get; set; }

        public bool AllWorkCodes { get; set; }

        public Guid CustomerId { get; set; }

        public string CustomerName { get; set; }

        public string Description { get; set; }

        public Guid EngagementId { get; set; }

        public string EngagementName { get; set; }

        public bool FedAudit { get; set; }

        public bool LocOverride { get; set; }

        public bool Pinned { get; set; }

        /// <summary>
        /// Nullable here, unlike the ProjectId of the task DTOs, so a request can carry no project.
        /// </summary>
        public Guid? ProjectId { get; set; }

        public string ProjectName { get; set; }

        public Guid RequestId { get; set; }

        public string RequestNumber { get; set; }

        public Guid WorkCodeCategoryId { get; set; }

        public string WorkCodeCategoryName { get; set; }

        public Guid WorkCodeId { get; set; }

        public string WorkCodeName { get; set; }

        public Guid WorkLocationGroupId { get; set; }

        public string WorkLocationGroupName { get; set; }

        public Guid WorkLocationId { get; set; }

        public string WorkLocationName { get; set; }

        public bool WorkOverride { get; set; }
    }

    public class StandardTaskDTO
    {
        public string CompanyName { get; set; }

        public string Description { get; set; }

        public string Name { get; set; }

        public bool Pinned { get; set; }

        /// <summary>
        /// TaskDate may be null, and it is the only date a standard task holds.
        /// </summary>
        public DateTime? TaskDate { get; set; }

        public Guid TaskId { get; set; }
    }

    /// <summary>
    /// Adds to the open task fields the planned and forecast dates, a parent id and the Assigned,
    /// Billable, Pinned, StatusRequired and SummaryTask flags.
    /// </summary>
    public class TaskDTO
    {
        public bool AllLocations { get; set; }

        public bool AllWorkCodes { get; set; }

        public bool Assigned { get; set; }

        public bool Billable { get; set; }

        public bool Completed { get; set; }

        public Guid CustomerId { get; set; }

        public string CustomerName { get; set; }

        public Guid EngagementId { get; set; }

        public string EngagementName { get; set; }

        public bool FedAudit { get; set; }

        /// <summary>
        /// Forecast and planned dates are non-nullable, so unset ones read as DateTime.MinValue.
        /// </summary>
        public DateTime ForecastFinish { get; set; }

        public DateTime ForecastStart { get; set; }

        public bool LocOverride { get; set; }

        public bool Milestone { get; set; }

        public string Name { get; set; }

        /// <summary>
        /// ParentId is null for a task that has no parent.
        /// </summary>
        public Guid? ParentId { get; set; }

        public bool Pinned { get; set; }

        public DateTime PlannedFinish { get; set; }

        public DateTime PlannedStart { get; set; }

        public Guid ProjectId { get; set; }

        public string ProjectName { get; set; }

        public bool StatusRequired { get; set; }

        public bool SummaryTask { get; set; }

        public Guid TaskId { get; set; }

        public string WBS { get; set; }

        public Guid WorkCodeCategoryId { get; set; }

        public string WorkCodeCategoryName { get; set; }

        public Guid WorkCodeId { get; set; }

        public string WorkCodeName { get; set; }

        public Guid WorkLocationGroupId { get; set; }

        public string WorkLocationGroupName { get; set; }

        public Guid WorkLocationId { get; set; }

        public string WorkLocationName { get; set; }

        public bool WorkOverride { get; set; }
    }

    /// <summary>
    /// Holds the open tasks, requests, standard tasks and tasks available to a resource's timesheet.
    /// </summary>
    public class TimesheetTasksEntity
    {
        /// <summary>
        /// Starts every list empty, so callers can add to any of them without a null check.
        /// </summary>
        public TimesheetTasksEntity()
        {
            StandardTasks = new List<StandardTaskDTO>();
            Requests = new List<RequestDTO>();
            OpenTasks = new List<OpenTaskDTO>();
            Tasks = new List<TaskDTO>();
        }

        public IList<OpenTaskDTO> OpenTasks { get; private set; }

        public IList<RequestDTO> Requests { get; private set; }

        public IList<StandardTaskDTO> StandardTasks { get; private set; }

        public IList<TaskDTO> Tasks { get; private set; }
    }
}
