/*
 * Returns the timesheet tasks of one resource; the flag says whether Wbs metadata is included.
 */
using System;

using Albezo.BusinessServices.WebEntities.TimesheetTasks;

namespace Albezo.BusinessServices.Repositories.TimesheetTasks
{
    public interface ITimesheetTasksRepository
    {
        TimesheetTasksEntity Get(Guid resourceId, bool includeWbsMetadata);
    }
}
