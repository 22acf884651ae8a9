/*
 * Supplies name strings under ResourceRequest as static read-only properties, each returning text
 * identical to its own name, so AssignedResource yields "AssignedResource".
 */
namespace Albezo.CommonServices.ProfileConfiguration.Metadata
{
	/// <summary>
	/// These are properties rather than const fields, so the strings are not copied into calling
	/// assemblies at compile time.
	/// </summary>
	public static class ResourceRequest
	{
		/// <summary>
		/// Members are kept in case-insensitive alphabetical order; add new ones in that order.
		/// </summary>
		public static string AssignedResource { get { return @"AssignedResource"; } } 
		public static string BillingOffice { get { return @"BillingOffice"; } } 
		/// <summary>
		/// BillingRole, Comments and Function also appear in Task and TaskAssignment with identical
		/// text, so only the class name tells such call sites apart.
		/// </summary>
		public static string BillingRole { get { return @"BillingRole"; } } 
		/// <summary>
		/// The seven Card entries share a prefix and so sit together in the ordering.
		/// </summary>
		public static string CardConfigurableFields { get { return @"CardConfigurableFields"; } } 
		public static string CardGeneral { get { return @"CardGeneral"; } } 
		public static string CardQualifications { get { return @"CardQualifications"; } } 
		public static string CardRecordHistory { get { return @"CardRecordHistory"; } } 
		public static string CardRelatedKnowledge { get { return @"CardRelatedKnowledge"; } } 
		public static string CardRelatedReports { get { return @"CardRelatedReports"; } } 
		public static string CardWorkflow { get { return @"CardWorkflow"; } } 
		public static string Comments { get { return @"Comments"; } } 
		public static string CreatedOn { get { return @"CreatedOn"; } } 
		public static string Customer { get { return @"Customer"; } } 
		public static string EndDate { get { return @"EndDate"; } } 
		public static string Engagement { get { return @"Engagement"; } } 
		public static string Function { get { return @"Function"; } } 
		public static string Initiator { get { return @"Initiator"; } } 
		public static string ManagerWorkgroup { get { return @"ManagerWorkgroup"; } } 
		public static string PlannedHours { get { return @"PlannedHours"; } } 
		public static string Project { get { return @"Project"; } } 
		public static string RequestedResource { get { return @"RequestedResource"; } } 
		/// <summary>
		/// RequestedResource precedes RequestNumber because "requeste" sorts before "requestn".
		/// </summary>
		public static string RequestNumber { get { return @"RequestNumber"; } } 
		public static string ResourceManager { get { return @"ResourceManager"; } } 
		public static string StartDate { get { return @"StartDate"; } } 
		public static string Status { get { return @"Status"; } } 
		public static string Task { get { return @"Task"; } } 
	}
}
