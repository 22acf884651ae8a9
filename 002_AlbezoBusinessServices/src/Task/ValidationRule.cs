/*
 * Carries one validation outcome: a code, a severity kind, a page content id and a message.
 */
using System;

namespace Albezo.BusinessServices.Task
{
	[Serializable()]
	public class ValidationRule
	{
		public int ErrorCode { get; set; }

		public ErrorType Type { get; set; }

		public int PageContentId { get; set; }

		public string ErrorMessage { get; set; }

		/// <summary>
		/// The declared order sets each kind's underlying value, with Warning being zero.
		/// </summary>
		public enum ErrorType
		{
			Warning,
			Error,
			Information,
			Failure
		}
	}
}
