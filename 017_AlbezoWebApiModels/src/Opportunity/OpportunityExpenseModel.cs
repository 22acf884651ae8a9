using System;
namespace Albezo.WebApi.Models.Opportunity
{
    /// <summary>
    /// Opportunity Expense entity model
    /// </summary>
    public class OpportunityExpenseModel : BaseModel
    {
        /// <summary>
        /// This property represents Billable flag.
        /// </summary>
        public Nullable<bool> Billable { get; set; }
        /// <summary>
        /// This property represents BillingAmount.
        /// </summary>
        public Nullable<decimal> BillingAmount { get; set; }
        /// <summary>
        /// This property represents BillingPercentage.
        /// </summary>
        public Nullable<decimal> BillingPercentage { get; set; }
        /// <summary>
        /// This property represents Capital flag.
        /// </summary>
        public Nullable<bool> Capital { get; set; }
        /// <summary>
        /// This property represents Comments.
        /// </summary>
        public string Comments { get; set; }
        /// <summary>
        /// This property represents CostAmount.
        /// </summary>
        public Nullable<decimal> CostAmount { get; set; }
        /// <summary>
        /// This property represents Expense Category.
        /// </summary>
        public IdentityModel<Guid> ExpenseCategory { get; set; }
        /// <summary>
        /// This property represents Expense Date.
        /// </summary>
        public Nullable<DateTime> ExpenseDate { get; set; }
        /// <summary>
        /// This property represents Expense Type.
        /// </summary>
        public IdentityModel<Guid> ExpenseType { get; set; }
        /// <summary>
        /// This property represents Fiscal Period.
        /// </summary>
        public IdentityModel<Guid> FiscalPeriod { get; set; }
        /// <summary>
        /// This property represents Margin.
        /// </summary>
        public Nullable<decimal> Margin { get; set; }
        /// <summary>
        /// This property represents OpportunityExpenseId.
        /// </summary>
        public Guid OpportunityExpenseId { get; set; }
        /// <summary>
        /// This property represents Opportunity.
        /// </summary>
        public IdentityModel<Guid> Opportunity { get; set; }
        /// <summary>
        /// This property represents Quantity.
        /// </summary>
        public Nullable<decimal> Quantity { get; set; }
        /// <summary>
        /// This property represents Type.
        /// </summary>
        public IdentityModel<int> Type { get; set; }
        /// <summary>
        /// This property represents UnitCost.
        /// </summary>
        public Nullable<decimal> UnitCost { get; set; }
    }
}
