/*
 * Supplies string keys for budget expense metadata fields. Each static property returns its own
 * identifier through nameof, so BillingAmount yields "BillingAmount". Because the value is the
 * identifier, renaming a property also changes the key string. Any consumer comparing against the
 * old text would then stop matching.
 */
namespace Albezo.CommonServices.ProfileConfiguration.Metadata
{
    /// <summary>
    /// These are static properties, not const fields, so they cannot appear where C# requires a
    /// constant expression, such as a switch case label or an attribute argument. Inside this class
    /// the simple name BudgetFixedFee binds to the property below, not to the sibling class of the
    /// same name.
    /// </summary>
    public static class BudgetExpense
    {
        public static string AllowReplacePast => nameof(AllowReplacePast);
        public static string Billable => nameof(Billable);
        public static string BillingAmount => nameof(BillingAmount);
        public static string BudgetExpenseDate => nameof(BudgetExpenseDate);
        public static string BudgetFixedFee => nameof(BudgetFixedFee);
        public static string BudgetItemType => nameof(BudgetItemType);
        public static string BurdenRate => nameof(BurdenRate);
        public static string Capital => nameof(Capital);
        public static string Comments => nameof(Comments);
        /// <summary>
        /// The Comparison and FP variants are separate keys whose strings simply carry those
        /// prefixes. Nothing here links them to the unprefixed field of the same root, such as
        /// ComparisonQuantity and Quantity.
        /// </summary>
        public static string ComparisonBillingAmount => nameof(ComparisonBillingAmount);
        public static string ComparisonCostAmount => nameof(ComparisonCostAmount);
        public static string ComparisonQuantity => nameof(ComparisonQuantity);
        public static string ComparisonUnitCost => nameof(ComparisonUnitCost);
        public static string Cost => nameof(Cost);
        public static string CostAmount => nameof(CostAmount);
        public static string Currency => nameof(Currency);
        public static string DiscountPercentage => nameof(DiscountPercentage);
        public static string ExchangeRate => nameof(ExchangeRate);
        public static string ExpCategory => nameof(ExpCategory);
        public static string ExpMultiplier => nameof(ExpMultiplier);
        public static string ExpType => nameof(ExpType);
        public static string FixedFee => nameof(FixedFee);
        public static string FPBillingAmount => nameof(FPBillingAmount);
        public static string FPCost => nameof(FPCost);
        public static string FPCostAmount => nameof(FPCostAmount);
        public static string FPMargin => nameof(FPMargin);
        public static string FPMarginPercent => nameof(FPMarginPercent);
        public static string FPQuantity => nameof(FPQuantity);
        public static string IncludedInTotal => nameof(IncludedInTotal);
        public static string IsLinkedToFundingSource => nameof(IsLinkedToFundingSource);
        public static string Margin => nameof(Margin);
        public static string MarginPercent => nameof(MarginPercent);
        public static string Quantity => nameof(Quantity);
        public static string RequestNumber => nameof(RequestNumber);
        public static string UnitPrice => nameof(UnitPrice);
        public static string UseRevRecRules => nameof(UseRevRecRules);
    }
}
