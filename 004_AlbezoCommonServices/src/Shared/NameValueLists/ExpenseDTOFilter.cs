/*
 * Filter for selecting expenses; the nullable ids and Editable let null stand for no condition on
 * that field.
 */
namespace Albezo.CommonServices.Shared.NameValueLists
{
    using Albezo.CommonServices;
    using System;

    public class ExpenseDTOFilter
    {
        /// <summary>
        /// Non-nullable enum, so a filter always carries some status value.
        /// </summary>
        public ExpenseReportStatus ApprovalStatus { get; set; }

        public Guid? ApproverId { get; set; }

        public Guid? CustomerId { get; set; }

        public bool? Editable { get; set; }

        public Guid? EngagementId { get; set; }

        public Guid? ExpenseReportId { get; set; }

        public Guid? ProjectId { get; set; }

        public Guid? ResourceId { get; set; }

        public bool ReturnCCExpenses { get; set; }
    }
}
