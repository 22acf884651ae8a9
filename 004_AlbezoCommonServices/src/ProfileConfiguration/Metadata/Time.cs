/*
 * Supplies name strings under Time as static properties, each returning its own name, so WorkLoc
 * yields "WorkLoc".
 */
namespace Albezo.CommonServices.ProfileConfiguration.Metadata
{
	public static class Time
	{
		public static string Description { get { return @"Description"; } } 
		/// <summary>
		/// OTHDays sorts before OTHrs because "othd" precedes "othr" when case is ignored.
		/// </summary>
		public static string OTHDays { get { return @"OTHDays"; } } 
		public static string OTHrs { get { return @"OTHrs"; } } 
		public static string RegDays { get { return @"RegDays"; } } 
		public static string RegHrs { get { return @"RegHrs"; } } 
		public static string WorkCat { get { return @"WorkCat"; } } 
		public static string WorkCode { get { return @"WorkCode"; } } 
		public static string WorkGrp { get { return @"WorkGrp"; } } 
		public static string WorkLoc { get { return @"WorkLoc"; } } 
	}
}
