/*
 * Loads lists of provinces from the Province table through the CSLA DataPortal. Each static
 * factory passes a different criteria object, or none, and the DataPortal runs the
 * DataPortal_Fetch overload that accepts that type. Every fetch first turns off list-change events
 * and unlocks the list. It then adds NameValuePair entries keyed by ProvinceId with a Result as
 * the value, and finally locks the list and turns events back on. The country-only fetch keeps its
 * rows in a memory cache, and the parameterless fetch adds audit data and a computed Deletable
 * flag.
 */
using System;
using System.Data.Common;
using System.Text;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.CPCache;
using System.Collections.Generic;

namespace Albezo.CommonServices.Shared.NameValueLists
{
	/// <summary>
	/// Keys are province GUIDs and values are Result objects; only the parameterless fetch fills
	/// every Result field, while the lookup fetches fill just the id and the name.
	/// </summary>
	[Serializable]
	public class ProvinceNameValueList : Albezo.CommonServices.BO.CPNameValueListBase<System.Guid, ProvinceNameValueList.Result>
	{
		/// <summary>
		/// The query filters on both the country code and the province id, so an id from another
		/// country, or a deleted province, gives an empty list.
		/// </summary>
		public static ProvinceNameValueList GetProvince(string countryCode, Guid provinceId)
		{
			return DataPortal.Fetch<ProvinceNameValueList>(new CriteriaGetProvince(countryCode, provinceId));
		}

		/// <summary>
		/// Goes through the cached fetch, so repeated calls with the same country, language and
		/// company profile reuse the cached rows.
		/// </summary>
		public static ProvinceNameValueList GetProvinces(string countryCode)
		{
			return DataPortal.Fetch<ProvinceNameValueList>(new SingleCriteria<ProvinceNameValueList, string>(countryCode));
		}

		/// <summary>
		/// Returns non-deleted provinces of the country whose name starts with searchCriteria,
		/// ordered by name.
		/// </summary>
		public static ProvinceNameValueList GetProvinces(string countryCode, string searchCriteria)
		{
			return DataPortal.Fetch<ProvinceNameValueList>(new CriteriaGetProvinces(countryCode, searchCriteria));
		}

		/// <summary>
		/// Lists every non-deleted province of every non-deleted country with audit fields and a
		/// Deletable flag; this path does not use the cache.
		/// </summary>
		public static ProvinceNameValueList GetProvincesSM()
		{
			return DataPortal.Fetch<ProvinceNameValueList>();
		}


		/// <summary>
		/// Carries the country code and province id to the matching DataPortal_Fetch; the values
		/// are kept as registered CSLA properties instead of plain fields.
		/// </summary>
		[Serializable]
		protected internal class CriteriaGetProvince : CPCriteriaBase<ProvinceNameValueList.CriteriaGetProvince>
		{
			internal string CountryCode
			{
				get
				{
					return (ReadProperty<string>(CountryCodeProperty));
				}
				set
				{
					LoadProperty<string>(CountryCodeProperty, value);
				}
			}

			internal Guid ProvinceId
			{
				get
				{
					return (ReadProperty<Guid>(ProvinceIdProperty));
				}
				set
				{
					LoadProperty<Guid>(ProvinceIdProperty, value);
				}
			}


			internal CriteriaGetProvince(): base()
			{
			}

			internal CriteriaGetProvince(string countryCode, Guid provinceId): base()
			{
				this.CountryCode = countryCode;
				this.ProvinceId = provinceId;

			}

			/// <summary>
			/// These registrations bind each property to its backing slot, so ReadProperty and
			/// LoadProperty in the accessors above depend on them.
			/// </summary>
			public static readonly PropertyInfo<string> CountryCodeProperty = RegisterProperty<string>(c => c.CountryCode);
			public static readonly PropertyInfo<Guid> ProvinceIdProperty = RegisterProperty<Guid>(c => c.ProvinceId);
		}

