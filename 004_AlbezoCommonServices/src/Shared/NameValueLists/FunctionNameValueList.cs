/*
 * Loads function ID and name pairs from the FunctionDescription table into a read-only name-value
 * list. GetFunctions returns every non-deleted function: it reads the list from the global cache
 * and, on a miss, fetches it through the data portal and stores it. GetFunctionsByInputLetter
 * always queries the database, passing a criteria object that holds a name prefix and a row limit.
 * Each fetch method turns off change events and unlocks the list, adds one pair per row, then
 * locks the list and turns events back on.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Linq.Expressions;
using System.Text;
using System.Web.UI;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.CPCache;
using Albezo.CommonServices.Enumerations;
using Csla;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    [Serializable]
    public class FunctionNameValueList : CPNameValueListBase<Guid, string>
    {
        public static FunctionNameValueList GetFunctions()
        {
            FunctionNameValueList list = MemCache<FunctionNameValueList>.CacheGet(
                CacheKeys.FunctionNameValueList,
                CacheRegion.Global,
                false,
                CacheSerializer.Protobuf);
            if (list == null) // cache miss
            {
                // Passes a null TimeSpan and the same key, region and serializer as the read
                // above, so later calls can find this list.
                list = DataPortal.Fetch<FunctionNameValueList>();
                list.CachePut(
                    CacheKeys.FunctionNameValueList,
                    CacheRegion.Global,
                    default(TimeSpan?),
                    false,
                    false,
                    CacheSerializer.Protobuf);
            }

            return list;
        }

        public static FunctionNameValueList GetFunctionsByInputLetter(string searchString, int maxRecords)
        {
            // The result is never cached, so every call runs the prefix query.
            return DataPortal.Fetch<FunctionNameValueList>(new CriteriaGetFunctionsByInputLetter(searchString,maxRecords));
        }

        protected void DataPortal_Fetch()
        {
            // Change events are off so each added row raises no notification, and the lock is
            // lifted because Add needs a writable list.
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();
            var sb = new StringBuilder();
            sb.Append("SELECT FunctionId, Name ");
            sb.Append("FROM   FunctionDescription WITH (NOLOCK) ");
            sb.Append("WHERE  Deleted = 0 ");
            sb.Append("ORDER BY Name");

            using (var cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                using (var dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        this.Add(new NameValuePair(
                            dr.GetGuid("FunctionId"),
                            dr.GetString("Name")));
                    }
                }
            }

            // Locking again after loading means callers get a list they cannot change.
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        protected void DataPortal_Fetch(CriteriaGetFunctionsByInputLetter criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();
            var sb = new StringBuilder();
            // DISTINCT and TOP apply to the rows selected after the Deleted and prefix filters.
            sb.Append("SELECT DISTINCT top (@MaxRecords) FunctionId, Name ");
            sb.Append("FROM FunctionDescription WITH (NOLOCK) ");
            // The search string is used as a prefix: "Ac" matches names starting with "Ac". Any %
            // or _ in it still acts as a wildcard unless preceded by '|', the escape character.
            sb.Append("WHERE Deleted = 0 AND Name like @Name + '%' ESCAPE '|' ");
            sb.Append("ORDER BY Name");

            using (var cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                db.AddInParameter(cmd, "@Name", DbType.String, criteria.SearchString);
                // Asks for one row more than requested: with maxRecords 10, up to 11 rows come
                // back, so the list can hold one entry past the given limit.
                db.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords + 1);              
                
                using (var dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        this.Add(new NameValuePair(
                            dr.GetGuid("FunctionId"),
                            dr.GetString("Name")));
                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        [Serializable]
        protected internal class CriteriaGetFunctionsByInputLetter : CPCriteriaBase<CriteriaGetFunctionsByInputLetter>
        {
            /// <summary>
            /// The registered PropertyInfo holds the value; ReadProperty and LoadProperty read and
            /// write it without CSLA authorization checks.
            /// </summary>
            internal static PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);

            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            internal static PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);

            internal int MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }

            internal CriteriaGetFunctionsByInputLetter() { }

            /// <summary>
            /// Stores both values through the managed properties so they travel with the criteria
            /// through the data portal.
            /// </summary>
            internal CriteriaGetFunctionsByInputLetter(
                string strSearchString,int intMaxRecords)
            {
                SearchString = strSearchString;
                MaxRecords = intMaxRecords;
            }
        }
    }
}
