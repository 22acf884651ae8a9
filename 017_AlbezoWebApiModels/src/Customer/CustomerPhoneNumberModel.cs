namespace Albezo.WebApi.Models.Customer
{
	/// <summary>
	/// Customer phone number model.
	/// </summary>
	public class CustomerPhoneNumberModel: BaseModel
	{
		/// <summary>
		/// Gets or sets the customer's customer service number.
		/// </summary>
		public string CustomerService { get; set; }

		/// <summary>
		/// Gets or sets the customer's executive office number.
		/// </summary>
		public string ExecutiveOffice { get; set; }

		/// <summary>
		/// Gets or sets the customer's fax number.
		/// </summary>
		public string Fax { get; set; }

		/// <summary>
		/// Gets or sets the customer's human resource number.
		/// </summary>
		public string HumanResource { get; set; }

		/// <summary>
		/// Gets or sets the customer's main number.
		/// </summary>
		public string Main { get; set; }

		/// <summary>
		/// Gets or sets the customer's marketing number.
		/// </summary>
		public string Marketing { get; set; }

		/// <summary>
		/// Gets or sets the customer's miscellaneous number.
		/// </summary>
		public string Other { get; set; }

		/// <summary>
		/// Gets or sets the customer's sales number.
		/// </summary>
		public string Sales { get; set; }

		/// <summary>
		/// Gets or sets the customer's security number.
		/// </summary>
		public string Security { get; set; }

		/// <summary>
		/// Gets or sets the customer's technical support number.
		/// </summary>
		public string TechnicalSupport { get; set; }

		/// <summary>
		/// Gets or sets the customer's toll-free number.
		/// </summary>
		public string TollFree { get; set; }
	}
}
