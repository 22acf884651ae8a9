using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using Albezo.CommonServices;
using Albezo.CommonServices.CPCache;
using Albezo.CommonServices.DataAccess;
using Albezo.CommonServices.Extensions;
using Dapper;

namespace Albezo.BusinessServices.Shared
{
	/// <summary>
	/// This module manages the conversion between hours and days
	/// </summary>
	public static class PlanningInDays
	{
		/// <summary>
		/// The planning units UserUnitType returns.
		/// </summary>
		public const string Hour = "H";
		public const string Day = "D";
		public const string Fraction = "F";

		/// <summary>
		/// Variable to store the Days Value
		/// </summary>
		[ThreadStatic]
		public static decimal dDays;
		/// <summary>
		/// Variable to store the FTE Value
		/// </summary>
		[ThreadStatic]
		public static decimal dFTE;

		/// <summary>
		/// This is just to Convert Hrs Value to Days and FTE Value
		/// </summary>
		/// <param name="dAmount">ConvertHoursToDaysFTE is the Input</param>
		/// <param name="dConversionToDay">ConversionToDay is the Input</param>
		/// <param name="dNumberofWorkingDay">NumberofWorkingDay is the Input</param>
		public static void ConvertHoursToDaysFTE(decimal dAmount, decimal dConversionToDay, long dNumberofWorkingDay)
		{

			try
			{
                // A zero factor yields zero days rather than a divide-by-zero exception, so
                // callers cannot tell "no factor" from "no work".
                if (dConversionToDay != 0)
                {
                    dDays = decimal.Round(dAmount / dConversionToDay, 3);
                }
                else
                {
                    dDays = 0;
                }
                // Results go to the per-thread static fields dDays and dFTE, so each caller reads
                // back the values computed on its own thread.
                if (dConversionToDay != 0 && dNumberofWorkingDay != 0)// Calculate FTE value
                {
                    // FTE is hours over (hours per day times working days); for example 80 hours
                    // at 8 per day over 20 days gives 80 / 160 = 0.5.
                    dFTE = decimal.Round(decimal.Divide(dAmount, decimal.Multiply(dConversionToDay, (decimal)dNumberofWorkingDay)), 3);
                }
                else
                {
                    dFTE = 0;
                }
            }
			catch (Exception ex)
			{
				Albezo.CommonServices.Utility.RaiseErrorToEventLog(Utility.CPEventSource.PlanningInDays, System.Diagnostics.EventLogEntryType.Error, ex);
			}

		}


		/// <summary>
		/// This is just to Convert Hrs/Days/FTE into Hrs
		/// </summary>
		/// <param name="dAmount">Amount is the Input</param>
		/// <param name="sType">SType is the Input</param>
		/// <param name="dConversionToDay">ConversionToDay is the Input</param>
		/// <param name="dNumberofWorkingDay">NumberofWorkingDay is the Input</param>
		/// <returns>dAmount(in hours)</returns>
		public static decimal ConvertToHours(decimal dAmount, string sType, decimal dConversionToDay, long dNumberofWorkingDay = 0)
		{
			decimal dTempResult = 0;
			try
			{

				// Any unit code other than "H", "F" or "D", including null, falls through and
				// returns 0.
				switch (sType)
				{
					case "H":
						dTempResult = decimal.Round(dAmount, 3);
						break;
					case "F":
						// Inverse of the FTE calculation: 0.5 FTE at 8 hours per day over 20 days
						// gives 0.5 * 8 * 20 = 80 hours.
						dTempResult = decimal.Round(decimal.Multiply(dAmount, (decimal.Multiply(dConversionToDay, dNumberofWorkingDay))), 3);// Calculate Equivalent Hrs
						break;
					case "D":
						// For example 2.5 days at 7.5 hours per day gives 18.75 hours.
						dTempResult = decimal.Round(decimal.Multiply(dAmount, dConversionToDay), 3);// Calculate Equivalent Hrs
						break;
				}

			}
			catch (Exception ex)
			{
                Albezo.CommonServices.Utility.RaiseErrorToEventLog(Utility.CPEventSource.PlanningInDays, System.Diagnostics.EventLogEntryType.Error, ex);
			}

			return dTempResult;
		}

