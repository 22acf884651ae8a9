/*
 * Holds the finance view of one project: billing, cost center, currency, approvers, value totals
 * and the resources that may record expenses.
 */
using System;
using System.Collections.Generic;

namespace Albezo.BusinessServices.Repositories.Project
{
    public class ProjectFinanceCardDTO
    {
        public bool AllowExpenseOverride { get; set; }
        
        public bool AllowTaskExpenses { get; set; }
        
        public bool Billable { get; set; }
        
        public Guid? BillingContactId { get; set; }
        
        public string BillingContactName { get; set; }
        
        public Guid? ContractExpenseApproverId { get; set; }
        
        public string ContractExpenseApproverName { get; set; }
        
        public Guid? CostCenterId { get; set; }
        
        public string CostCenterName { get; set; }
        
        public string Currency { get; set; }
        
        public string CurrencyDescription { get; set; }
        
        /// <summary>
        /// Unlike the list properties of ProjectDTO, ExpenseResources has no initializer, so it
        /// stays null until assigned.
        /// </summary>
        public IList<ProjectExpenseResourceDTO> ExpenseResources { get; set; }
        
        /// <summary>
        /// The value totals are non-nullable decimals, while the cost center, billing office and
        /// approver Ids are nullable Guids that may be absent.
        /// </summary>
        public decimal ExpensesValue { get; set; }
        
        public string FPBillingOfficeDescription { get; set; }
        
        public Guid? FPBillingOfficeId { get; set; }
        
        public decimal LaborValue { get; set; }
        
        public decimal OtherExpensesValue { get; set; }
        
        public Guid? PrimaryTimeApproverId { get; set; }
        
        public string PrimaryTimeApproverName { get; set; }
        
        public decimal ProjectValue { get; set; }
        
        public Guid? SecondaryTimeApproverId { get; set; }
        
        public string SecondaryTimeApproverName { get; set; }
        
        public bool TimeApprovalEnabled { get; set; }
    }
}
