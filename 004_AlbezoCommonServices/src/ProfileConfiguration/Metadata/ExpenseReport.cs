/*
 * Supplies three string keys as static properties returning their own names; EngagementId and
 * ResourceId match values in Contract.
 */
namespace Albezo.CommonServices.ProfileConfiguration.Metadata
{
    public static class ExpenseReport 
    {
        public static string CustomerId { get { return "CustomerId"; } }
        public static string EngagementId { get { return "EngagementId"; } }
        public static string ResourceId { get { return "ResourceId"; } }
    }
}
