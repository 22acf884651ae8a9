using System;
using Albezo.CommonServices.BO.Rules;
using Csla.Rules;

namespace Albezo.BusinessServices.Engagement
{
	/// <summary>
	/// Utility function to deal with with the FixedFeeEntityList base BO class.
	/// </summary>
	public static class FixedFeeEntityListUtility
	{
		/// <summary>
		/// Utility function to retrieve any cached broken rules failures and their localized error messaging from the FixedFeeEntity List level Object.
		/// </summary>
		/// <param name="entityRef">The FixedFee entity (list).</param>
		/// <returns>String.</returns>
		public static string RenderBrokenRulesMessages(this FixedFeeEntityList entityRef)
		{
			if (entityRef != null)
			{
				// Only the first item with broken rules is reported, so messages from later items
				// are not shown until that one is valid.
				foreach (FixedFeeEntity item in entityRef)
				{
					BrokenRulesCollection brokenRules = item.GetAllBrokenRules();
					if (brokenRules.Count > 0)
					{
						return CPBusinessRule.GetBrokenRulesMessage(brokenRules, false);
					}
				}
			}
			// A null list or one with no broken rules gives an empty string.
			return string.Empty;
		}
	}
}
