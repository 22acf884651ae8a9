/*
 * Holds one expense line planned against an opportunity: quantity, unit cost, cost and billing
 * amounts, margin, billable and capital flags, and the expense category, expense type and fiscal
 * period it falls under, each given as an id paired with its display name.
 */
namespace Albezo.BusinessServices.Repositories.Opportunity
{
    using System;
    using BO = Albezo.BusinessServices.Opportunity;

    public class OpportunityExpenseDTO
    {
        /// <summary>
        /// The flags and amounts are nullable, so an unset value stays distinct from false or zero.
        /// </summary>
        public bool? Billable { get; set; }

        public decimal? BillingAmount { get; set; }

        public decimal? ExpMultiplier { get; set; }

        public bool? Capital { get; set; }

        public string Comments { get; set; }

        public decimal? CostAmount { get; set; }

        public Guid ExpenseCategoryId { get; set; }

        public string ExpenseCategoryName { get; set; }

        public DateTime? ExpenseDate { get; set; }

        public Guid ExpenseTypeId { get; set; }

        public string ExpenseTypeName { get; set; }

        public Guid FiscalPeriodId { get; set; }

        public string FiscalPeriodName { get; set; }

        public decimal? Margin { get; set; }

        public Guid OpportunityExpenseId { get; set; }

        public Guid OpportunityId { get; set; }

        public string OpportunityName { get; set; }

        public decimal? Quantity { get; set; }

        public int Type { get; set; }

        public decimal? UnitCost { get; set; }
    }
}
