/*
 * Supplies the field names of a budget product line as text, one read-only static property per
 * field, each returning a string identical to its own name, so UnitCost yields "UnitCost". The
 * class holds no state and has no methods. Its BusinessEntity attribute carries the prefix and
 * update-method name apart from these plain names. Many of the names also appear in BudgetService
 * with the same text.
 */
using Albezo.CommonServices.Entities;

namespace Albezo.CommonServices.ProfileConfiguration.Metadata
{
    /// <summary>
    /// The prefix is never prepended by the getters, so BudgetItemType returns "BudgetItemType",
    /// not "BudgetBudgetItemType". BudgetService uses the same FieldPrefix value, but UpdateMethod
    /// is set only here.
    /// </summary>
    [BusinessEntity(
        FieldPrefix = "Budget",
        UpdateMethod = "BudgetProductUpdate"
    )]
    public static class BudgetProduct
    {
        /// <summary>
        /// Every getter returns a string literal, so repeated reads give the same interned string.
        /// Because these are properties rather than const fields, the values cannot be used as
        /// switch case labels or attribute arguments.
        /// </summary>
        public static string AllowReplacePast { get { return "AllowReplacePast"; } }

        public static string BillingAmount { get { return "BillingAmount"; } }

        public static string BudgetItemType { get { return "BudgetItemType"; } }

        public static string BudgetProductDate { get { return "BudgetProductDate"; } }

        public static string BurdenRate { get { return "BurdenRate"; } }

        public static string Capital { get { return "Capital"; } }

        public static string Comments { get { return "Comments"; } }

        /// <summary>
        /// The Comparison entries prefix five base names: BillingAmount, CostAmount, Quantity,
        /// UnitCost and UnitPrice. Margin and MarginPercent have no Comparison form.
        /// </summary>
        public static string ComparisonBillingAmount { get { return "ComparisonBillingAmount"; } }

        public static string ComparisonCostAmount { get { return "ComparisonCostAmount"; } }

        public static string ComparisonQuantity { get { return "ComparisonQuantity"; } }

        public static string ComparisonUnitCost { get { return "ComparisonUnitCost"; } }

        public static string ComparisonUnitPrice { get { return "ComparisonUnitPrice"; } }

        public static string CostAmount { get { return "CostAmount"; } }

        public static string Currency { get { return "Currency"; } }

        public static string DiscountPercentage { get { return "DiscountPercentage"; } }

        public static string EngagementProduct { get { return "EngagementProduct"; } }

        public static string ExchangeRate { get { return "ExchangeRate"; } }

        public static string ExpectedRevAmt { get { return "ExpectedRevAmt"; } }

        /// <summary>
        /// The FP entries cover the same five base names plus Margin and MarginPercent, seven in
        /// all, each formed by putting "FP" before the base name.
        /// </summary>
        public static string FPBillingAmount { get { return "FPBillingAmount"; } }

        public static string FPCostAmount { get { return "FPCostAmount"; } }

        public static string FPMargin { get { return "FPMargin"; } }

        public static string FPMarginPercent { get { return "FPMarginPercent"; } }

        public static string FPQuantity { get { return "FPQuantity"; } }

        public static string FPUnitCost { get { return "FPUnitCost"; } }

        public static string FPUnitPrice { get { return "FPUnitPrice"; } }

        public static string IncludedInTotal { get { return "IncludedInTotal"; } }

        public static string IsLinkedToFundingSource { get { return "IsLinkedToFundingSource"; } }

        public static string Margin { get { return "Margin"; } }

        public static string MarginPercent { get { return "MarginPercent"; } }

        public static string Price { get { return "Price"; } }

        public static string Product { get { return "Product"; } }

        public static string Quantity { get { return "Quantity"; } }

        public static string RequestNumber { get { return "RequestNumber"; } }

        public static string RevenueMethod { get { return "RevenueMethod"; } }

        public static string StandardCost { get { return "StandardCost"; } }

        public static string StandardPrice { get { return "StandardPrice"; } }

        public static string UnitCost { get { return "UnitCost"; } }

        public static string UnitPrice { get { return "UnitPrice"; } }

        public static string UseRevRecRules { get { return "UseRevRecRules"; } }
    }
}