		/// <summary>
		/// This is just to retrieve the ConversionToDay of <paramref name="entityId"/>
		/// </summary>
		/// <param name="entityId">EntityId is the Input</param>
		/// <returns>ConversionToDay</returns>
		public static decimal GetConversionToDay(Guid entityId)
		{
            decimal dTempResult = 0;

            // Force reload Cache data if Entity is not found.
            var conversions = GetConversionToDay();
			// A miss may only mean the cached map predates this entity, so the cache is dropped
			// and reloaded once before giving up.
			if (conversions.ContainsKey(entityId))
                dTempResult = conversions[entityId];
            else
            {
                MemCache.CacheRemove(CacheKeys.ResConvToDays, CacheRegion.CPData, true);
                conversions = GetConversionToDay();
                // Still missing after a fresh load means the entity has no factor at all, which is
                // reported by throwing rather than returning 0.
                if (conversions.ContainsKey(entityId))
                    dTempResult = conversions[entityId];
                else
                    throw new KeyNotFoundException();
            }

			return dTempResult;
		}

		/// <summary>
		/// This is just to retrieve the EntityConversionToDay
		/// </summary>
		/// <param name="entityType">The table: PPW - ProjectPhaseWork, TSA - TaskAssignment</param>
		/// <param name="entityId">The <paramref name="entityId"/></param>
		/// <param name="resourceId">The <paramref name="resourceId"/></param>
		/// <returns>ConversionToDay</returns>
		public static decimal GetEntityConversionToDay(string entityType, Guid entityId, Guid resourceId)
		{
			if (entityType == null)
				throw new ArgumentNullException();

			decimal dTempResult = 0;

			string SqlQuery = "";
			var parameters = new ArrayList();
			// Only "TSA" builds a query; any other entity type leaves the query empty and the
			// method returns 0 without touching the database.
			if (entityType == "TSA")
			{
				SqlQuery = "SELECT ISNULL(ConversionToDay, 0) AS ConversionToDay FROM TaskAssignment WITH (NOLOCK) WHERE TaskId=@TaskId AND ResourceId=@ResourceId AND Deleted=0";
				parameters.Add(new CPDBParameter("@TaskId", DbType.Guid, entityId));
				parameters.Add(new CPDBParameter("@ResourceId", DbType.Guid, resourceId));
			}
			if (SqlQuery.Length > 0)
			{
				using (var objDBAccess = new DBAccess())
				{
					try
					{
						using (var odrReader = objDBAccess.ExecuteReader(SqlQuery, parameters, CommandType.Text, CommandBehavior.Default, 0))
						{
							// If several rows match, the last one read wins; with no row the
							// result stays 0.
							while (odrReader.Read())
							{
								dTempResult = odrReader.GetDecimal(0);
							}
						}
					}
					catch (Exception ex)
					{
						Albezo.CommonServices.Utility.RaiseErrorToEventLog(Utility.CPEventSource.PlanningInDays, System.Diagnostics.EventLogEntryType.Error, ex);
					}
				}
			}

			return dTempResult;
		}

