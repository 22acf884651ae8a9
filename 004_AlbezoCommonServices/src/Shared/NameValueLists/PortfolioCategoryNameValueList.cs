/*
 * Returns the non-deleted portfolio categories as a read-only list of id and name pairs, sorted by
 * name and served from a cache when an entry is present. GetPortfolioCategories checks MemCache
 * first. Only on a miss does it have the data portal run DataPortal_Fetch, and it then stores the
 * new list under the same key, region and serializer.
 */
using System;
using System.Data.Common;
using System.Text;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.CPCache;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Name Value List for PortfolioCategory
    /// </summary>
    [Serializable]
    public class PortfolioCategoryNameValueList : CPNameValueListBase<Guid, string>
    {
        /// <summary>
        /// The get and the put share these constants, so an entry written here is read back with
        /// the same settings.
        /// </summary>
        private const CacheSerializer CacheSerializer = Albezo.CommonServices.CPCache.CacheSerializer.Xml;
        private const CacheRegion CacheRegion = Albezo.CommonServices.CPCache.CacheRegion.Static;

        /// <summary>
        /// Get the list of PortfolioCategories
        /// </summary>
        public static PortfolioCategoryNameValueList GetPortfolioCategories()
        {
            var keyName = CacheKeys.PortfolioCategoryNameValueList;
            var retval = MemCache<PortfolioCategoryNameValueList>.CacheGet(keyName, CacheRegion, false, CacheSerializer);
            // A null result counts as a cache miss; the list is then loaded from the database and
            // cached for later calls.
            if (retval == null)
            {
                retval = DataPortal.Fetch<PortfolioCategoryNameValueList>();
                retval.CachePut(keyName, CacheRegion, null, false, false, CacheSerializer);
            }
            return retval;
        }

        /// <summary>
        /// Gets the names and keys
        /// </summary>        
        protected void DataPortal_Fetch()
        {
            // Unlocks the read-only list and silences change events while rows are added; both are
            // restored at the end.
            RaiseListChangedEvents = false;
            IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();
            var sql = new StringBuilder(1024);
            sql.Append(@"SELECT PortfolioCategoryId, Name ");
            sql.Append(@"FROM   PortfolioCategory WITH (NOLOCK) ");
            // Rows flagged as deleted are left out, and ORDER BY returns the list sorted by Name.
            sql.Append(@"WHERE  Deleted = 0 ");
            sql.Append(@"ORDER BY Name");

            using (DbCommand command = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                using (var dataReader = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    while (dataReader.Read())
                    {
                        var key = dataReader.GetGuid("PortfolioCategoryId");
                        var value = dataReader.GetString("Name");
                        // The category id becomes the key and its name becomes the value.
                        Add(new NameValuePair(key, value));
                    }
                }
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
    }
}
