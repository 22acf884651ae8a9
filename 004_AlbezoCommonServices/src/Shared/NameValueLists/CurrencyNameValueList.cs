/*
 * Supplies currency code and description lists through the CSLA data portal, choosing the fetch
 * overload by criteria type. The three lists are all active currencies, the currencies with an
 * active billing office rate for a billing role by a date, and the currencies whose description
 * matches a LIKE pattern under a row cap. Each fetch unlocks the read-only list with events off,
 * adds one code-to-description pair per row, then relocks it. Only the full list is cached, in the
 * long-term region, and later calls filter that cached list. The two nested criteria classes carry
 * their arguments as CSLA managed properties.
 */
using System;
using System.Data;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using System.Text;
using Albezo.CommonServices.CPCache;
using Albezo.CommonServices.Extensions;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    [Serializable()]
    public class CurrencyNameValueList : CPNameValueListBase<string, string>
    {

        public CurrencyNameValueList()
        {
        }

        #region " Factory Methods "


        /// <summary>
        /// The database is hit only on a cache miss. Every call then passes the cached full list to
        /// Filter with pattern and count, which default to null and 0.
        /// </summary>
        public static CurrencyNameValueList GetCurrencies(string pattern = null, int count = 0)
        {

            CurrencyNameValueList list = MemCache<CurrencyNameValueList>.CacheGet(CPCache.CacheKeys.CurrencyNameValueList, CacheRegion.LongTerm);

            if (list == null)
            {
                list = DataPortal.Fetch<CurrencyNameValueList>();
                // The cache key is fixed, so one entry serves every caller of this overload.
                list.CachePut(CPCache.CacheKeys.CurrencyNameValueList, CacheRegion.LongTerm);
            }

            return CPNameValueListBase<string, string>.Filter<CurrencyNameValueList>(list, pattern, count);
        }

        public static CurrencyNameValueList GetCurrencies(Guid BillingRoleId, SmartDate effectiveDate)
        {
            // Routed to the overload taking CriteriaGetOppServiceCurrencies; these results are not
            // cached.
            return DataPortal.Fetch<CurrencyNameValueList>(new CriteriaGetOppServiceCurrencies(BillingRoleId, effectiveDate));
        }

        public static CurrencyNameValueList GetCurrenciesByInputLetter(string searchString, int maxRecords)
        {
            // Routed to the LIKE search overload. searchString is used as the pattern as given, so
            // it must carry its own wildcards.
            return DataPortal.Fetch<CurrencyNameValueList>(new CriteriaGetCurrenciesByInputLetter(searchString, maxRecords));
        }

        #endregion

        #region " Data Access "

        /// <summary>
        /// The comma join with Version, plus the CD.Language filter, keeps only descriptions in the
        /// Version table's language.
        /// </summary>
        protected void DataPortal_Fetch()
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();
            System.Text.StringBuilder sql = new System.Text.StringBuilder();
            sql.Append(@"
            SELECT   CD.Code, CD.Description 
            FROM     Version V WITH (NOLOCK), Currency C WITH (NOLOCK) 
            INNER JOIN CurrencyDescription CD  WITH (NOLOCK) ON C.Code = CD.Code 
            WHERE C.Deleted = 0 AND CD.Language = V.dbLanguage 
            ORDER BY CD.Description ");

            using (System.Data.Common.DbCommand command = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    while (dr.Read())
                    {
                        this.Add(new NameValuePair(dr.GetString("Code"), dr.GetString("Description")));
                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        protected void DataPortal_Fetch(CriteriaGetOppServiceCurrencies criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();
            System.Text.StringBuilder sql = new System.Text.StringBuilder();
            sql.Append(@"
            SELECT CD.Code, CD.Description FROM Currency C WITH (NOLOCK)
            INNER JOIN CurrencyDescription CD WITH (NOLOCK) ON C.Code = CD.Code AND C.Deleted = 0x0 
            AND EXISTS(SELECT 1 FROM BillingOfficeRate B WITH (NOLOCK) WHERE B.BillingCurrency = CD.Code 
            AND B.BillingRoleId = @BillingRole AND B.Active = 0x1 AND B.Deleted=0x0 AND B.EffectiveDate <= @EffectiveDate) 
            INNER JOIN Version V WITH (NOLOCK) ON CD.Language = V.dbLanguage ORDER BY CD.Description");

            using (System.Data.Common.DbCommand command = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(command, "@BillingRole", DbType.Guid, criteria.BillingRoleId);
                db.AddInParameter(command, "@EffectiveDate", DbType.DateTime, criteria.EffectiveDate);

                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    while (dr.Read())
                    {
                        this.Add(new NameValuePair(dr.GetString("Code"), dr.GetString("Description")));
                    }
                }
            }
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }



        protected void DataPortal_Fetch(CriteriaGetCurrenciesByInputLetter  criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();
            System.Text.StringBuilder sql = new System.Text.StringBuilder();
            // TOP (@MaxRecords + 1) returns up to one row more than requested. For example,
            // MaxRecords 10 yields at most 11 pairs, so the list can exceed maxRecords by one.
            sql.Append("SELECT   TOP ( @MaxRecords + 1 ) CD.Code, ");
            sql.Append("         CD.Description ");
            sql.Append("FROM     Version V WITH (NOLOCK), Currency C WITH (NOLOCK) ");
            sql.Append("INNER JOIN CurrencyDescription CD  WITH (NOLOCK) ON C.Code = CD.Code ");
            sql.Append("WHERE C.Deleted = 0 AND CD.Language = V.dbLanguage ");
            // The pattern is used verbatim with '|' as the escape character. 'Eu%' matches
            // descriptions starting with Eu, while 'Eu|%' matches the literal text Eu%.
            sql.Append("      AND CD.Description LIKE @SearchString ESCAPE '|' ");
            sql.Append("ORDER BY CD.Description ");

            using (System.Data.Common.DbCommand command = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(command, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
                db.AddInParameter(command, "@SearchString", DbType.String, criteria.SearchString);

                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    while (dr.Read())
                    {
                        this.Add(new NameValuePair(dr.GetString ("Code"), dr.GetString("Description")));
                    }
                }
            }
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        #endregion

        #region " Criteria Inner Class " // This section is used to pass criteria to a process

        /// <summary>
        /// Carries the billing role and effective date to the data portal. Both are CSLA managed
        /// properties, registered once per type through the static PropertyInfo fields.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetOppServiceCurrencies : CPCriteriaBase<CriteriaGetOppServiceCurrencies>
        {

            public static readonly PropertyInfo<Guid> BillingRoleIdProperty = RegisterProperty<Guid>(c => c.BillingRoleId);
            internal Guid BillingRoleId
            {
                // ReadProperty and LoadProperty read and write the managed field without
                // authorization or business-rule checks.
                get { return ReadProperty(BillingRoleIdProperty); }
                set { LoadProperty(BillingRoleIdProperty, value); }
            }

            public static readonly PropertyInfo<SmartDate> EffectiveDateProperty = RegisterProperty<SmartDate>(c => c.EffectiveDate);
            internal SmartDate EffectiveDate
            {
                get { return ReadProperty(EffectiveDateProperty); }
                set { LoadProperty(EffectiveDateProperty, value); }
            }

            internal CriteriaGetOppServiceCurrencies()
            {
            }

            internal CriteriaGetOppServiceCurrencies(Guid billintRoleId, SmartDate effectiveDate)
            {
                this.BillingRoleId = billintRoleId;
                this.EffectiveDate = effectiveDate;
            }
        }


        /// <summary>
        /// Carries the LIKE pattern and the row cap that GetCurrenciesByInputLetter passes to the
        /// search fetch.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetCurrenciesByInputLetter : CPCriteriaBase<CriteriaGetCurrenciesByInputLetter>
        {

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

            internal CriteriaGetCurrenciesByInputLetter()
            {
            }

            internal CriteriaGetCurrenciesByInputLetter(string searchString, int maxRecords)
            {
                // The values are stored unchanged; the search fetch applies the escape rules and
                // adds one to MaxRecords.
                SearchString = searchString;
                MaxRecords = maxRecords;
            }
        }
        #endregion
    }
}
