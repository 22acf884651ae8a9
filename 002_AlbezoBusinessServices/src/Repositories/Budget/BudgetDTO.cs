namespace Albezo.BusinessServices.Repositories.Budget
{
    using System;
    using System.Collections.Generic;

    /// <summary>
    /// Represents a budget DTO.
    /// </summary>
    public class BudgetDTO
    {
        /// <summary>Gets or sets the collection of users who have access to the budget.</summary>
        public IEnumerable<BudgetAccessDTO> AccessList { get; set; }

        /// <summary>Gets or sets a value indicating whether all users can be able to manage this budget record.</summary>
        public bool AllowEditToAll { get; set; }

        /// <summary>Gets or sets a value indicating whether all users can be able to view this budget record.</summary>
        public bool AvailableToAll { get; set; }

        /// <summary>Gets or sets the ID of the billing office for the associated budget.</summary>
        public Guid BillingOfficeId { get; set; }

        /// <summary>Gets or sets the billing type ID of the associated budget.</summary>
        public string BillingType { get; set; }

        /// <summary>Gets or sets the Billing Type of the associated budget.</summary>
        public string BillingTypeName { get; set; }

        /// <summary>Gets or sets the Billing Office of the associated budget.</summary>
        public string BillOffice { get; set; }

        /// <summary>Gets or sets the budget actuals.</summary>
        public BudgetActualsDTO BudgetActuals { get; set; }

        /// <summary>Gets or sets the ID of the associated budget.</summary>
        public Guid BudgetId { get; set; }

        /// <summary>Gets or sets the predefined contingency amount.</summary>
        public decimal Contingency { get; set; }

        /// <summary>Gets or sets the ID of the person who created this record.</summary>
        public Guid CreatedById { get; set; }

        /// <summary>Gets or sets the name of the person who created this record.</summary>
        public string CreatedByName { get; set; }

        /// <summary>Gets or sets the date when this record is created.</summary>
        public DateTime CreatedOn { get; set; }

        /// <summary>Gets or sets the ID of the expense's default currency.</summary>
        public string Currency { get; set; }

        /// <summary>Gets or sets the description of the expense's default currency.</summary>
        public string CurrencyDescription { get; set; }

        /// <summary>Gets or sets the ID of the customer associated with the budget.</summary>
        public Guid CustomerId { get; set; }

        /// <summary>Gets or sets the name of the customer associated with the budget.</summary>
        public string CustomerName { get; set; }

        /// <summary>Gets or sets the ID of the engagement associated with the budget.</summary>
        public Guid EngagementId { get; set; }

        /// <summary>Gets or sets the name of the engagement associated with the budget.</summary>
        public string EngagementName { get; set; }

        /// <summary>Gets or sets the percentage used to calculate the expense billing amount.</summary>
        public decimal ExpenseBillingPercentage { get; set; }

        /// <summary>Gets or sets the revision ID of the last locked revision.</summary>
        public Guid LastFrozenRevisionId { get; set; }

        /// <summary>Gets or sets the revision ID of the last revision created.</summary>
        public Guid LastRevisionId { get; set; }

        /// <summary>Gets or sets the run date of the most recent budget for which this revision exists.</summary>
        public DateTime? LastRunDate { get; set; }

        /// <summary>Gets or sets the name of the budget.</summary>
        public string Name { get; set; }

        /// <summary>Gets or sets the ID of the project associated with the budget.</summary>
        public Guid ProjectId { get; set; }

        /// <summary>Gets or sets the name of the project associated with the budget.</summary>
        public string ProjectName { get; set; }

        /// <summary>Gets or sets a value indicating whether revenue is to be recognized.</summary>
        public bool RecognizeRevenue { get; set; }

        /// <summary>Gets or sets the collection of budget revisions.</summary>
        public IEnumerable<BudgetRevisionDTO> Revisions { get; set; }

        /// <summary>Gets or sets the total deliverable amount associated with the budget.</summary>
        public decimal TotalDeliverableAmt { get; set; }

        /// <summary>Gets or sets the total expense extended billing amount.</summary>
        public decimal TotalExpenseExtBillingAmt { get; set; }

        /// <summary>Gets or sets the total expense extended cost.</summary>
        public decimal TotalExpenseExtCost { get; set; }

        /// <summary>Gets or sets the total product extended billing amount.</summary>
        public decimal TotalProductExtBillingAmt { get; set; }

        /// <summary>Gets or sets the total product extended cost.</summary>
        public decimal TotalProductExtCost { get; set; }

        /// <summary>Gets or sets the total service extended billing amount.</summary>
        public decimal TotalServiceExtBillingAmt { get; set; }

        /// <summary>Gets or sets the total service extended cost.</summary>
        public decimal TotalServiceExtCost { get; set; }

        /// <summary>Gets or sets the ID of the person who last updated this record.</summary>
        public Guid? UpdatedById { get; set; }

        /// <summary>Gets or sets the name of the person who last updated this record.</summary>
        public string UpdatedByName { get; set; }

        /// <summary>Gets or sets the date when this record was last updated.</summary>
        public DateTime? UpdatedOn { get; set; }
    }
}
