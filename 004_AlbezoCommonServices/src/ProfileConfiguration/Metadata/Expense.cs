/*
 * Supplies the string keys grouped under Expense, one read-only static property per key, each
 * returning its own name as a literal, with no state and nothing to initialise.
 */
namespace Albezo.CommonServices.ProfileConfiguration.Metadata
{
    public static class Expense
    {
        public static string AssociatedTaskId { get { return "AssociatedTaskId"; } }
        public static string Billable { get { return "Billable"; } }
        public static string Category { get { return "Category"; } }
        public static string Currency { get { return "Currency"; } }
        /// <summary>
        /// Inside this class, the simple name Customer means this property, not the Customer class,
        /// because lookup checks the enclosing type's members first.
        /// </summary>
        public static string Customer { get { return "Customer"; } }
        public static string Date { get { return "Date"; } }
        public static string Description { get { return "Description"; } }
        public static string Engagement { get { return "Engagement"; } }
        public static string ExchangeRate { get { return "ExchangeRate"; } }
        public static string FixedFeeId { get { return "FixedFeeId"; } }
        public static string Project { get { return "Project"; } }
        public static string Qty { get { return "Qty"; } }
        public static string RejReason { get { return "RejReason"; } }
        public static string ResourceId { get { return "ResourceId"; } }
        public static string Type { get { return "Type"; } }
        public static string UnitPrice { get { return "UnitPrice"; } }
        /// <summary>
        /// WorkCat, WorkCode, WorkGrp and WorkLoc carry no prefix, so they equal none of Contract's
        /// DefWork or FFWork values.
        /// </summary>
        public static string WorkCat { get { return "WorkCat"; } }
        public static string WorkCode { get { return "WorkCode"; } }
        public static string WorkGrp { get { return "WorkGrp"; } }
        public static string WorkLoc { get { return "WorkLoc"; } }
    }
}
