/*
 * Copies and reads timesheet time for one resource: copy a whole period or selected entries, and
 * read configuration, period totals and selectable time.
 */
using System;
using System.Collections.Generic;

using Albezo.CommonServices.Framework;
using Albezo.WebApi.Models.TimeSheet;

namespace Albezo.BusinessServices.Repositories.Timesheet
{
    public interface ITimesheetRepository
    {
        /// <summary>
        /// Copies all time from the source period date to the target period date and returns a
        /// command output.
        /// </summary>
        TimesheetCommandOutputDTO CopyAllTimeWithinPeriod(IExecutionContext executionContext, Guid resourceId, DateTime periodSourceDate, DateTime periodTargetDate);

        void CopySelectedTime(IExecutionContext executionContext, Guid resourceId, SelectedTimeModel[] selectedTime);

        TimesheetConfigurationModel GetConfiguration(System.Guid resourceId);

        /// <summary>
        /// Each total is a nullable decimal, so a missing value can come back as null rather than
        /// zero.
        /// </summary>
        IEnumerable<decimal?> GetPeriodTotals(Guid resourceId, DateTime startDate, DateTime endDate);

        IEnumerable<SelectedTimeModel> GetTimeForSelection(Guid resourceId, DateTime startDate, DateTime endDate);
    }
}
