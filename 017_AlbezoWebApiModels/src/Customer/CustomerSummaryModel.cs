namespace Albezo.WebApi.Models.Customer
{
	/// <summary>
	/// Represents the financial summary of a customer.
	/// </summary>
	public class CustomerSummaryModel : BaseModel
	{
		/// <summary>
		/// Gets the total value of all contracts with the customer.
		/// </summary>
		public decimal ContractsTotalValue { get; set; }

		/// <summary>
		/// The 3 character currency code.
		/// </summary>
		public IdentityModel<string> Currency { get; set; }

		/// <summary>
		/// Gets the identifier for the requested customer.
		/// </summary>
		public IdentityModel<System.Guid> Customer { get; set; }

		/// <summary>
		/// Gets the status of the requested customer.
		/// </summary>
		public IdentityModel<System.Guid> CustomerStatus { get; set; }

		/// <summary>
		/// Gets the number of contracts held by the customer.
		/// </summary>
		public int NumberOfContracts { get; set; }

		/// <summary>
		/// Gets the total amount paid for all contracts with the customer.
		/// </summary>
		public decimal TotalAmountPaid { get; set; }

		/// <summary>
		/// Gets the total amount invoiced for all contracts with the customer.
		/// </summary>
		public decimal TotalInvoicedAmount { get; set; }
	}
}
