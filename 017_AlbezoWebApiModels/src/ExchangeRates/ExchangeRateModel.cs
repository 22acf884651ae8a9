using System;

namespace Albezo.WebApi.Models.ExchangeRates
{
	/// <summary>
	/// Exchange Rate model.
	/// </summary>
	public class ExchangeRateModel : BaseModel
	{
		/// <summary>
		/// Gets or sets the base currency.
		/// </summary>
		public IdentityModel<string> BaseCurrency { get; set; }

		/// <summary>
		/// Gets a value indicating whether the exchange rate is the latest one.
		/// </summary>
		public bool CurrentRate { get; internal set; }

		/// <summary>
		/// Gets or sets the end date.
		/// </summary>
		public DateTime? EndDate { get; set; }

		/// <summary>
		/// Gets or sets the exchange rate.
		/// </summary>
		public decimal ExchangeRate { get; set; }

		/// <summary>
		/// Gets the exchange rate id.
		/// </summary>
		public Guid ExchangeRateId { get; internal set; }

		/// <summary>
		/// Gets or sets the start date.
		/// </summary>
		public DateTime StartDate { get; set; }

		/// <summary>
		/// Gets or sets the to currency.
		/// </summary>
		public IdentityModel<string> ToCurrency { get; set; }

		/// <summary>
		/// Gets or sets the last updated by identifier.
		/// </summary>
		public IdentityModel<Guid?> UpdatedBy { get; set; }

		/// <summary>
		/// Gets or sets the updated on date time.
		/// </summary>
		public DateTime UpdatedOn { get; set; }
	}
}
