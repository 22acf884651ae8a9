/*
 * Supplies string keys for budget fixed-fee metadata fields, each returning its own identifier
 * through nameof. Several names also exist in BudgetExpense, such as Capital, Currency and
 * RequestNumber. Those produce identical strings, so the declaring class does not make a key
 * distinct.
 */
namespace Albezo.CommonServices.ProfileConfiguration.Metadata
{
    public static class BudgetFixedFee
    {
        public static string AllowReplacePast => nameof(AllowReplacePast);
        public static string BudgetFixedFeeDate => nameof(BudgetFixedFeeDate);
        public static string BudgetItemType => nameof(BudgetItemType);
        public static string Capital => nameof(Capital);
        public static string Comments => nameof(Comments);
        public static string ComparisonAmount => nameof(ComparisonAmount);
        public static string Currency => nameof(Currency);
        public static string DeliverableAmount => nameof(DeliverableAmount);
        public static string DeliverableName => nameof(DeliverableName);
        public static string ExchangeRate => nameof(ExchangeRate);
        public static string ExpectedRevAmt => nameof(ExpectedRevAmt);
        /// <summary>
        /// FFType and FixedFee are separate keys with different strings, "FFType" and "FixedFee";
        /// neither is derived from the other.
        /// </summary>
        public static string FFType => nameof(FFType);
        public static string FixedFee => nameof(FixedFee);
        public static string FPDeliverableAmount => nameof(FPDeliverableAmount);
        public static string IncludedInTotal => nameof(IncludedInTotal);
        public static string IsLinkedToFundingSource => nameof(IsLinkedToFundingSource);
        public static string RequestNumber => nameof(RequestNumber);
        public static string RevenueMethod => nameof(RevenueMethod);
        public static string TotalAmount => nameof(TotalAmount);
        public static string UseRevRecRules => nameof(UseRevRecRules);
    }
}
