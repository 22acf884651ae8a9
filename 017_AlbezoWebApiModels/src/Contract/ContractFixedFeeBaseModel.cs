/*
 * Holds the fields shared by every contract fixed fee model: the fee's own ids and a parent fee
 * link, billing amount and date, invoiced and item amounts, revenue figures and dates, GL
 * references, work code and location references, hour totals and many boolean flags. Two models
 * derive from it and add little or nothing, so a field added here reaches both of them. There is
 * no logic, so any rule between these values lives in the code that fills them.
 */
namespace Albezo.WebApi.Models.Contract {

  using System;

  public class ContractFixedFeeBaseModel : BaseModel {
    public bool AllowTaskLink { get; set; }

    public bool FromDB { get; set; }

    public bool Billed { get; set; }

    /// <summary>
    /// BillingAmount is nullable while InvoicedAmount and ItemsAmount are not. An unset billing
    /// amount therefore reads as null, but an unset invoiced or items amount reads as zero.
    /// </summary>
    public decimal? BillingAmount { get; set; }

    public DateTime? BillingDate { get; set; }

    public bool Capital { get; set; }

    public bool CheckBilled { get; set; }

    public bool CheckTaskByFixedFeeId { get; set; }

    public IdentityModel<Guid> CreatedBy { get; set; }

    public DateTime CreatedOn { get; set; }

    public IdentityModel<Guid> CrGL { get; set; }

    public Guid CustomerId { get; set; }

    public string Deliverable { get; set; }

    public bool DoNotInvoice { get; set; }

    public IdentityModel<Guid> DrGL { get; set; }

    public Guid EngagementID { get; set; }

    public Guid FixedFeeID { get; set; }

    public bool HasRevMethItems { get; set; }

    public decimal InvoicedAmount { get; set; }

    public IdentityModel<Guid?> InvoiceGLA { get; set; }

    public bool InvoiceWhenTaskCompleted { get; set; }

    public bool IsBudgetUsed { get; set; }

    public bool IsFixedFeeParent { get; set; }

    public decimal ItemsAmount { get; set; }

    public DateTime? MinItemDate { get; set; }

    /// <summary>
    /// ParentFixedFee has a non-nullable Guid key, and IsFixedFeeParent is a separate flag. Nothing
    /// here keeps the reference and the flag consistent with each other.
    /// </summary>
    public IdentityModel<Guid> ParentFixedFee { get; set; }

    /// <summary>
    /// Ppc, RevAdj and the revenue amounts below are nullable decimals, so an absent figure stays
    /// distinct from zero.
    /// </summary>
    public decimal? Ppc { get; set; }
    public bool Prepaid { get; set; }
    public bool Process { get; set; }
    public bool ProcessRequest { get; set; }
    public decimal? RevAdj { get; set; }

    /// <summary>
    /// RevenueMethod is keyed by a nullable int rather than a Guid, so it can carry a reference
    /// with no key.
    /// </summary>
    public IdentityModel<int?> RevenueMethod { get; set; }
    public decimal? RevPrev { get; set; }
    public DateTime? RevPrevDate { get; set; }
    public decimal? RevRec { get; set; }
    public bool RevenueRecognized { get; set; }
    public DateTime? RevRecDate { get; set; }
    public decimal? RevTent { get; set; }
    public bool RRUpdate { get; set; }
    /// <summary>
    /// RTReRun is the only nullable bool in this model, so it has a third, unset state besides true
    /// and false.
    /// </summary>
    public bool? RTReRun { get; set; }
    public bool ScheduleItem { get; set; }
    /// <summary>
    /// SplitBillPercent, TotalHours and TotalRequestHours are non-nullable, so each defaults to
    /// zero. None of them is computed here from other fields.
    /// </summary>
    public decimal SplitBillPercent { get; set; }
    public decimal TotalHours { get; set; }
    public decimal TotalRequestHours { get; set; }
    public decimal? TotalRevenue { get; set; }
    public bool Updated { get; set; }
    public IdentityModel<Guid?> UpdatedBy { get; set; }
    public DateTime? UpdatedOn { get; set; }
    public bool UpdatedRequest { get; set; }
    public string UserDefinedFixedFeeId { get; set; }
    public IdentityModel<Guid> WorkCodeCategory { get; set; }
    public IdentityModel<Guid> WorkCode { get; set; }
    public IdentityModel<Guid> WorkLocationGroup { get; set; }
    public IdentityModel<Guid> WorkLocation { get; set; }
  }
}
