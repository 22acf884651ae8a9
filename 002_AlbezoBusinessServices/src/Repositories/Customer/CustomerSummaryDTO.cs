using System;

namespace Albezo.BusinessServices.Repositories.Customer;

/// <summary>
/// Represents a DTO for a customer summary
/// </summary>
public class CustomerSummaryDTO
{
    /// <summary>
    /// CustomerSummaryDTO constructor
    /// </summary>
    public CustomerSummaryDTO() { }

    /// <summary>
    /// Gets or sets the customer status id
    /// </summary>
    public Guid CustomerStatusId { get; set; }

    /// <summary>
    /// Gets or sets the customer status name
    /// </summary>
    public string CustomerStatusName { get; set; }

    /// <summary>
    /// Gets or sets the total value of the contracts
    /// </summary>
    public decimal ContractsTotalValue { get; set; }

    /// <summary>
    /// Gets or sets the contracts currency code
    /// </summary>
    public string CurrencyCode { get; set; }

    /// <summary>
    /// Gets or sets the contracts currency name
    /// </summary>
    public string CurrencyName { get; set; }

    /// <summary>
    /// Gets or sets the customer id
    /// </summary>
    public Guid CustomerId { get; set; }

    /// <summary>
    /// Gets or sets the customer name
    /// </summary>
    public string CustomerName { get; set; }

    /// <summary>
    /// Gets or sets the number of contracts
    /// </summary>
    public int NumberOfContracts { get; set; }

    /// <summary>
    /// Gets or sets the amount that has been paid
    /// </summary>
    public decimal TotalAmountPaid { get; set; }

    /// <summary>
    /// Gets or sets the amount that has been invoiced
    /// </summary>
    public decimal TotalInvoicedAmount { get; set; }
}