		[Serializable]
		protected internal class CriteriaGetProvinces : CPCriteriaBase<ProvinceNameValueList.CriteriaGetProvinces>
		{
			internal string CountryCode
			{
				get
				{
					return (ReadProperty<string>(CountryCodeProperty));
				}
				set
				{
					LoadProperty<string>(CountryCodeProperty, value);
				}
			}

			/// <summary>
			/// Used as a name prefix in a LIKE pattern where '|' is the escape character.
			/// </summary>
			internal string searchCriteria
			{
				get
				{
					return (ReadProperty<string>(searchCriteriaProperty));
				}
				set
				{
					LoadProperty<string>(searchCriteriaProperty, value);
				}
			}

			internal CriteriaGetProvinces(): base()
			{
			}

			internal CriteriaGetProvinces(string countryCode, string searchCriteria): base()
			{
				this.CountryCode = countryCode;
				this.searchCriteria = searchCriteria;

			}

			public static readonly PropertyInfo<string> CountryCodeProperty = RegisterProperty<string>(c => c.CountryCode);
			public static readonly PropertyInfo<string> searchCriteriaProperty = RegisterProperty<string>(c => c.searchCriteria);
		}

		/// <summary>
		/// Result is a class of this list. A item is a row of result recordset of a stored procedure.
		/// </summary>
		[Serializable]
		public class Result
		{
			public System.Guid ProvinceID{get; set;} 
			public string ProvinceName{get; set;} 
			/// <summary>
			/// Holds the country code and name pair from GetCodeField in the parameterless fetch,
			/// and empty strings in the other fetches.
			/// </summary>
			public IdentityField<string> CountryName{get; set;} 

			public string ProvinceAbbr { get; set; }
			public string UpdatedBy{get; set;} 
			public Csla.SmartDate UpdatedOn{get; set;} 
			public string CreatedBy{get; set;} 
			public Csla.SmartDate CreatedOn{get; set;} 
			/// <summary>
			/// True when no customer, contact, licensed resource address or work location refers to
			/// the province.
			/// </summary>
			public bool Deletable{get; set;} 

			public Result(Guid provinceid, string name, IdentityField<string> countryname, string provabb,  string updatedby, SmartDate updatedon, string createdby, SmartDate createdon, bool deletable)
			{
				ProvinceID = provinceid;
				ProvinceName = name;
				CountryName = countryname;
				ProvinceAbbr = provabb;
				UpdatedBy = updatedby;
				UpdatedOn = updatedon;
				CreatedBy = createdby;
				CreatedOn = createdon;
				Deletable = deletable;
			}
		}

		protected void DataPortal_Fetch(CriteriaGetProvince criteria)
		{
			// Events are off during loading so bound controls are not notified once per row, and
			// the list is unlocked because CSLA name-value lists reject Add while read-only.
			this.RaiseListChangedEvents = false;
			this.IsReadOnly = false;
			SqlDatabase db = CPUtilities.CreateDatabase();
			StringBuilder sqlStatement = new StringBuilder();

			sqlStatement.Append("SELECT ProvinceId, Name ");
			sqlStatement.Append("FROM Province WITH (NOLOCK) ");
			sqlStatement.Append("WHERE CountryCode = @CountryCode AND ProvinceId=@ProvinceId AND Deleted = 0x0 ");


			using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, sqlStatement.ToString()))
			{
				db.AddInParameter(dbCommand, "@CountryCode", System.Data.DbType.String, criteria.CountryCode);
				db.AddInParameter(dbCommand, "@ProvinceId", System.Data.DbType.Guid, criteria.ProvinceId);


				using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
				{
					while (dr.Read())
					{
						// Only the id and name come from the row; the other Result fields get
						// empty strings, DateTime.MinValue converted to SmartDate, and false.
						this.Add(new NameValuePair(dr.GetGuid("ProvinceId"), new Result(dr.GetGuid("ProvinceId"), dr.GetString("Name"), new IdentityField<string>(string.Empty, string.Empty), string.Empty, string.Empty, DateTime.MinValue, String.Empty, DateTime.MinValue, false)));
					}
				}
			}