		/// <summary>
		/// Method to retrieve the MaxTimePerDayByUnit (hours or days)
		/// </summary>
		/// <param name="workgroupId">The <paramref name="workgroupId"/></param>
		/// <param name="resourceId">The <paramref name="resourceId"/></param>
		/// <param name="entityCode">Entity Code</param>
		/// <param name="externalClient">Flag user is an external client, defaults to false.</param>
		/// <returns></returns>
		/// <exception cref="ArgumentNullException"></exception>
		/// <exception cref="ArgumentOutOfRangeException"></exception>
		public static decimal? GetMaxTimePerDayByUnit(Guid workgroupId, Guid resourceId, string entityCode, bool externalClient = false)
		{
			if (entityCode == null)
				throw new ArgumentNullException();

			decimal? dTempResult = null;

			var unitType = UserUnitType(resourceId, entityCode);

			// If the user is an external client then use the hours setting
			if (externalClient)
				unitType = "H";

			// Only hour and day units have a daily maximum; FTE and any other unit return null.
			if (unitType is "H" or "D")
			{

				var MaxHrOrDayByWorkgroup = MemCache<Dictionary<Guid, Tuple<decimal, decimal>>>.CacheGet("MaxTimeUnitPerDay", CacheRegion.CPData);

				// A cache miss or an unknown workgroup triggers a full reload of every workgroup,
				// so a newly added workgroup is picked up without waiting for expiry.
				if (MaxHrOrDayByWorkgroup == null || !MaxHrOrDayByWorkgroup.TryGetValue(workgroupId, out var maxHrOrDay))
				{
					var query = new StringBuilder(700);

					query.AppendLine("SELECT w.WorkgroupId, ");
					query.AppendLine("       CASE ");
					// A workgroup limit of 0 means "not set" and falls back to the system-wide
					// maximum held in the metadata row.
					query.AppendLine("         WHEN w.MaxHourPerDay = 0 ");
					query.AppendLine("         THEN cp1.SystemMaximum ");
					query.AppendLine("         ELSE w.MaxHourPerDay ");
					query.AppendLine("       END AS 'Hours', ");
					query.AppendLine("       CASE ");
					query.AppendLine("         WHEN w.MaxDaysPerDay = 0 ");
					query.AppendLine("         THEN cp2.SystemMaximum ");
					query.AppendLine("         ELSE w.MaxDaysPerDay ");
					query.AppendLine("       END AS 'Days' ");
					query.AppendLine("FROM   CPMetadata cp1 WITH (NOLOCK) ");
					query.AppendLine("       INNER JOIN (SELECT Entity, ");
					query.AppendLine("                          SystemMaximum ");
					query.AppendLine("                   FROM   CPMetadata WITH (NOLOCK) ");
					query.AppendLine("                   WHERE  Entity = 'Time' ");
					query.AppendLine("                          AND Field = 'RegDays') cp2 ");
					query.AppendLine("         ON cp1.Entity = cp2.Entity ");
					query.AppendLine("       CROSS JOIN Workgroup w WITH (NOLOCK) ");
					query.AppendLine("WHERE  cp1.Entity = 'Time' ");
					query.AppendLine("       AND cp1.Field = 'RegHrs' ");

					using (var objDBAccess = new DBAccess())
					{
						using (var odrReader = objDBAccess.ExecuteReader(query.ToString(), null, CommandType.Text, CommandBehavior.CloseConnection, 0))
						{
							MaxHrOrDayByWorkgroup = new();

							while (odrReader.Read())
							{
								MaxHrOrDayByWorkgroup.Add(odrReader.GetGuid(0), new(odrReader.GetDecimal(1), odrReader.GetDecimal(2)));
							}
						}
					}

					MemCacheExtension.CachePut(MaxHrOrDayByWorkgroup, "MaxTimeUnitPerDay", CacheRegion.CPData);

					// A workgroup still absent after reload yields FirstOrDefault's default,
					// giving 0 rather than null.
					dTempResult = unitType == "H"
						? MaxHrOrDayByWorkgroup.Where(x => x.Key == workgroupId).Select(x => x.Value.Item1).FirstOrDefault()
						: MaxHrOrDayByWorkgroup.Where(x => x.Key == workgroupId).Select(x => x.Value.Item2).FirstOrDefault();

				}
				else
				{
					dTempResult = unitType == "H" ? maxHrOrDay.Item1 : maxHrOrDay.Item2;
				}
			}

			return dTempResult;
		}

