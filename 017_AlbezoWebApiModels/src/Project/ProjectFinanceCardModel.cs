/*
 * Gathers a project's finance settings: billing and expense flags, time approvers, billing
 * contact, cost center, billing office, currency and value figures. References that may be empty
 * use nullable Guid keys, while Currency is keyed by a string.
 */
namespace Albezo.WebApi.Models.Project
{
  using Albezo.WebApi.Models;
  using System;
  using System.Collections.Generic;

  public class ProjectFinanceCardModel : BaseModel
  {
    #region Public Properties

    public bool AllowExpenseOverride { get; set; }

    public bool AllowTaskExpenses { get; set; }

    public bool Billable { get; set; }

    public IdentityModel<Guid?> BillingContact { get; set; }

    public IdentityModel<Guid?> ContractExpenseApprover { get; set; }

    public IdentityModel<Guid?> CostCenter { get; set; }

    public IdentityModel<string> Currency { get; set; }

    /// <summary>
    /// No initializer sets this list, so it is null until a caller or deserializer assigns it.
    /// </summary>
    public IList<IdentityModel<Guid>> ExpenseResources { get; set; }

    public decimal ExpensesValue { get; set; }

    public IdentityModel<Guid?> FPBillingOffice { get; set; }

    public decimal LaborValue { get; set; }

    public decimal OtherExpensesValue { get; set; }

    public IdentityModel<Guid?> PrimaryTimeApprover { get; set; }

    public decimal ProjectValue { get; set; }

    public IdentityModel<Guid?> SecondaryTimeApprover { get; set; }

    public bool TimeApprovalEnabled { get; set; }
    #endregion
  }
}
