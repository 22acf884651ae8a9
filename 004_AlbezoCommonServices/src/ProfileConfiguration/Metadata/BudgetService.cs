/*
 * Lists the field names of a budget service line as static string properties, each returning its
 * own name as text, such as Hours giving "Hours". Its BusinessEntity attribute sets FieldPrefix
 * "Budget" but no UpdateMethod, unlike BudgetProduct, which shares that prefix. Names present in
 * both classes, such as BillingAmount or Currency, return the identical string, so a value alone
 * does not show which class supplied it.
 */
using Albezo.CommonServices.Entities;

namespace Albezo.CommonServices.ProfileConfiguration.Metadata
{
    [BusinessEntity(
        FieldPrefix = "Budget"
    )]
    public static class BudgetService
    {
        public static string AdHocTask { get { return "AdHocTask"; } }

        public static string AllowReplacePast { get { return "AllowReplacePast"; } }

        public static string ApplyRates { get { return "ApplyRates"; } }

        public static string BillingAmount { get { return "BillingAmount"; } }

        public static string BillingOffice { get { return "BillingOffice"; } }

        public static string BillingRate { get { return "BillingRate"; } }

        public static string BillingRole { get { return "BillingRole"; } }

        public static string BudgetFixedFee { get { return "BudgetFixedFee"; } }

        public static string BudgetItemType { get { return "BudgetItemType"; } }

        public static string Capital { get { return "Capital"; } }

        public static string Comments { get { return "Comments"; } }

        /// <summary>
        /// Comparison entries here cover BillingAmount, BillingRate, CostAmount, CostRate and
        /// Hours. Rates and hours take the place of the quantity and unit fields found in
        /// BudgetProduct.
        /// </summary>
        public static string ComparisonBillingAmount { get { return "ComparisonBillingAmount"; } }

        public static string ComparisonBillingRate { get { return "ComparisonBillingRate"; } }

        public static string ComparisonCostAmount { get { return "ComparisonCostAmount"; } }

        public static string ComparisonCostRate { get { return "ComparisonCostRate"; } }

        public static string ComparisonHours { get { return "ComparisonHours"; } }

        public static string CostAmount { get { return "CostAmount"; } }

        public static string CostRate { get { return "CostRate"; } }

        public static string Currency { get { return "Currency"; } }

        public static string DiscountPercentage { get { return "DiscountPercentage"; } }

        public static string EndDate { get { return "EndDate"; } }

        public static string ExchangeRate { get { return "ExchangeRate"; } }

        /// <summary>
        /// FixedFee and BudgetFixedFee are separate names with different text. Only the second
        /// begins with the Budget prefix text, and that is because it is written into the literal,
        /// not added by the getter.
        /// </summary>
        public static string FixedFee { get { return "FixedFee"; } }

        /// <summary>
        /// The FP group mirrors the five Comparison bases and adds FPMargin and FPMarginPercent,
        /// matching Margin and MarginPercent below, for seven FP names in all.
        /// </summary>
        public static string FPBillingAmount { get { return "FPBillingAmount"; } }

        public static string FPBillingRate { get { return "FPBillingRate"; } }

        public static string FPCostAmount { get { return "FPCostAmount"; } }

        public static string FPCostRate { get { return "FPCostRate"; } }

        public static string FPHours { get { return "FPHours"; } }

        public static string FPMargin { get { return "FPMargin"; } }

        public static string FPMarginPercent { get { return "FPMarginPercent"; } }

        public static string Function { get { return "Function"; } }

        public static string Hours { get { return "Hours"; } }

        public static string HoursDays { get { return "HoursDays"; } }

        public static string HoursFTE { get { return "HoursFTE"; } }

        public static string IncludedInTotal { get { return "IncludedInTotal"; } }

        public static string IsLinkedToFundingSource { get { return "IsLinkedToFundingSource"; } }

        public static string Margin { get { return "Margin"; } }

        public static string MarginPercent { get { return "MarginPercent"; } }

        public static string RequestNumber { get { return "RequestNumber"; } }

        public static string Resource { get { return "Resource"; } }

        public static string StartDate { get { return "StartDate"; } }

        /// <summary>
        /// The standard rate is spelled with Std here, while BudgetProduct spells StandardCost and
        /// StandardPrice in full. Text matched against these values must use exactly the form each
        /// getter returns.
        /// </summary>
        public static string StdBillingRate { get { return "StdBillingRate"; } }

        public static string Task { get { return "Task"; } }

        public static string UseRevRecRules { get { return "UseRevRecRules"; } }

        /// <summary>
        /// UseTaskAssignment has no counterpart in BudgetProduct, whereas UseRevRecRules just above
        /// is shared by both classes with the same text.
        /// </summary>
        public static string UseTaskAssignment { get { return "UseTaskAssignment"; } }
    }
}