		/// <summary>
		/// Get the Number of working day
		/// </summary>
		/// <param name="entityid">Entity Id</param>
		/// <param name="startdate">start date</param>
		/// <param name="enddate">end date</param>
		/// <returns>ConversionToDay</returns>
		public static long GetNumberofWorkingDay(Guid entityid, DateTime startdate, DateTime enddate)
		{
			long lTempResult = 0;
			using (var objDBAccess = new DBAccess())
			{
				try
				{
					var parameters = new ArrayList();
					parameters.Add(new CPDBParameter("@ResourceId", DbType.Guid, entityid));
					parameters.Add(new CPDBParameter("@StartDate", DbType.DateTime, startdate));
					parameters.Add(new CPDBParameter("@EndDate", DbType.DateTime, enddate));
					using (var odrReader = objDBAccess.ExecuteReader("SELECT dbo.F_GetNumberOfWorkDay(@ResourceId, @StartDate, @EndDate, 0, 0) as NumDays", parameters, CommandType.Text, CommandBehavior.Default, 0))
					{
						// Only the first row is read; with no row, or on error, the count stays 0,
						// which makes the FTE conversions return 0.
						if (odrReader.Read())
						{
							lTempResult = odrReader.GetInt64(0);
						}
					}
				}
				catch (Exception ex)
				{
                    Albezo.CommonServices.Utility.RaiseErrorToEventLog(Utility.CPEventSource.PlanningInDays, System.Diagnostics.EventLogEntryType.Error, ex);
				}
			}
			return lTempResult;
		}


		/// <summary>
		/// This is just to get the string for custom unit drop down
		/// </summary>
		/// <param name="unittype">UnitType is the Input</param>
		/// <param name="hourpagecontent">HourPageContent is the Input</param>
		/// <param name="daypagecontent">DayPageContent is the Input</param>
		/// <param name="ftepagecontent">FtePageContent is the Input</param>
		/// <returns>PageContent (based on UserUnit settings)</returns>
		public static string UserUnitContent(string unittype, string hourpagecontent, string daypagecontent, string ftepagecontent)
		{
			string strTemp = string.Empty;
			// Unknown or null unit codes return an empty string.
			switch (unittype)
			{
				case "H":
					strTemp = hourpagecontent;
					break;
				case "D":
					strTemp = daypagecontent;
					break;
				case "F":
					strTemp = ftepagecontent;
					break;

			}
			return strTemp;
		}

		/// <summary>
		/// This is just to get the content for custom unit from Number
		/// </summary>
		/// <param name="unittype">UnitType is the Input</param>
		/// <param name="hourpagecontent">HourPageContent is the Input</param>
		/// <param name="daypagecontent">DayPageContent is the Input</param>
		/// <param name="ftepagecontent">FtePageContent is the Input</param>
		/// <returns>PageContent (based on UserUnit settings)</returns>
		public static decimal UserUnitContent(string unittype, decimal hourpagecontent, decimal daypagecontent, decimal ftepagecontent)
		{
			decimal dTempResult = 0;
			// Unknown or null unit codes return 0.
			switch (unittype)
			{
				case "H":
					dTempResult = hourpagecontent;
					break;
				case "D":
					dTempResult = daypagecontent;
					break;
				case "F":
					dTempResult = ftepagecontent;
					break;

			}
			return dTempResult;
		}

