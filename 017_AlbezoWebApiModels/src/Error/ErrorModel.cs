using Albezo.CommonServices.Rules;
using System.Collections.Generic;

namespace Albezo.WebApi.Models.Error
{
	/// <summary>
	/// Error model.
	/// </summary>
	public class ErrorModel
	{
		/// <summary>
		/// Initializes a new instance of the <see cref="ErrorModel"/> class.
		/// </summary>
		public ErrorModel()
		{
			// Attributes is read-only to consumers, so a mutable Dictionary is created here and
			// exposed through IReadOnlyDictionary. An error with no extra details then serializes
			// as an empty map, not null.
			Attributes = new Dictionary<string, object>();
		}

		/// <summary>
		/// Gets or sets the error attributes.
		/// </summary>
		public IReadOnlyDictionary<string, object> Attributes { get; set; }

		/// <summary>
		/// Gets or sets the error code.
		/// </summary>
		public string Code { get; set; }

		/// <summary>
		/// Gets or sets the error message.
		/// </summary>
		public string Description { get; set; }

		/// <summary>
		/// Gets or sets the property the error is referring to.
		/// </summary>
		public string Property { get; set; }

		/// <summary>
		/// Gets or sets the severity of the error.
		/// </summary>
		public RuleSeverity Severity { get; set; }
	}
}
