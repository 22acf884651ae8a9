/*
 * Returns the TimeCodesEntity of one resource id in one synchronous call.
 */
using System;

using Albezo.BusinessServices.WebEntities.TimesheetTasks;

namespace Albezo.BusinessServices.Repositories.TimesheetTasks
{
    public interface ITimeCodesRepository
    {
        TimeCodesEntity Get(Guid resourceId);
    }
}