		/// <summary>
		/// Get the user planning unit (hour, day, FTE) against entity
		/// </summary>
		/// <param name="resourceId">resource id</param>
		/// <param name="entityCode">the table: PPW - ProjectPhaseWork, TSA - TaskAssignment, RLD - ResourceLoadDemand, JRR - JRResource</param>
		/// <returns>string (H-Hour, D-Day, F-FTE)</returns>
		/// <exception cref="ArgumentOutOfRangeException">ArgumentOutOfRangeException</exception>
		public static string UserUnitType(Guid resourceId, string entityCode)
		{
			// The entity code must be exactly three characters; null also fails this check because
			// the comparison with null is true.
			if (entityCode?.Length != 3)
				throw new ArgumentOutOfRangeException();

			try
			{
				var upperEntityCode = entityCode.ToUpper();

				// Generate both possible keys
				var resourceKey = $"UnitType_{resourceId}_{upperEntityCode}";
				// Guid.Empty stands for the system-wide default unit, used when a resource has no
				// setting of its own.
				var globalKey = $"UnitType_{Guid.Empty}_{upperEntityCode}";

				// Retrieve both values at once from the cache
				var cachedResult = MemCache<string>.CacheBulkGet(new List<string> { resourceKey, globalKey }, CacheRegion.CPData, prefix: "");

				// Entries with null values count as cache misses, so only populated keys are kept.
				var cachedValues = cachedResult == null ? new() : cachedResult.Where(x => x.Value is not null).ToList();

				// When neither key is cached, the unit of every resource and entity is loaded and
				// cached in one go, so later calls for other resources hit the cache.
				if (cachedValues.Count == 0)
				{
					using var objDBAccess = new DBAccess();
					using var odrReader = objDBAccess.ExecuteReader("SELECT ResourceId, EntityId, UnitUsed FROM dbo.FT_GetEntityUnitUsedByResource()", null, CommandType.Text, CommandBehavior.Default, 0);
					while (odrReader.Read())
					{
						// Keys are built the same way as the lookup keys above; the ordinal match
						// below depends on the database returning the entity code in upper case
						// and the id in the same text form.
						cachedValues.Add(new($"UnitType_{odrReader[0]}_{odrReader[1]}", odrReader[2].ToString()));
					}

					MemCache<string>.CacheBulkPut(cachedValues, CacheRegion.CPData);
				}

				// SingleOrDefault throws if a key appears twice; the catch below then returns "H".
				var globalValue = cachedValues.SingleOrDefault(x => x.Key.Equals(globalKey, StringComparison.Ordinal));
				var resourceValue = cachedValues.SingleOrDefault(x => x.Key.Equals(resourceKey, StringComparison.Ordinal));


				// Handle the case where resourceId is Guid.Empty
				if (resourceId == Guid.Empty)
					return globalValue.Value ?? "H"; //can be null, defaulting to "H"

				// Handle fallback logic
				if (resourceValue.Value != null)
					return resourceValue.Value;

				// The resolved fallback is cached under the resource's own key so the next call
				// for this resource finds it directly.
				var retVal = globalValue.Value ?? "H"; //can be null, defaulting to "H"

				MemCacheExtension.CachePut(retVal, resourceKey, CacheRegion.CPData);

				return retVal;
			}
			catch (Exception ex)
			{
				Albezo.CommonServices.Utility.RaiseErrorToEventLog(Utility.CPEventSource.PlanningInDays, System.Diagnostics.EventLogEntryType.Error, ex);
			}
			// Any failure during lookup is logged and the hour unit is used.
			return "H";
		}
		/// <summary>
		/// Get the user planning unit (hour, day, FTE) against entity
		/// </summary>
		/// <param name="resourceId">resource id</param>
		/// <param name="entityCode">the table: PPW - ProjectPhaseWork, TSA - TaskAssignment, RLD - ResourceLoadDemand, JRR - JRResource</param>
		/// <returns>string (H-Hour, D-Day, F-FTE)</returns>
		/// <exception cref="ArgumentOutOfRangeException">ArgumentOutOfRangeException</exception>
		public static string UserUnitType(Guid resourceId, string entityCode, bool externalClient)
		{
			if (entityCode?.Length != 3)
				throw new ArgumentOutOfRangeException();

			//User is an external client, return Hours
			if (externalClient)
				return "H";

			try
			{
				var upperEntityCode = entityCode.ToUpper();

				// Generate both possible keys
				var resourceKey = $"UnitType_{resourceId}_{upperEntityCode}";
				var globalKey = $"UnitType_{Guid.Empty}_{upperEntityCode}";

				// Retrieve both values at once from the cache
				var cachedResult = MemCache<string>.CacheBulkGet(new List<string> { resourceKey, globalKey }, CacheRegion.CPData, prefix: "");

				var cachedValues = cachedResult == null ? new() : cachedResult.Where(x => x.Value is not null).ToList();

				if (cachedValues.Count == 0)
				{
					using var objDBAccess = new DBAccess();
					using var odrReader = objDBAccess.ExecuteReader("SELECT ResourceId, EntityId, UnitUsed FROM dbo.FT_GetEntityUnitUsedByResource()", null, CommandType.Text, CommandBehavior.Default, 0);
					while (odrReader.Read())
					{
						cachedValues.Add(new($"UnitType_{odrReader[0]}_{odrReader[1]}", odrReader[2].ToString()));
					}

					MemCache<string>.CacheBulkPut(cachedValues, CacheRegion.CPData);
				}

				var globalValue = cachedValues.SingleOrDefault(x => x.Key.Equals(globalKey, StringComparison.Ordinal));
				var resourceValue = cachedValues.SingleOrDefault(x => x.Key.Equals(resourceKey, StringComparison.Ordinal));


				// Handle the case where resourceId is Guid.Empty
				if (resourceId == Guid.Empty)
					return globalValue.Value ?? "H"; //can be null, defaulting to "H"

				// Handle fallback logic
				if (resourceValue.Value != null)
					return resourceValue.Value;

				// The resolved fallback is cached under the resource's own key so the next call
				// for this resource finds it directly.
				var retVal = globalValue.Value ?? "H"; //can be null, defaulting to "H"

				MemCacheExtension.CachePut(retVal, resourceKey, CacheRegion.CPData);

				return retVal;
			}
			catch (Exception ex)
			{
				Albezo.CommonServices.Utility.RaiseErrorToEventLog(Utility.CPEventSource.PlanningInDays, System.Diagnostics.EventLogEntryType.Error, ex);
			}
			return "H";
		}

