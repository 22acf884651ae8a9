/*
 * Loads country code and description pairs into a read-only name-value list through the CSLA data
 * portal, in three forms chosen by criteria type. The first is the full active list, cached per
 * language and company profile. The second holds the rows whose Code or TwoDigitCode equals one
 * given string. The third is an administrative list with audit names, dates, and enabled and
 * deletable flags. Each fetch turns off list-changed events and unlocks the list, then adds one
 * NameValuePair per row, keyed by Code with a Result as value. It then relocks the list and turns
 * events back on.
 */
using System;
using System.Collections.Generic;
using System.Data;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using System.Text;
using Albezo.CommonServices;
using Albezo.CommonServices.CPCache;
using Albezo.CommonServices.Extensions;


namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Keys are country codes and values are Result objects, so each entry carries more than a
    /// description.
    /// </summary>
    [Serializable()]
    public class CountryNameValueList : CPNameValueListBase<string, CountryNameValueList.Result>
    {

        #region " Factory Methods "
        /// <summary>
        /// No criteria means the data portal routes this to the parameterless DataPortal_Fetch,
        /// which serves the cached full list.
        /// </summary>
        public static CountryNameValueList GetCountries()
        {
            return DataPortal.Fetch<CountryNameValueList>();
        }

        /// <summary>
        /// The string criteria routes to the overload that matches countryCode against both Code
        /// and TwoDigitCode, so the result can hold zero, one or more entries.
        /// </summary>
        public static CountryNameValueList GetCountry(string countryCode)
        {
            return DataPortal.Fetch<CountryNameValueList>(new SingleCriteria<CountryNameValueList, string>(countryCode));
        }

        /// <summary>
        /// A bool criteria routes to the overload that fills every Result field and includes
        /// deleted countries.
        /// </summary>
        public static CountryNameValueList GetCountryForSM(bool a)
        {
            return DataPortal.Fetch<CountryNameValueList>(new SingleCriteria<CountryNameValueList, bool>( a ));
        }
        #endregion

        #region " Data Access "

        /// <summary>
        /// Serves all non-deleted countries sorted by description. The Result fields other than
        /// Code and Description get fixed defaults: Enabled and Deletable are false, names are
        /// empty and dates are DateTime.MinValue.
        /// </summary>
        protected void DataPortal_Fetch()
        {
            // Events stay off while rows load. IsReadOnly is lifted because the base list rejects
            // changes while read-only, and both settings are restored at the end.
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            // The key joins the country key with the context's Language and CompanyProfile values,
            // so each language and profile pair reads and writes its own cache entry.
            string CacheKey = Albezo.CommonServices.CPCache.CacheKeys.Country + ApplicationContext.GlobalContext["Language"] + ApplicationContext.GlobalContext["CompanyProfile"];

            // On a cache hit the database is not touched, and the cached pairs are added straight
            // to this list below.
            var list = MemCache<List<NameValuePair>>.CacheGet(CacheKey, CacheRegion.ShortTerm);
            if (list == null)
            {

                list = new List<NameValuePair>();

                var db = CPUtilities.CreateDatabase();
                System.Text.StringBuilder sql = new System.Text.StringBuilder(200);
                sql.Append(" SELECT	c.Code ");
                sql.Append(" 		, c.[Description] ");
                sql.Append(" FROM	Country c WITH (NOLOCK) ");
                // The join to Version restricts countries to the language stored in the Version
                // table.
                sql.Append(" 		INNER JOIN [Version] v (NOLOCK) ON  C.[Language] = V.dbLanguage ");
                sql.Append(" WHERE	c.Deleted = 0x0 ");
                sql.Append(" ORDER BY c.[Description] ");

                using (System.Data.Common.DbCommand command = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                {
                    using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(command)))
                    {
                        while (dr.Read())
                        {
                            list.Add(new NameValuePair(dr.GetString("Code"), new Result(dr.GetString("Code"), dr.GetString("Description"), false, string.Empty, new SmartDate(DateTime.MinValue), string.Empty, new SmartDate(DateTime.MinValue), false, string.Empty)));
                        }
                    }
                }


                // Only a freshly read list is stored, in the short-term region, under the same key
                // used for the lookup above.
                list.CachePut(CacheKey, CacheRegion.ShortTerm);
            }

            // Both paths meet here: the pairs come either from the cache or from the query just
            // run.
            this.AddRange(list);
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Looks up one code against both the full Code and the TwoDigitCode. UNION merges the two
        /// halves and drops duplicate rows, so a country matching on both columns appears once. No
        /// ORDER BY is applied and nothing is cached.
        /// </summary>
        protected void DataPortal_Fetch(SingleCriteria<CountryNameValueList, string> criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();
            System.Text.StringBuilder sql = new System.Text.StringBuilder(400);
            sql.Append(" SELECT	c.Code ");
            sql.Append(" 		, c.[Description] ");
            sql.Append(" FROM	Country c WITH (NOLOCK) ");
            sql.Append(" 		INNER JOIN [Version] v (NOLOCK) ON  C.[Language] = V.dbLanguage ");
            sql.Append(" WHERE	c.Deleted = 0x0 ");
            sql.Append(" 		AND c.Code = @Code ");
            sql.Append(" UNION ");
            sql.Append(" SELECT	c.Code ");
            sql.Append(" 		, c.[Description] ");
            sql.Append(" FROM	Country c WITH (NOLOCK) ");
            sql.Append(" 		INNER JOIN [Version] v (NOLOCK) ON  C.[Language] = V.dbLanguage ");
            sql.Append(" WHERE	c.Deleted = 0x0 ");
            sql.Append(" 		AND c.TwoDigitCode = @Code ");

            using (System.Data.Common.DbCommand command = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                // The single @Code parameter feeds both halves of the UNION.
                db.AddInParameter(command, "@Code", DbType.String, criteria.Value);

                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    while (dr.Read()) {
                        this.Add(new NameValuePair(dr.GetString("Code"), new Result(dr.GetString("Code"), dr.GetString("Description"), false, string.Empty, new SmartDate(DateTime.MinValue), string.Empty, new SmartDate(DateTime.MinValue), false, string.Empty)));
                    }
                }
            }



            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Builds the full administrative list with deleted countries included. Rows are ordered
        /// with non-deleted countries first, because Deleted 0 sorts before 1, and then by
        /// description.
        /// </summary>
        protected void DataPortal_Fetch(SingleCriteria<CountryNameValueList, Boolean> criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();
            System.Text.StringBuilder sql = new System.Text.StringBuilder(3224);
            sql.Append(" SELECT	C.Deleted ");
            sql.Append(" 		, C.[Description] ");
            sql.Append(" 		, C.Code ");
            // When no Resources row matches UpdatedBy, the name falls back to a localized lookup
            // string chosen by @Language and @ITDFlag. CreatedBy below works the same way through
            // rc.
            sql.Append(" 		, ISNULL( ru.FullName, dbo.F_GetStringLookUp( @Language, 41648, @ITDFlag ) )  'UpdatedBy'");
            sql.Append("		, c.UpdatedOn ");
            sql.Append(" 		, ISNULL( rc.FullName, dbo.F_GetStringLookUp( @Language, 41648, @ITDFlag ) )  'CreatedBy' ");
            sql.Append("		, c.CreatedOn ");
            // Deletable is true when derived table a found no reference to the country, or when
            // the country is already deleted. Otherwise it is false.
            sql.Append(" 		, CASE ");
            sql.Append(" 		       WHEN a.Ref IS NULL THEN CAST(1 AS BIT) ");
            sql.Append(" 		       WHEN C.Deleted = 0x1 THEN CAST(1 AS BIT) ");
            sql.Append(" 		       ELSE CAST(0 AS BIT) ");
            sql.Append(" 		   END 'Deletable' ");
            sql.Append(" 		, c.TwoDigitCode ");
            sql.Append(" FROM	Country C  WITH (NOLOCK) ");
            sql.Append(" 		INNER JOIN [Version] V WITH (NOLOCK) ON C.[Language] = V.dbLanguage ");
            // Derived table a collects each country code reached through a non-deleted province.
            // The province must be used by a non-deleted customer's three business addresses, a
            // contact's home, other or business address, a licensed non-deleted resource's
            // address, or a non-deleted work location. UNION keeps each code once, so the left
            // join cannot duplicate country rows.
            sql.Append(" 		LEFT OUTER JOIN (");
            sql.Append("				SELECT	DISTINCT p.CountryCode 'ref'");
            sql.Append("				FROM	Customer c WITH (NOLOCK) ");
            sql.Append("						INNER JOIN Province p WITH (NOLOCK) ON c.Business1Province = p.ProvinceId");
            sql.Append("				WHERE	c.Deleted = 0x0 ");
            sql.Append("						AND p.Deleted = 0x0 ");
            sql.Append("						AND Business1Province <> '00000000-0000-0000-0000-000000000000' ");
            sql.Append("				UNION ");
            sql.Append("				SELECT	DISTINCT p.CountryCode 'ref'");
            sql.Append("				FROM	Customer c WITH (NOLOCK) ");
            sql.Append("						INNER JOIN Province p WITH (NOLOCK) ON c.Business2Province = p.ProvinceId");
            sql.Append("				WHERE	c.Deleted = 0x0 ");
            sql.Append("						AND p.Deleted = 0x0 ");
            sql.Append("						AND Business2Province <> '00000000-0000-0000-0000-000000000000' ");
            sql.Append("				UNION ");
            sql.Append("				SELECT	DISTINCT p.CountryCode 'ref'");
            sql.Append("				FROM	Customer c WITH (NOLOCK) ");
            sql.Append("						INNER JOIN Province p WITH (NOLOCK) ON c.Business3Province = p.ProvinceId");
            sql.Append("				WHERE	c.Deleted = 0x0 ");
            sql.Append("						AND p.Deleted = 0x0 ");
            sql.Append("						AND Business3Province <> '00000000-0000-0000-0000-000000000000' ");
            sql.Append("				UNION ");
            sql.Append("				SELECT	DISTINCT p.CountryCode 'ref'");
            sql.Append("				FROM	Contact c WITH (NOLOCK)");
            sql.Append("						INNER JOIN Province p WITH (NOLOCK) ON c.HomeProvince = p.ProvinceId");
            sql.Append("				WHERE	c.Deleted = 0x0");
            sql.Append("						AND p.Deleted = 0x0 ");
            sql.Append("						AND c.HomeProvince <> '00000000-0000-0000-0000-000000000000' ");
            sql.Append("				UNION");
            sql.Append("				SELECT	DISTINCT p.CountryCode 'ref' ");
            sql.Append("				FROM	Contact c WITH (NOLOCK) ");
            sql.Append("						INNER JOIN Province p WITH (NOLOCK) ON c.OtherProvince = p.ProvinceId ");
            sql.Append("				WHERE	c.Deleted = 0x0 ");
            sql.Append("						AND p.Deleted = 0x0 ");
            sql.Append("						AND c.OtherProvince <> '00000000-0000-0000-0000-000000000000' ");
            sql.Append("				UNION ");
            sql.Append("				SELECT	DISTINCT p.CountryCode 'ref' ");
            sql.Append("				FROM	Contact c WITH (NOLOCK) ");
            sql.Append("						INNER JOIN Province p WITH (NOLOCK) ON c.BusinessProvince = p.ProvinceId ");
            sql.Append("				WHERE	c.Deleted = 0x0 ");
            sql.Append("						AND p.Deleted = 0x0 ");
            sql.Append("						AND c.BusinessProvince <> '00000000-0000-0000-0000-000000000000' ");
            sql.Append("				UNION ");
            sql.Append("				SELECT	DISTINCT p.CountryCode 'ref' ");
            sql.Append("				FROM	ResourceAddress RA WITH (NOLOCK) ");
            sql.Append("						INNER JOIN Province p WITH (NOLOCK) ON p.Deleted = 0x0 ");
            sql.Append("							AND RA.Province =  p.ProvinceId ");
            sql.Append("						AND ra.Province <> '00000000-0000-0000-0000-000000000000' ");
            sql.Append("						INNER JOIN Resources R WITH (NOLOCK) ON RA.ResourceID = R.ResourceId AND R.Deleted = 0x0 ");
            sql.Append("							AND R.Licensed = 0x1 ");
            sql.Append("				UNION ");
            sql.Append("				SELECT	DISTINCT p.CountryCode 'ref'");
            sql.Append("				FROM	WorkLocations w WITH (NOLOCK) ");
            sql.Append("						INNER JOIN Province p WITH (NOLOCK) ON p.Deleted = 0x0 ");
            sql.Append("							AND w.WLProvince = p.ProvinceId");
            sql.Append("				WHERE	w.Deleted = 0x0 ");
            sql.Append("						AND ISNULL(w.WLProvince, '00000000-0000-0000-0000-000000000000' ) <> '00000000-0000-0000-0000-000000000000' ");
            sql.Append(" 			) a on a.Ref = C.Code ");
            sql.Append("		LEFT OUTER JOIN Resources ru  WITH (NOLOCK) ON ru.ResourceId = C.UpdatedBy ");
            sql.Append("        LEFT OUTER JOIN Resources rc  WITH (NOLOCK) ON rc.ResourceId = c.CreatedBy	");
            sql.Append(" ORDER BY C.Deleted, C.[Description] ");

            using (System.Data.Common.DbCommand command = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(command, "@Language", DbType.String, ApplicationContext.GlobalContext["Language"].ToString());
                // @ITDFlag is true only when the upper-cased CompanyProfile equals ITD; for
                // example 'itd' gives true and 'ABC' gives false. ToString is called on both
                // context values, so both must be set.
                db.AddInParameter(command, "@ITDFlag", DbType.Boolean, ApplicationContext.GlobalContext["CompanyProfile"].ToString().ToUpper().Equals("ITD"));

                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    while (dr.Read()) {
                        // Enabled is the inverse of Deleted, so a deleted country comes back with
                        // Enabled false. The audit and Deletable columns come straight from the
                        // query.
                        this.Add(new NameValuePair(dr.GetString("Code"), new Result(dr.GetString("Code"), dr.GetString("Description"), !dr.GetBoolean("Deleted"), dr.GetString("CreatedBy"), dr.GetSmartDate("CreatedOn"), dr.GetString("UpdatedBy"), dr.GetSmartDate("UpdatedOn"), dr.GetBoolean("Deletable"), dr.GetString("TwoDigitCode"))));
                    }
                }
            }


            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

     


        #endregion


        #region " Inner Classes "
        /// <summary>
        /// Serializable so each entry can travel with the list across the data portal.
        /// </summary>
        [Serializable()]
        public class Result
        {
            
            public string Code { get; set; }
            public string Description { get; set; }
            public bool Enabled { get; set; }
            public string CreatedBy { get; set; }
            public SmartDate CreatedOn { get; set; }
            public string UpdatedBy { get; set; }
            public SmartDate UpdatedOn { get; set; }
            public bool Deletable { get; set; }
            public string TwoDigitCode { get; set; }

            /// <summary>
            /// Arguments map by position, with createdby and createdon before updatedby and
            /// updatedon; every call in this class passes them in that order.
            /// </summary>
            public Result(string code, string description, bool enabled, string createdby, SmartDate createdon, string updatedby, SmartDate updatedon, bool deletable, string twodigitcode)
            {
                Code = code;
                Description = description;
                Enabled = enabled;
                UpdatedBy = updatedby;
                UpdatedOn = updatedon;
                CreatedBy = createdby;
                CreatedOn = createdon;
                Deletable = deletable;
                TwoDigitCode = twodigitcode;
            }
        }
        #endregion
    }
}
