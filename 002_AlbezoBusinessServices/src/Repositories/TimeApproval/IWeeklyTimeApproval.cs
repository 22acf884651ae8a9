/*
 * Reads time waiting for an approver: the weeks to approve, and one resource's time within a date
 * range, both with an allRecords flag.
 */
using System;

using Albezo.BusinessServices.WebEntities.TimeApproval;

namespace Albezo.BusinessServices.Repositories.TimeApproval
{
    public interface IWeeklyTimeApproval
    {
        TimeApprovalResourceWeekEntity GetWeeksToApprove(Guid approverId, bool allRecords);

        TimeApprovalByWeekEntity GetTimeByWeek(Guid approverId, bool allRecords, Guid resourceId, DateTime startDate, DateTime endDate, string language, bool itd);
    }
}
