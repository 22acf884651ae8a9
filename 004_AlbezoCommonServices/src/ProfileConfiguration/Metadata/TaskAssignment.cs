/*
 * Supplies name strings under TaskAssignment as static properties whose text equals each property
 * name, kept in case-insensitive alphabetical order.
 */
namespace Albezo.CommonServices.ProfileConfiguration.Metadata
{
	/// <summary>
	/// Each getter returns a literal with no backing field. String literals are interned, so
	/// repeated or equal values are the same object.
	/// </summary>
	public static class TaskAssignment
	{
		public static string AllowTALocOverride { get { return @"AllowTALocOverride"; } } 
		public static string AllowTAWorkCodeOverride { get { return @"AllowTAWorkCodeOverride"; } } 
		public static string BaselineFinish { get { return @"BaselineFinish"; } } 
		/// <summary>
		/// BaselineHrs is abbreviated here while Task uses BaselineHours, so code moving between
		/// the two classes cannot assume the same text.
		/// </summary>
		public static string BaselineHrs { get { return @"BaselineHrs"; } } 
		public static string BaselineStart { get { return @"BaselineStart"; } } 
		public static string BillingRole { get { return @"BillingRole"; } } 
		public static string CalcHrs { get { return @"CalcHrs"; } } 
		public static string Comments { get { return @"Comments"; } } 
		/// <summary>
		/// Complete here and Task.Completed give different strings.
		/// </summary>
		public static string Complete { get { return @"Complete"; } } 
		public static string DefWorkCat { get { return @"DefWorkCat"; } } 
		public static string DefWorkCode { get { return @"DefWorkCode"; } } 
		public static string DefWorkGrp { get { return @"DefWorkGrp"; } } 
		public static string DefWorkLoc { get { return @"DefWorkLoc"; } } 
		public static string Draft { get { return @"Draft"; } } 
		public static string Duration { get { return @"Duration"; } } 
		/// <summary>
		/// Task has no Forecast members, so ForecastStart and ForecastFinish exist only here.
		/// </summary>
		public static string ForecastFinish { get { return @"ForecastFinish"; } } 
		public static string ForecastStart { get { return @"ForecastStart"; } } 
		public static string Function { get { return @"Function"; } } 
		public static string IncludeInRD { get { return @"IncludeInRD"; } } 
		public static string Level { get { return @"Level"; } } 
		public static string LoadingMethod { get { return @"LoadingMethod"; } } 
		public static string Locked { get { return @"Locked"; } } 
		public static string PerComp { get { return @"PerComp"; } } 
		public static string PlannedDays { get { return @"PlannedDays"; } } 
		public static string PlannedFinish { get { return @"PlannedFinish"; } } 
		public static string PlannedFTE { get { return @"PlannedFTE"; } } 
		public static string PlannedHrs { get { return @"PlannedHrs"; } } 
		public static string PlannedStart { get { return @"PlannedStart"; } } 
		/// <summary>
		/// The Remain members mirror the Planned Days, FTE and Hrs members and use the same
		/// suffixes.
		/// </summary>
		public static string RemainDays { get { return @"RemainDays"; } } 
		public static string RemainFTE { get { return @"RemainFTE"; } } 
		public static string RemainHrs { get { return @"RemainHrs"; } } 
		/// <summary>
		/// Resource sorts after RemainHrs because "rem" precedes "res".
		/// </summary>
		public static string Resource { get { return @"Resource"; } } 
		public static string RestTimePlannedDates { get { return @"RestTimePlannedDates"; } } 
		public static string RestTimePlannedEffort { get { return @"RestTimePlannedEffort"; } } 
		public static string SoftBooked { get { return @"SoftBooked"; } } 
		public static string StatusNotRequired { get { return @"StatusNotRequired"; } } 
		public static string UserComment { get { return @"UserComment"; } } 
		/// <summary>
		/// WorkDuration and Duration both exist here, each with its own string.
		/// </summary>
		public static string WorkDuration { get { return @"WorkDuration"; } } 
		public static string WorkPercentage { get { return @"WorkPercentage"; } } 
	}
}
