/*
 * Supplies name strings under Task as static properties, each returning text equal to the property
 * name, so Billable yields "Billable". Several names match ResourceRequest or TaskAssignment
 * members and give the same strings.
 */
namespace Albezo.CommonServices.ProfileConfiguration.Metadata
{
	/// <summary>
	/// Inside this namespace the bare name Task means this class. A file importing both this
	/// namespace and System.Threading.Tasks finds Task ambiguous and must qualify it.
	/// </summary>
	public static class Task
	{
		/// <summary>
		/// The case-insensitive alphabetical order places Billable before BillFixedFee and
		/// IncludeChildWorkgroups before IncludeInRD.
		/// </summary>
		public static string AffectUtil { get { return @"AffectUtil"; } } 
		public static string AllowTALocOverride { get { return @"AllowTALocOverride"; } } 
		public static string AllowTAWorkCodeOverride { get { return @"AllowTAWorkCodeOverride"; } } 
		public static string AppliedDate { get { return @"AppliedDate"; } } 
		public static string BaselineDays { get { return @"BaselineDays"; } } 
		public static string BaselineFinish { get { return @"BaselineFinish"; } } 
		public static string BaselineFTE { get { return @"BaselineFTE"; } } 
		/// <summary>
		/// BaselineHours is spelled out here while TaskAssignment uses BaselineHrs. The strings
		/// differ, so the two are not interchangeable.
		/// </summary>
		public static string BaselineHours { get { return @"BaselineHours"; } } 
		public static string BaselineStart { get { return @"BaselineStart"; } } 
		public static string Billable { get { return @"Billable"; } } 
		public static string BillFixedFee { get { return @"BillFixedFee"; } } 
		public static string BillingRole { get { return @"BillingRole"; } } 
		public static string Capital { get { return @"Capital"; } } 
		public static string Comments { get { return @"Comments"; } } 
		/// <summary>
		/// Completed differs from TaskAssignment.Complete by one letter, and their strings differ
		/// the same way.
		/// </summary>
		public static string Completed { get { return @"Completed"; } } 
		public static string Customer { get { return @"Customer"; } } 
		/// <summary>
		/// The four DefWork entries match TaskAssignment's names and strings, unlike Time's
		/// WorkCat, WorkCode, WorkGrp and WorkLoc, which lack the Def prefix.
		/// </summary>
		public static string DefWorkCat { get { return @"DefWorkCat"; } } 
		public static string DefWorkCode { get { return @"DefWorkCode"; } } 
		public static string DefWorkGrp { get { return @"DefWorkGrp"; } } 
		public static string DefWorkLoc { get { return @"DefWorkLoc"; } } 
		public static string Draft { get { return @"Draft"; } } 
		public static string Duration { get { return @"Duration"; } } 
		public static string Engagement { get { return @"Engagement"; } } 
		public static string EngagementProduct { get { return @"EngagementProduct"; } } 
		public static string FixedFee { get { return @"FixedFee"; } } 
		public static string Function { get { return @"Function"; } } 
		public static string IncludeChildWorkgroups { get { return @"IncludeChildWorkgroups"; } } 
		public static string IncludeInRD { get { return @"IncludeInRD"; } } 
		public static string IsPPActivityComplete { get { return @"IsPPActivityComplete"; } } 
		public static string Locked { get { return @"Locked"; } } 
		public static string Milestone { get { return @"Milestone"; } } 
		public static string Name { get { return @"Name"; } } 
		public static string Open { get { return @"Open"; } } 
		public static string Phase { get { return @"Phase"; } } 
		public static string PlannedDays { get { return @"PlannedDays"; } } 
		public static string PlannedFinish { get { return @"PlannedFinish"; } } 
		public static string PlannedFTE { get { return @"PlannedFTE"; } } 
		/// <summary>
		/// PlannedHrs is abbreviated here though BaselineHours is not. Each string copies its own
		/// property name exactly.
		/// </summary>
		public static string PlannedHrs { get { return @"PlannedHrs"; } } 
		public static string PlannedStart { get { return @"PlannedStart"; } } 
		/// <summary>
		/// PPActivityCompletionDate sorts after PlannedStart because "pl" precedes "pp" when case
		/// is ignored.
		/// </summary>
		public static string PPActivityCompletionDate { get { return @"PPActivityCompletionDate"; } } 
		public static string PPActivityId { get { return @"PPActivityId"; } } 
		public static string PPActivityLink { get { return @"PPActivityLink"; } } 
		public static string Product { get { return @"Product"; } } 
		public static string ProductReadyToInvoice { get { return @"ProductReadyToInvoice"; } } 
		public static string Project { get { return @"Project"; } } 
		public static string Request { get { return @"Request"; } } 
		public static string RestrictOpenTasks { get { return @"RestrictOpenTasks"; } } 
		/// <summary>
		/// The RestTA entries precede the RestTime entries because "restta" sorts before
		/// "resttime".
		/// </summary>
		public static string RestTAPlannedDates { get { return @"RestTAPlannedDates"; } } 
		public static string RestTAPlannedEffort { get { return @"RestTAPlannedEffort"; } } 
		public static string RestTimePlannedDates { get { return @"RestTimePlannedDates"; } } 
		public static string RestTimePlannedEffort { get { return @"RestTimePlannedEffort"; } } 
		public static string StatusNotRequired { get { return @"StatusNotRequired"; } } 
		public static string UpdateCal { get { return @"UpdateCal"; } } 
		/// <summary>
		/// The verbatim @ prefix changes nothing here, as none of these literals contains a
		/// backslash or quote.
		/// </summary>
		public static string WBS { get { return @"WBS"; } } 
	}
}