			// Locks the list again and turns events back on in the reverse order of the start of
			// the method.
			this.IsReadOnly = true;
			this.RaiseListChangedEvents = true;
		}

		protected void DataPortal_Fetch(CriteriaGetProvinces criteria)
		{
			this.RaiseListChangedEvents = false;
			this.IsReadOnly = false;
			SqlDatabase db = CPUtilities.CreateDatabase();
			StringBuilder sqlStatement = new StringBuilder();


			sqlStatement.Append("SELECT ProvinceId, Name ");
			sqlStatement.Append("FROM Province WITH (NOLOCK) ");
			// The search text gets '%' appended, so "On" matches "Ontario"; a '%' or '_' in the
			// text still acts as a wildcard unless the caller puts '|' before it. With SQL
			// Server's default null handling, a null search text yields a null pattern and no
			// rows.
			sqlStatement.Append("WHERE CountryCode = @CountryCode AND Deleted=0x0 AND Name LIKE @searchCriteria + '%' ESCAPE '|' ");
			sqlStatement.Append("ORDER BY Name ");

			using (DbCommand dbCommand = db.GetSqlStringCommand(sqlStatement.ToString()))
			{
				db.AddInParameter(dbCommand, "@CountryCode", System.Data.DbType.String, criteria.CountryCode);
				db.AddInParameter(dbCommand, "@searchCriteria", System.Data.DbType.String, criteria.searchCriteria);

				using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
				{
					while (dr.Read())
					{
						this.Add(new NameValuePair(dr.GetGuid("ProvinceId"), new Result(dr.GetGuid("ProvinceId"), dr.GetString("Name"), new IdentityField<string>(string.Empty, string.Empty), string.Empty, string.Empty, DateTime.MinValue, String.Empty, DateTime.MinValue, false)));
					}
				}
			}

			this.IsReadOnly = true;
			this.RaiseListChangedEvents = true;
		}
		

        /// <summary>
        /// Serves a country's provinces from the memory cache when it can, and queries and caches
        /// them when it cannot.
        /// </summary>
        protected void DataPortal_Fetch( SingleCriteria<ProvinceNameValueList, string> criteria )
		{
			this.RaiseListChangedEvents = false;
			this.IsReadOnly = false;

			// key of cahce now based on per language per country.
			var key = string.Format("{0}{1}{2}{3}", Albezo.CommonServices.CPCache.CacheKeys.Province, Csla.ApplicationContext.GlobalContext["Language"], Csla.ApplicationContext.GlobalContext["CompanyProfile"], criteria.Value);

			// The key joins the province cache key, the context's language and company profile,
			// and the country code with no separator, so each combination gets its own entry in
			// the ISO region.
			var list = CPCache.MemCache<List<NameValuePair>>.CacheGet(key, CacheRegion.ISO, false, CacheSerializer.Default);

			// if the list is not cached, query the database and cache it
			if (list == null) 
			{
				// A cache miss builds a separate List so that this same object can be stored in
				// the cache and also copied into this list.
				list = new List<NameValuePair>();

 
			SqlDatabase db = CPUtilities.CreateDatabase();
			StringBuilder sqlStatement = new StringBuilder();


			sqlStatement.Append("SELECT ProvinceId, Name ");
			sqlStatement.Append("FROM Province WITH (NOLOCK) ");
			sqlStatement.Append("WHERE CountryCode = @CountryCode AND Deleted = 0x0 ");
			sqlStatement.Append("ORDER BY Name ");

			using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, sqlStatement.ToString()))
			{
				db.AddInParameter(dbCommand, "@CountryCode", System.Data.DbType.String, criteria.Value);

				using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
				{
					while (dr.Read())
					{
						list.Add(new NameValuePair(dr.GetGuid("ProvinceId"), new Result(dr.GetGuid("ProvinceId"), dr.GetString("Name"), new IdentityField<string>(string.Empty, string.Empty), string.Empty, string.Empty, DateTime.MinValue, String.Empty, DateTime.MinValue, false)));
					}
				}

			}
				// Stores the list even when the query returned no rows, so an empty list is cached
				// as well.
				list.CachePut(key, CacheRegion.ISO);
		}

				// Runs on both a cache hit and a miss and copies the entries into this list, which
				// is still unlocked at this point.
				AddRange(list);

			this.IsReadOnly = true;
			this.RaiseListChangedEvents = true;
		}

		protected void DataPortal_Fetch()
		{
			this.RaiseListChangedEvents = false;
			this.IsReadOnly = false;

			SqlDatabase db = CPUtilities.CreateDatabase();
			// Sets the starting capacity for the long statement below so the builder needs fewer
			// internal regrowths.
			StringBuilder sqlStatement = new StringBuilder(2500);

			sqlStatement.Append(" SELECT	c.[Description] 'CountryName' ");
			sqlStatement.Append("		, c.Code 'CountryCode' ");
			sqlStatement.Append("		, P.ProvinceId ");
			sqlStatement.Append("		, P.Name ");
			sqlStatement.Append("		, P.ProvinceAbbr ");
			// When p.UpdatedBy matches no resource, the name falls back to the localized string
			// returned by F_GetStringLookUp for the current language and ITD flag.
			sqlStatement.Append("		, ISNULL(ru.FullName, dbo.F_GetStringLookUp(@Language,41648, @ITDFlag))  'UpdatedBy' ");
			sqlStatement.Append("		, p.UpdatedOn ");
			sqlStatement.Append("		, ISNULL(rc.FullName, dbo.F_GetStringLookUp(@Language,41648, @ITDFlag) ) 'CreatedBy' ");
			sqlStatement.Append("		, p.CreatedOn ");
			// The derived table a has a row only for provinces that are referenced, so a null
			// a.Ref marks the province as deletable.
			sqlStatement.Append("		, CASE WHEN a.Ref IS NULL THEN CAST(1 AS BIT) ELSE CAST(0 AS BIT) END 'Deletable' ");
			sqlStatement.Append(" FROM	Province p WITH (NOLOCK) ");
			sqlStatement.Append("		INNER JOIN Country C WITH (NOLOCK) ON c.Code = p.CountryCode");
			// UNION removes duplicates, so each referenced province appears once in a and the left
			// join cannot repeat province rows; a province used by two customers and one contact
			// still gives a single output row.
			sqlStatement.Append("		LEFT OUTER JOIN (");
			sqlStatement.Append("					    SELECT	Business1Province 'ref'");
			sqlStatement.Append("					    FROM	Customer WITH (NOLOCK) ");
			sqlStatement.Append("					    WHERE	Deleted = 0x0 ");
			sqlStatement.Append("								AND Business1Province <> '00000000-0000-0000-0000-000000000000'");
			sqlStatement.Append("					    UNION");
			sqlStatement.Append("					    SELECT	Business2Province 'ref'");
			sqlStatement.Append("					    FROM	Customer  WITH (NOLOCK) ");
			sqlStatement.Append("					    WHERE	Deleted = 0x0 			");
			sqlStatement.Append("								AND Business2Province <> '00000000-0000-0000-0000-000000000000'");
			sqlStatement.Append("					    UNION");
			sqlStatement.Append("					    SELECT	Business3Province 'ref'");
			sqlStatement.Append("					    FROM	Customer  WITH (NOLOCK) ");
			sqlStatement.Append("					    WHERE	Deleted = 0x0 					    					    ");
			sqlStatement.Append("								AND Business3Province <> '00000000-0000-0000-0000-000000000000'");
			sqlStatement.Append("					    UNION");
			sqlStatement.Append("					    SELECT	HomeProvince 'ref'");
			sqlStatement.Append("					    FROM	Contact WITH (NOLOCK)");
			sqlStatement.Append("					    WHERE	Deleted = 0x0");
			sqlStatement.Append("								AND HomeProvince <> '00000000-0000-0000-0000-000000000000' ");
			sqlStatement.Append("					    UNION");
			sqlStatement.Append("					    SELECT	OtherProvince 'ref'");
			sqlStatement.Append("					    FROM	Contact WITH (NOLOCK)");
			sqlStatement.Append("					    WHERE	Deleted = 0x0 ");
			sqlStatement.Append("								AND OtherProvince <> '00000000-0000-0000-0000-000000000000' ");
			sqlStatement.Append("						UNION");
			sqlStatement.Append("					    SELECT	BusinessProvince 'ref'");
			sqlStatement.Append("					    FROM	Contact WITH (NOLOCK)");
			sqlStatement.Append("					    WHERE	Deleted = 0x0 ");
			sqlStatement.Append("								AND BusinessProvince <> '00000000-0000-0000-0000-000000000000' ");
			sqlStatement.Append("					    UNION");
			sqlStatement.Append("					    SELECT	RA.Province 'ref'");
			sqlStatement.Append("					    FROM	ResourceAddress RA WITH (NOLOCK)");
			// Only addresses of licensed, non-deleted resources count as references.
			sqlStatement.Append("					    		INNER JOIN Resources R ON RA.ResourceID = R.ResourceId ");
			sqlStatement.Append("					    WHERE	R.Licensed = 0x1");
			sqlStatement.Append("					    		AND r.Deleted = 0x0");
			sqlStatement.Append("					    		AND ra.Province <> '00000000-0000-0000-0000-000000000000' ");
			sqlStatement.Append("					    UNION ");
			sqlStatement.Append("					    SELECT	wl.WLProvince 'ref'");
			sqlStatement.Append("					    FROM	WorkLocations wl WITH (NOLOCK) ");
			sqlStatement.Append("					    WHERE	Deleted = 0x0 ");
			sqlStatement.Append("								AND wl.WLProvince <> '00000000-0000-0000-0000-000000000000' ");
			sqlStatement.Append("					) a on a.Ref = P.ProvinceId ");
			// These are left joins, so a missing creator or updater gives null, which the ISNULL
			// fallbacks above replace.
			sqlStatement.Append("		LEFT OUTER JOIN Resources rc WITH (NOLOCK) ON rc.ResourceId = p.CreatedBy ");
			sqlStatement.Append("		LEFT OUTER JOIN Resources ru WITH (NOLOCK) ON ru.ResourceId = p.UpdatedBy ");
			// Provinces are listed only when both the province and its country are not deleted.
			sqlStatement.Append(" WHERE	p.Deleted = 0x0 ");
			sqlStatement.Append("		AND c.Deleted = 0x0 ");
			// Sorting by country name first groups each country's provinces together in name
			// order.
			sqlStatement.Append(" ORDER BY CountryName, P.Name ");


			using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, sqlStatement.ToString()))
			{
				// Both Language and CompanyProfile must be present in the CSLA global context,
				// because ToString is called on them directly.
				db.AddInParameter(dbCommand, "@Language", System.Data.DbType.String, Csla.ApplicationContext.GlobalContext["Language"].ToString()); // Language is dynamically retrieved from context.
				// The flag compares the upper-cased profile with "ITD", so "itd" and "Itd" also
				// set it to true.
				db.AddInParameter(dbCommand, "@ITDFlag", System.Data.DbType.Boolean, Csla.ApplicationContext.GlobalContext["CompanyProfile"].ToString().ToUpper().Equals("ITD"));

				using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
				{
					while (dr.Read())
					{
						// This is the only fetch that fills every Result field from the row;
						// GetCodeField pairs the country code with the country name.
						this.Add(new NameValuePair(dr.GetGuid("ProvinceId"), new Result(dr.GetGuid("ProvinceId"), dr.GetString("Name"), dr.GetCodeField("CountryCode", "CountryName"), dr.GetString("ProvinceAbbr"), dr.GetString("UpdatedBy"), dr.GetSmartDate("UpdatedOn"), dr.GetString("CreatedBy"), dr.GetSmartDate("CreatedOn"), dr.GetBoolean("Deletable"))));
					}
				}
			}

			this.IsReadOnly = true;
			this.RaiseListChangedEvents = true;
		}
	}
}
