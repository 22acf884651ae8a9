/*
 * Loads time zone rows from the Timezone table into a read-only list keyed by zone code, with each
 * entry's value being a TimeZoneResult. Three static factory methods call Csla.DataPortal.Fetch,
 * and the type of criteria passed decides which DataPortal_Fetch overload runs: none loads every
 * zone, a SingleCriteria string loads one code, and a bool loads dated offset periods. The
 * all-zones and by-code lists go through MemCache first and are stored back on a miss. The offset
 * list is rebuilt from the database on every call.
 */
using System;
using System.Text;
using System.Data;
using System.Data.SqlClient;
using System.Data.Common;
using System.Linq;
using System.Web;
using System.Runtime.Serialization.Formatters.Binary;

using Csla;
using Csla.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

using Albezo.CommonServices;
using Albezo.CommonServices.CPCache;
using CoreBO = Albezo.CommonServices.BO;
using Enums = Albezo.CommonServices.Enumerations;


namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Key type is the zone code string; the value type, TimeZoneResult, carries either the table
    /// columns or one offset period, depending on which fetch filled it.
    /// </summary>
    [Serializable]
    public class TimeZoneNameValueList : CommonServices.BO.CPNameValueListBase<string, TimeZoneNameValueList.TimeZoneResult>
    {
        /// <summary>
        /// Cache-aside: the first call after the cache is empty pays for the database query, and
        /// later calls get the stored list object until it leaves the cache.
        /// </summary>
        public static TimeZoneNameValueList GetTimeZones()
        {
            TimeZoneNameValueList lst = CommonServices.CPCache.MemCache<TimeZoneNameValueList>.CacheGet(CommonServices.CPCache.CacheKeys.TimeZoneNameValueList);
            // A null result is treated as a cache miss; the fetched list is then put under the
            // same key, so the next call finds it.
            if (lst == null)
            {
                lst = Csla.DataPortal.Fetch<TimeZoneNameValueList>();
                lst.CachePut(CommonServices.CPCache.CacheKeys.TimeZoneNameValueList);
            }
            return lst;
        }

        /// <summary>
        /// Each code gets its own cache entry, whose key is the shared list key with the code
        /// appended, so fetching "X" never returns or overwrites the all-zones list.
        /// </summary>
        public static TimeZoneNameValueList GetTimeZoneByCode(string timezoneCode)
        {
            TimeZoneNameValueList lst = CommonServices.CPCache.MemCache<TimeZoneNameValueList>.CacheGet(CommonServices.CPCache.CacheKeys.TimeZoneNameValueList + timezoneCode);
            if (lst == null)
            {
                // Wrapping the code in SingleCriteria makes the data portal pick the
                // DataPortal_Fetch(SingleCriteria) overload rather than the parameterless one.
                lst = Csla.DataPortal.Fetch<TimeZoneNameValueList>(new Csla.SingleCriteria<TimeZoneNameValueList, string>(timezoneCode));
                lst.CachePut(CommonServices.CPCache.CacheKeys.TimeZoneNameValueList + timezoneCode);
            }
            return lst;
        }

        /// <summary>
        /// Not cached, so every call runs the offset query again; the bool is passed straight
        /// through as the criteria that selects the bool overload.
        /// </summary>
        public static TimeZoneNameValueList GetTimeZonesWithOffsets(bool utcToLocal)
        {
            return Csla.DataPortal.Fetch<TimeZoneNameValueList>(utcToLocal);
        }

        #region " Data Access "

        /// <summary>
        /// Fills the list with the Timezone rows whose Code equals the criteria value; an unknown
        /// code leaves the list empty rather than failing.
        /// </summary>
        protected void DataPortal_Fetch(Csla.SingleCriteria<TimeZoneNameValueList, string> criteria)
        {
            // The list is unlocked and change events are muted while rows are added, then both are
            // restored at the end; without the unlock, Add would be rejected on a read-only list.
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder strText = new StringBuilder();

            strText.Append("SELECT      * ");
            strText.Append("FROM        Timezone WITH (NOLOCK) ");
            strText.Append("WHERE       Code = @Code ");
            using (DbCommand obj = CPUtilities.GetSqlStringCommand(db, strText.ToString()))
            {
                // The code travels as a parameter rather than being concatenated into the SQL
                // text.
                db.AddInParameter(obj, "@Code", System.Data.DbType.String, criteria.Value);
                using (CommonServices.BO.Data.CPSafeDataReader dr = new CommonServices.BO.Data.CPSafeDataReader(db.ExecuteReader(obj)))
                {
                    while (dr.Read())
                    {
                        // The key and TimeZoneResult.Code are both the raw column value, so
                        // lookups by key are as case-sensitive as the stored codes.
                        this.Add(new NameValuePair(
                           dr.GetString("Code"),
                           new TimeZoneResult(
                              dr.GetString("Code"), 
                              dr.GetDecimal("UTCOffset"),
                              dr.GetByte("ObserveDS"), 
                              dr.GetByte("DSActive"), 
                              dr.GetString("DSStart"), 
                              dr.GetString("DSEnd"), 
                              dr.GetString("ExchDescription")
                           )
                        ));
                    }
                }
            }
            // Re-locking before re-enabling events means listeners only ever see the finished,
            // read-only list.
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Loads every Timezone row, mapping columns to the seven-argument TimeZoneResult
        /// constructor in the same way as the by-code fetch.
        /// </summary>
        protected void DataPortal_Fetch()
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder strText = new StringBuilder();

            strText.Append(" SELECT\t* ");
            strText.Append(" FROM\tTimezone WITH (NOLOCK) ");
            // The list order follows ExchDescription, not Code, so callers binding it to a picker
            // get zones sorted by their description.
            strText.Append(" ORDER by ExchDescription ");
            using (DbCommand obj = CPUtilities.GetSqlStringCommand(db, strText.ToString()))
            {
                using (CommonServices.BO.Data.CPSafeDataReader dr = new CommonServices.BO.Data.CPSafeDataReader(db.ExecuteReader(obj)))
                {
                    while (dr.Read())
                    {
                        this.Add(new NameValuePair(
                           dr.GetString("Code"),
                           new TimeZoneResult(
                              dr.GetString("Code"), 
                              dr.GetDecimal("UTCOffset"),
                              dr.GetByte("ObserveDS"), 
                              dr.GetByte("DSActive"), 
                              dr.GetString("DSStart"), 
                              dr.GetString("DSEnd"), 
                              dr.GetString("ExchDescription")
                           )
                        ));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Loads dated offset periods for every zone, one row per period, within a date window set
        /// by ServerSettings; the flag chooses which table function supplies the periods.
        /// </summary>
        protected void DataPortal_Fetch(bool utcToLocal)
        {
            RaiseListChangedEvents = false;
            IsReadOnly = false;
            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder strText = new StringBuilder(500);

            // The DATE type holds only today's date, with no time part, so the window bounds below
            // are whole days.
            strText.Append(" DECLARE  @CurrentDate DATE =dbo.F_DROPTIME(GETDATE()) ");
            if (utcToLocal)
            {
                // When utcToLocal is true, the UTC start and end columns are renamed StartTime and
                // EndTime, and IsPhantomHour is forced to false, so both branches return the same
                // column set for the reader loop.
                strText.Append(" SELECT tz.ExchDescription, LOWER(tz.Code) Code, tt.UTCStartTime StartTime, tt.UTCEndTime EndTime, tt.Offset, CAST (0 AS BIT) IsPhantomHour FROM Timezone  tz WITH (NOLOCK) ");
                // The window runs from DemandPastYears before today to DemandFutureYears after it;
                // for example, settings of 2 and 3 give a five-year span.
                strText.Append(" CROSS APPlY (SELECT DATEADD(yy,-DemandPastYears,@CurrentDate) StartDate, DATEADD(yy,DemandFutureYears,@CurrentDate) EndDate ");
                strText.Append(" FROM ServerSettings  WITH (NOLOCK))ss ");
                strText.Append(" CROSS APPLY dbo.FT_UtcToLocalOffsets ( tz.Code, ss.StartDate, ss.EndDate) tt ");
                strText.Append(" ORDER by tz.ExchDescription, tt.UTCStartTime ");
            }
            else
            {
                // When utcToLocal is false, local-time boundaries and the function's own
                // IsPhantomHour flag are returned, and rows are ordered by local start time
                // instead.
                strText.Append(" SELECT tz.ExchDescription, LOWER(tz.Code) Code, tt.StartTime, tt.EndTime, tt.Offset, tt.IsPhantomHour FROM Timezone  tz WITH (NOLOCK) ");
                strText.Append(" CROSS APPlY (SELECT DATEADD(yy,-DemandPastYears,@CurrentDate) StartDate, DATEADD(yy,DemandFutureYears,@CurrentDate) EndDate ");
                strText.Append(" FROM ServerSettings  WITH (NOLOCK))ss ");
                strText.Append(" CROSS APPLY dbo.FT_LocalToUtcOffsets ( tz.Code, ss.StartDate, ss.EndDate) tt ");
                strText.Append(" ORDER by tz.ExchDescription, tt.StartTime ");
            }

            using (DbCommand obj = CPUtilities.GetSqlStringCommand(db, strText.ToString()))
            {
                using (CommonServices.BO.Data.CPSafeDataReader dr = new CommonServices.BO.Data.CPSafeDataReader(db.ExecuteReader(obj)))
                {
                    while (dr.Read())
                    {
                        // Keys here are lowercased codes, unlike the other fetches. A zone with
                        // several periods in the window adds several pairs with the same key, in
                        // start-time order, so callers must scan the pairs and not look up by key
                        // alone.
                        Add(new NameValuePair(dr.GetString("Code"), new TimeZoneResult(dr.GetString("Code"),
                            dr.GetDecimal("Offset"), dr.GetDateTime("StartTime"), dr.GetDateTime("EndTime"), dr.GetBoolean("IsPhantomHour"), dr.GetString("ExchDescription"))));
                    }
                }
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        #endregion " Data Access "


        /// <summary>
        /// Holds the result of whichever fetch built the entry; each constructor sets only its own
        /// subset of properties, and the rest keep their defaults of null, 0, false or
        /// DateTime.MinValue.
        /// </summary>
        [Serializable]
        public class TimeZoneResult
        {
            #region " Properties "
            public string Code { get; set; }
            public decimal UTCOffset { get; set; }
            public Byte ObserveDS { get; set; }
            public Byte DSActive { get; set; }
            public string DSStart { get; set; }
            public string DSEnd { get; set; }
            public string ExchDescription { get; set; }
            public DateTime StartTime { get; set; }
            public DateTime EndTime { get; set; }
            public bool IsPhantomHour { get; set; }
            #endregion " Properties "

            #region " Constructors "

            /// <summary>
            /// Used for plain Timezone rows; StartTime, EndTime and IsPhantomHour stay at their
            /// defaults.
            /// </summary>
            public TimeZoneResult(string code, decimal utcOffset, Byte observeDS, Byte dsActive, string dsStart, string dsEnd, string exchDescription)
            {
                Code = code;
                UTCOffset = utcOffset;
                ObserveDS = observeDS;
                DSActive = dsActive;
                DSStart = dsStart;
                DSEnd = dsEnd;
                ExchDescription = exchDescription;
            }

            /// <summary>
            /// Used for one offset period; the period's offset goes into UTCOffset, while the
            /// daylight-saving byte and string fields stay at their defaults.
            /// </summary>
            public TimeZoneResult(string code, decimal offset, DateTime startTime, DateTime endTime, bool isPhantomHour, string exchDescription)
            {
                Code = code;
                UTCOffset = offset;
                StartTime = startTime;
                EndTime = endTime;
                IsPhantomHour = isPhantomHour;
                ExchDescription = exchDescription;
            }

            #endregion " Constructors "
        }
    }
}