		/// <summary>
		/// Get user's defined planning unit 
		/// </summary>
		/// <param name="resourceId">resource id</param>
		/// <param name="projectId">project id</param>
		/// <returns>string (H-Hour, D-Day, F-FTE)</returns>
		/// <exception cref="ArgumentOutOfRangeException">ArgumentOutOfRangeException</exception>
		public static string UserPPWUnitType(Guid resourceId, Guid projectId)
		{
			if(resourceId == default)
				throw new ArgumentOutOfRangeException(nameof(resourceId));
			
			if (projectId == default)
				throw new ArgumentOutOfRangeException(nameof(projectId));

			try
			{
				using var conn = Albezo.CommonServices.Framework.ConnectionFactory.GetConnection();
				// The query names a per-user settings table that ParseQueryForTempDb rewrites for
				// this resource and project before it runs.
				return conn.ExecuteScalar(TempDbUtility.ParseQueryForTempDb("SELECT PNDUnit FROM [~PPWSettings] WITH (NOLOCK); ", resourceId, projectId, true)).ToString();
			}
			catch (Exception ex)
			{
				Albezo.CommonServices.Utility.RaiseErrorToEventLog(Utility.CPEventSource.PlanningInDays, System.Diagnostics.EventLogEntryType.Error, ex);
			}
			// Reached only after an exception was logged; a null scalar also ends up here through
			// ToString.
			return "H";
		}

		/// <summary>
		/// Retrieve ConversionToDay
		/// </summary>
		/// <returns></returns>
		private static Dictionary<Guid, decimal> GetConversionToDay()
		{
			var EntityConversionToDay = MemCache<Dictionary<Guid, decimal>>.CacheGet(CacheKeys.ResConvToDays, CacheRegion.CPData);

			if (EntityConversionToDay == null)
			{
				// On a load error the partially filled map is returned uncached, so the next call
				// retries the database.
				EntityConversionToDay = new Dictionary<Guid, decimal>();
				using (var objDBAccess = new DBAccess())
				{
					try
					{
						using var odrReader = objDBAccess.ExecuteReader("SELECT EntityId, ConversionToDay FROM  dbo.FT_GetConversionToDay() ", null, CommandType.Text, CommandBehavior.Default, 0);
						while (odrReader.Read())
						{
							// Add throws on a duplicate entity id, which aborts the load and skips
							// caching.
							EntityConversionToDay.Add(odrReader.GetGuid(0), odrReader.GetDecimal(1));
						}

						MemCacheExtension.CachePut(EntityConversionToDay, CacheKeys.ResConvToDays, CacheRegion.CPData);
					}
					catch (Exception ex)
					{
						Albezo.CommonServices.Utility.RaiseErrorToEventLog(Utility.CPEventSource.PlanningInDays, System.Diagnostics.EventLogEntryType.Error, ex);
					}
				}
			}
			return EntityConversionToDay;
		}
	}
}
