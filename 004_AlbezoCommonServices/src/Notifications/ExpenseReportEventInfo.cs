/*
 * Carries the expense report and resource ids, whose property names bind to the insert's SQL
 * parameters.
 */
using System;

namespace Albezo.CommonServices.Notifications
{
    public class ExpenseReportEventInfo : EventInfoBase
    {
        #region Properties
        public Guid ExpenseReportId { get; set; }
        public Guid ResourceId { get; set; }
        #endregion
    }
}
