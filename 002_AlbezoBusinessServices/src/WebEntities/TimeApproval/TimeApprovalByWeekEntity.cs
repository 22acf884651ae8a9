/*
 * Carries time entries under a by-week approval entity. Each TimeApprovalByWeekDTO is one entry on
 * one date against a task or request, with regular and overtime amounts, a status and
 * descriptions. It also holds flags for access and deletion and hour totals for its task and task
 * assignment. TimeApprovalByWeekEntity wraps a list of them; its setter is private, so a
 * constructor creates the list once and callers change only its contents.
 */
#region Albezo 

using System;
using System.Collections.Generic;

#endregion

namespace Albezo.BusinessServices.WebEntities.TimeApproval
{
    public class TimeApprovalByWeekDTO
    {
        public Guid TimeId { get; set; }

        public Guid TaskId { get; set; } 

        public DateTime TimeDate { get; set; }

        public Guid ProjectId { get; set; }

        public Guid RequestId { get; set; }

        /// <summary>
        /// Regular and overtime amounts are kept apart as decimals.
        /// </summary>
        public decimal RegularTime { get; set; }

        public decimal OvertimeTime { get; set; }

        public string TaskName { get; set; }

        public string TimeType { get; set; }

        public string ProjectName { get; set; }

        public string TimeStatus { get; set; }

        public bool IsReadOnly { get; set; }

        public string EngagementName { get; set; }

        public string CustomerName { get; set; }

        public bool Billable { get; set; }

        public string TimeDescription { get; set; }

        public string RequestDescription { get; set; }

        public string RequestTypeDescription { get; set; }

        public bool ProjectAccess { get; set; }

        public bool RequestAccess { get; set; }

        public bool TaskAccess { get; set; }

        public bool ProjectDeleted { get; set; }

        public bool TaskDeleted { get; set; }

        public string RejectedReason { get; set; }

        /// <summary>
        /// Task hours are split into planned, approved, unapproved entered and unapproved
        /// submitted; the TaskAssignment fields below repeat that split for the assignment.
        /// </summary>
        public decimal TaskPlannedHours { get; set; }

        public decimal TaskApprovedHours { get; set; }

        public decimal TaskUnapprovedEnteredHours { get; set; }

        public decimal TaskUnapprovedSubmittedHours { get; set; }

        public decimal TaskAssignmentPlannedHours { get; set; }

        public decimal TaskAssignmentApprovedHours { get; set; }

        public decimal TaskAssignmentUnapprovedEnteredHours { get; set; }

        public decimal TaskAssignmentUnapprovedSubmittedHours { get; set; }
    }

    public class TimeApprovalByWeekEntity
    {
        public TimeApprovalByWeekEntity()
        {
            TimeApprovalByWeek = new List<TimeApprovalByWeekDTO>();
        }

        /// <summary>
        /// Copies the items into a new list, so later changes to the source sequence don't reach
        /// this entity; a null items makes the List constructor throw ArgumentNullException.
        /// </summary>
        public TimeApprovalByWeekEntity(IEnumerable<TimeApprovalByWeekDTO> items)
        {
            TimeApprovalByWeek = new List<TimeApprovalByWeekDTO>(items);
        }

        public IList<TimeApprovalByWeekDTO> TimeApprovalByWeek { get; private set; }
    }
}
