/*
 * Loads read-only lists of resource rate records from the ResourceRate table, each entry keyed by
 * a Guid and holding a Result object of rate figures. Each public static method wraps its
 * arguments in one of three nested criteria classes and hands them to the CSLA data portal. The
 * portal runs the DataPortal_Fetch overload whose parameter type matches that criteria. Each fetch
 * unlocks the list, builds a parameterised SQL query, turns every returned row into a
 * NameValuePair and then locks the list again. The lookup by resource and currency fills only the
 * seven core rate fields of Result and keys its entry by resource id. The two lookups by rate id
 * fill all twenty fields and key by rate id.
 */
using System;
using Albezo.CommonServices.BO;
using System.Text;
using System.Data;
using System.Data.Common;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
	/// <summary>
	/// The name value list class ResourceRatesNameValueList.
	/// </summary>
	[Serializable()]
    public class ResourceRatesNameValueList : CPNameValueListBase<Guid, ResourceRatesNameValueList.Result>
	{
        #region Static Factory Methods

		/// <summary>
		/// Makes the static call to get a new collection of objects from the database.
		/// </summary>
		/// <returns>The collection.</returns>
		public static ResourceRatesNameValueList GetList(System.Guid ResourceId, string CurrencyId, DateTime EffectiveDate)
		{
            // The CriteriaGetResourceRates type routes this call to the first DataPortal_Fetch
            // overload. That query selects TOP 1, so the list holds at most one entry: the newest
            // active rate for the resource that passes the currency and date filters. An empty
            // CurrencyId drops the currency filter entirely.
            return Csla.DataPortal.Fetch<ResourceRatesNameValueList>(new CriteriaGetResourceRates(ResourceId, CurrencyId, EffectiveDate));
		}

        /// <summary>
        /// Makes the static call to get a Resource Rate collection (rate hx and rate future records).
        /// </summary>
        /// <param name="RateId"></param>
        /// <returns></returns>
        public static ResourceRatesNameValueList GetRate(System.Guid RateId)
        {
            // Routes to the CriteriaGetRate overload, which matches on the rate id alone and does
            // not check which resource owns the rate. Entries carry every Result field, including
            // resource and updater names.
            return Csla.DataPortal.Fetch<ResourceRatesNameValueList>(new CriteriaGetRate(RateId));
        }

        /// <summary>
        /// Makes the static call to get a specific Resource Rate by Id.
        /// </summary>
        /// <param name="RateId"></param>
        /// <param name="ResourceId"></param>
        /// <returns></returns>
        public static ResourceRatesNameValueList GetRateById(System.Guid RateId, System.Guid ResourceId)
        {
            // Runs the same query as GetRate but also requires the rate to belong to ResourceId. A
            // rate id paired with another resource's id therefore yields an empty list rather than
            // that rate.
            return Csla.DataPortal.Fetch<ResourceRatesNameValueList>(new CriteriaGetRateById(RateId, ResourceId));
        }

		#endregion
		
        #region Data Access (SQL)

		/// <summary>
        /// Called when the dataportal fetches the object.
		/// </summary>
        /// <param name="criteria">The criteria.</param>
		protected void DataPortal_Fetch(CriteriaGetResourceRates criteria)
		{
            // Change notifications are silenced while rows are added one at a time. The list is
            // unlocked because a read-only name value list rejects Add. Both flags are restored in
            // reverse order at the end of the method.
            this.RaiseListChangedEvents = false;
			this.IsReadOnly = false;
            

            // The database object also supplies AddInParameter and ExecuteReader below, so the
            // command and reader are tied to this same instance.
            SqlDatabase ctx = CPUtilities.CreateDatabase();
			// The query is assembled piece by piece because two of its clauses depend on the
			// criteria.
			StringBuilder SQLBuilder = new StringBuilder();
            // TOP 1 combined with the descending EffectiveDate order at the end keeps only the
            // newest matching rate row.
            SQLBuilder.Append("SELECT TOP 1 R.Name as ResourceName, C.Description as CurrencyDescription, RR.* ");
            // The comma-separated table list is an inner join whose join conditions sit in the
            // WHERE clause on the next line. NOLOCK hints read these tables without taking shared
            // locks.
            SQLBuilder.Append(" FROM Resources R  WITH (NOLOCK), ResourceRate RR  WITH (NOLOCK), CurrencyDescription C  WITH (NOLOCK) ");
            // Rows from deleted resources and inactive rates are excluded. Because of the inner
            // join on currency code, a rate whose currency has no CurrencyDescription row is
            // dropped too.
            SQLBuilder.Append(" WHERE R.Deleted = 0 AND RR.Active = 1 AND RR.Currency = C.Code AND R.ResourceId = RR.ResourceId ");
			// The resource filter is unconditional, so @ResourceId must be added on every call.
			SQLBuilder.Append(" AND RR.ResourceId = @ResourceId ");

            // An empty CurrencyId leaves this clause out, so the newest active rate in any
            // currency wins. This test must stay in step with the one that adds @Currency, or the
            // SQL and its parameters will disagree.
            if (criteria.CurrencyId.ToString() != "")
            {
                SQLBuilder.Append(" AND RR.Currency = @Currency ");
            }
            if (criteria.EffectiveDate != null)
            {
                // Together with the descending order and TOP 1, this picks the rate in force on
                // the given date. For example, with rates effective on days 10, 20 and 30 and an
                // effective date of day 25, the day-20 row is returned. A date before every rate
                // gives an empty list.
                SQLBuilder.Append(" AND RR.EffectiveDate <= @EffectiveDate ");

            }
            // The ordering is what makes TOP 1 mean "latest"; without it, SQL Server may return
            // any single matching row.
            SQLBuilder.Append(" Order by RR.EffectiveDate DESC ");
			// The command is disposed when the block ends, after the nested reader has been
			// closed.
			using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(ctx, SQLBuilder.ToString()))
			{
				// Parameter names must match the placeholders in the SQL text exactly.
				ctx.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, criteria.ResourceId);
				// This mirrors the earlier test on CurrencyId. If the two diverged, the SQL would
				// name @Currency with no value supplied and fail, or it would carry an unused
				// parameter.
				if (criteria.CurrencyId != "")
				{
					ctx.AddInParameter(dbCommand, "@Currency", DbType.String, criteria.CurrencyId);
				}
				// This mirrors the test that appended the EffectiveDate clause, for the same
				// reason as the currency pair.
				if (criteria.EffectiveDate != null)
				{
					ctx.AddInParameter(dbCommand, "@EffectiveDate", DbType.DateTime, criteria.EffectiveDate);
				}
				
				// Disposing the wrapper at the end of the block releases the underlying reader.
				using (CPSafeDataReader dataReader = new CPSafeDataReader(ctx.ExecuteReader(dbCommand)))
				{
                    // The loop runs at most once here because of TOP 1.
                    while (dataReader.Read())
					{
						// The key is the resource id, not the rate id as in the other overloads.
						// The seven-argument Result constructor is used, so OvertimeBillRate,
						// Active, UpdatedOn, UpdatedBy, comments, Rate1 to Rate3 and the name
						// fields keep their default values. OvertimeCostRate is the seventh
						// argument, matching that constructor's parameter order.
						this.Add(new NameValuePair(dataReader.GetGuid("ResourceId"),
                                                   new Result(dataReader.GetString("Currency"),
                                                           dataReader.GetDecimal("HourlyBillRate"),
                                                           dataReader.GetDecimal("DailyBillRate"),
                                                           dataReader.GetDecimal("HourlyCostRate"),
                                                           dataReader.GetDecimal("DailyCostRate"),
                                                           dataReader.GetDateTime("EffectiveDate"),
                                                           dataReader.GetDecimal("OvertimeCostRate"))));

					}
				}
			}
            
			// Relocking before events are turned back on means callers only ever receive a
			// read-only list.
			this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
		}

        /// <summary>
        /// Returns the row for one rate id with its full detail, keyed by ResourceRateId, together
        /// with the owning resource's names and the names of the resource that last updated it.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetRate criteria)
        {
            // Same unlock and silence pattern as the first overload, restored at the end of the
            // method.
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            SqlDatabase ctx = CPUtilities.CreateDatabase();

            StringBuilder SQLBuilder = new StringBuilder();
            // The two joins to Resources both have Name and AlternateName columns. Aliasing them
            // keeps the column names distinct for the by-name reads in the row mapping.
            SQLBuilder.Append("SELECT RR.* ");
            SQLBuilder.Append("       ,R.Name AS ResourceName, R.AlternateName AS ResourceAlternateName ");
            SQLBuilder.Append("       ,UpdatedBy.Name AS UpdatedByName, UpdatedBy.AlternateName AS UpdatedByAlternateName ");
            SQLBuilder.Append(" FROM Resources R  WITH (NOLOCK) ");
            // The inner join drops a rate whose resource row is missing. The WHERE clause also
            // drops it when that resource is marked deleted.
            SQLBuilder.Append(" INNER JOIN ResourceRate RR  WITH (NOLOCK) ON R.ResourceId = RR.ResourceId ");
            // The left outer join keeps the rate row even when UpdatedBy matches no resource. In
            // that case UpdatedByName and UpdatedByAlternateName come back as NULL columns.
            SQLBuilder.Append(" LEFT OUTER JOIN Resources UpdatedBy  WITH (NOLOCK)  ON UpdatedBy.ResourceId = RR.UpdatedBy ");
            SQLBuilder.Append(" WHERE R.Deleted = 0  AND RR.ResourceRateId = @RateId ");
            // The ordering only matters when more than one row shares the rate id.
            SQLBuilder.Append(" Order by RR.EffectiveDate DESC ");
            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(ctx, SQLBuilder.ToString()))
            {
                // The rate id is the only parameter; the resource is not constrained here.
                ctx.AddInParameter(dbCommand, "@RateId", DbType.Guid, criteria.RateId);

                using (CPSafeDataReader dataReader = new CPSafeDataReader(ctx.ExecuteReader(dbCommand)))
                {
                    while (dataReader.Read())
                    {
                        // The key is ResourceRateId. The Comments column feeds the CommentsHistory
                        // property. Arguments are positional against the twenty-parameter
                        // constructor, so their order must match it exactly.
                        this.Add(new NameValuePair(dataReader.GetGuid("ResourceRateId"),
                                                    new Result(dataReader.GetString("Currency"),
                                                               dataReader.GetDecimal("HourlyBillRate"),
                                                               dataReader.GetDecimal("DailyBillRate"),
                                                               dataReader.GetDecimal("HourlyCostRate"),
                                                               dataReader.GetDecimal("DailyCostRate"),
                                                               dataReader.GetDateTime("EffectiveDate"),
                                                               dataReader.GetDecimal("OvertimeCostRate"),
                                                               dataReader.GetDecimal("OvertimeBillRate"),
                                                               dataReader.GetBoolean("Active"),
                                                               dataReader.GetDateTime("UpdatedOn"),
                                                               dataReader.GetGuid("UpdatedBy"),
                                                               dataReader.GetString("Comments"),
                                                               dataReader.GetDecimal("Rate1"),
                                                               dataReader.GetDecimal("Rate2"),
                                                               dataReader.GetDecimal("Rate3"),
                                                               dataReader.GetGuid("ResourceId"),
                                                               dataReader.GetString("ResourceName"),
                                                               dataReader.GetString("ResourceAlternateName"),
                                                               dataReader.GetString("UpdatedByName"),
                                                               dataReader.GetString("UpdatedByAlternateName"))));

                    }
                }
            }

            // Restores the read-only state and notifications set off at the start.
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Identical to the CriteriaGetRate overload except that the WHERE clause also ties the
        /// rate to the given resource.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetRateById criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            SqlDatabase ctx = CPUtilities.CreateDatabase();

            StringBuilder SQLBuilder = new StringBuilder();
            SQLBuilder.Append("SELECT RR.* ");
            SQLBuilder.Append("       ,R.Name AS ResourceName, R.AlternateName AS ResourceAlternateName ");
            SQLBuilder.Append("       ,UpdatedBy.Name AS UpdatedByName, UpdatedBy.AlternateName AS UpdatedByAlternateName ");
            SQLBuilder.Append(" FROM Resources R  WITH (NOLOCK) ");
            SQLBuilder.Append(" INNER JOIN ResourceRate RR  WITH (NOLOCK) ON R.ResourceId = RR.ResourceId ");
            SQLBuilder.Append(" LEFT OUTER JOIN Resources UpdatedBy  WITH (NOLOCK)  ON UpdatedBy.ResourceId = RR.UpdatedBy ");
            // The extra ResourceId test means a rate id from a different resource produces no
            // rows.
            SQLBuilder.Append(" WHERE R.Deleted = 0  AND RR.ResourceRateId = @RateId AND R.ResourceId = @ResourceId ");
            SQLBuilder.Append(" Order by RR.EffectiveDate DESC ");
            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(ctx, SQLBuilder.ToString()))
            {
                ctx.AddInParameter(dbCommand, "@RateId", DbType.Guid, criteria.RateId);
                // Both parameters are required because both placeholders are always present in
                // this query.
                ctx.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, criteria.ResourceId);

                using (CPSafeDataReader dataReader = new CPSafeDataReader(ctx.ExecuteReader(dbCommand)))
                {
                    while (dataReader.Read())
                    {
                        // Row mapping is the same as the CriteriaGetRate overload: keyed by rate
                        // id, with Comments mapped to CommentsHistory.
                        this.Add(new NameValuePair(dataReader.GetGuid("ResourceRateId"),
                                                    new Result(dataReader.GetString("Currency"),
                                                               dataReader.GetDecimal("HourlyBillRate"),
                                                               dataReader.GetDecimal("DailyBillRate"),
                                                               dataReader.GetDecimal("HourlyCostRate"),
                                                               dataReader.GetDecimal("DailyCostRate"),
                                                               dataReader.GetDateTime("EffectiveDate"),
                                                               dataReader.GetDecimal("OvertimeCostRate"),
                                                               dataReader.GetDecimal("OvertimeBillRate"),
                                                               dataReader.GetBoolean("Active"),
                                                               dataReader.GetDateTime("UpdatedOn"),
                                                               dataReader.GetGuid("UpdatedBy"),
                                                               dataReader.GetString("Comments"),
                                                               dataReader.GetDecimal("Rate1"),
                                                               dataReader.GetDecimal("Rate2"),
                                                               dataReader.GetDecimal("Rate3"),
                                                               dataReader.GetGuid("ResourceId"),
                                                               dataReader.GetString("ResourceName"),
                                                               dataReader.GetString("ResourceAlternateName"),
                                                               dataReader.GetString("UpdatedByName"),
                                                               dataReader.GetString("UpdatedByAlternateName"))));

                    }
                }
            }

            // Relocks the list and turns change events back on, as the other overloads do.
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

		#endregion Data Access

        #region Nested Classes

        /// <summary>
        /// Criteria for the resource-and-currency lookup. Its type alone selects the matching
        /// DataPortal_Fetch overload. It is Serializable so the data portal can carry it between
        /// tiers.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetResourceRates : CPCriteriaBase<CriteriaGetResourceRates>
        {
            #region Fields

            /// <summary>
            /// A static registration creates one managed-property descriptor per class. The lambda
            /// names the property it backs.
            /// </summary>
            public static readonly PropertyInfo<System.Guid> ResourceIdProperty = RegisterProperty<System.Guid>(c => c.ResourceId);
            internal System.Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            /// <summary>
            /// CurrencyId may be empty, which removes the currency filter from the query.
            /// </summary>
            public static readonly PropertyInfo<string> CurrencyIdProperty = RegisterProperty<string>(c => c.CurrencyId);
            internal string CurrencyId
            {
                get { return ReadProperty(CurrencyIdProperty); }
                set { LoadProperty(CurrencyIdProperty, value); }
            }

            /// <summary>
            /// EffectiveDate is a non-nullable DateTime that caps the rate effective dates the
            /// query accepts.
            /// </summary>
            public static readonly PropertyInfo<DateTime> EffectiveDateProperty = RegisterProperty<DateTime>(c => c.EffectiveDate);
            internal DateTime EffectiveDate
            {
                get { return ReadProperty(EffectiveDateProperty); }
                set { LoadProperty(EffectiveDateProperty, value); }
            }

            #endregion
            #region Construction

            /// <summary>
            /// The parameterless constructor lets an instance be created without arguments; the
            /// properties then keep their default values.
            /// </summary>
            internal CriteriaGetResourceRates() { }

            /// <summary>
            /// Used by GetList; the values are stored through LoadProperty.
            /// </summary>
            internal CriteriaGetResourceRates(System.Guid ResourceId, string CurrencyId, DateTime EffectiveDate)
            {
                this.ResourceId = ResourceId;
                this.CurrencyId = CurrencyId;
                this.EffectiveDate = EffectiveDate;
            }

            #endregion
        }

        /// <summary>
        /// Criteria carrying only a rate id; it selects the overload that reads a rate by id.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetRate : CPCriteriaBase<CriteriaGetRate>
        {
            #region Fields

            public static readonly PropertyInfo<System.Guid> RateIdProperty = RegisterProperty<System.Guid>(c => c.RateId);
            internal System.Guid RateId
            {
                get { return ReadProperty(RateIdProperty); }
                set { LoadProperty(RateIdProperty, value); }
            }

            #endregion
            #region Construction

            /// <summary>
            /// Parameterless construction leaves RateId as Guid.Empty.
            /// </summary>
            internal CriteriaGetRate() { }

            /// <summary>
            /// Used by GetRate.
            /// </summary>
            internal CriteriaGetRate(System.Guid RateId)
            {
                this.RateId = RateId;
            }

            #endregion
        }

        /// <summary>
        /// Criteria carrying both a rate id and a resource id; it selects the overload that
        /// requires both to match.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetRateById : CPCriteriaBase<CriteriaGetRateById>
        {
            #region Fields

            public static readonly PropertyInfo<System.Guid> RateIdProperty = RegisterProperty<System.Guid>(c => c.RateId);
            internal System.Guid RateId
            {
                get { return ReadProperty(RateIdProperty); }
                set { LoadProperty(RateIdProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid> ResourceIdProperty = RegisterProperty<System.Guid>(c => c.ResourceId);
            internal System.Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            #endregion
            #region Construction

            internal CriteriaGetRateById() { }

            /// <summary>
            /// Used by GetRateById; both ids end up as query parameters.
            /// </summary>
            internal CriteriaGetRateById(System.Guid RateId, System.Guid ResourceId)
            {
                this.RateId = RateId;
                this.ResourceId = ResourceId;
            }

            #endregion
        }

        /// <summary>
        /// A class used to contain the results.
        /// </summary>
        /// <remarks>Not a NameValuePair - this is safer for later refactoring, who knows what we may want to return in the future.</remarks>
        [Serializable]
        public class Result : CPReadOnlyBase<Result>
        {
            #region Fields

            /// <summary>
            /// KeyField and ValueField read through GetProperty, which in CSLA applies
            /// authorization rules. The other properties use ReadProperty, which does not. Their
            /// setters are private.
            /// </summary>
            public static readonly PropertyInfo<string> KeyFieldProperty = RegisterProperty<string>(c => c.KeyField);
            public string KeyField
            {
                get { return GetProperty(KeyFieldProperty); }
                private set { LoadProperty(KeyFieldProperty, value); }
            }

            public static readonly PropertyInfo<string> ValueFieldProperty = RegisterProperty<string>(c => c.ValueField);
            public string ValueField
            {
                get { return GetProperty(ValueFieldProperty); }
                private set { LoadProperty(ValueFieldProperty, value); }
            }

            /// <summary>
            /// The public setters use LoadProperty, which stores the value without running business
            /// rules or marking the object changed. Currency is filled from the Currency column by
            /// every fetch.
            /// </summary>
            public static readonly PropertyInfo<string> CurrencyProperty = RegisterProperty<string>(c => c.Currency);
            /// <summary>
            /// ResourceRate field
            /// The currency that this current record pertains to. For example, if this current record refers to rate in GBP this will be set to GBP.
            /// </summary>
            public string Currency
            {
                get { return ReadProperty(CurrencyProperty); }
                set { LoadProperty(CurrencyProperty, value); }
            }

            /// <summary>
            /// Filled from the HourlyBillRate column by both constructors.
            /// </summary>
            public static readonly PropertyInfo<decimal> HourlyBillRateProperty = RegisterProperty<decimal>(c => c.HourlyBillRate);
            /// <summary>
            /// ResourceRate field
            /// The Rate value we are interested in
            /// </summary>
            public decimal HourlyBillRate
            {
                get { return ReadProperty(HourlyBillRateProperty); }
                set { LoadProperty(HourlyBillRateProperty, value); }
            }

            public static readonly PropertyInfo<decimal> DailyBillRateProperty = RegisterProperty<decimal>(c => c.DailyBillRate);
            /// <summary>
            /// ResourceRate field
            /// The Rate value we are interested in
            /// </summary>
            public decimal DailyBillRate
            {
                get { return ReadProperty(DailyBillRateProperty); }
                set { LoadProperty(DailyBillRateProperty, value); }
            }

            /// <summary>
            /// Filled from the HourlyCostRate column by both constructors.
            /// </summary>
            public static readonly PropertyInfo<decimal> HourlyCostRateProperty = RegisterProperty<decimal>(c => c.HourlyCostRate);
            /// <summary>
            /// ResourceRate field
            /// The Cost Rate value we are interested in
            /// </summary>
            public decimal HourlyCostRate
            {
                get { return ReadProperty(HourlyCostRateProperty); }
                set { LoadProperty(HourlyCostRateProperty, value); }
            }

            public static readonly PropertyInfo<decimal> DailyCostRateProperty = RegisterProperty<decimal>(c => c.DailyCostRate);
            /// <summary>
            /// ResourceRate field
            /// The Cost Rate value we are interested in
            /// </summary>
            public decimal DailyCostRate
            {
                get { return ReadProperty(DailyCostRateProperty); }
                set { LoadProperty(DailyCostRateProperty, value); }
            }

            /// <summary>
            /// Filled from the rate's EffectiveDate column. In the resource-and-currency lookup it
            /// is the date that won the descending sort.
            /// </summary>
            public static readonly PropertyInfo<DateTime> EffectiveDateProperty = RegisterProperty<DateTime>(c => c.EffectiveDate);
            /// <summary>
            /// ResourceRate field
            /// The EffectiveDate of the rate record.
            /// </summary>
            public DateTime EffectiveDate
            {
                get { return ReadProperty(EffectiveDateProperty); }
                set { LoadProperty(EffectiveDateProperty, value); }
            }

            /// <summary>
            /// Set only by the full constructor. Entries from the resource-and-currency lookup
            /// leave it at zero.
            /// </summary>
            public static readonly PropertyInfo<decimal> OvertimeBillRateProperty = RegisterProperty<decimal>(c => c.OvertimeBillRate);
            /// <summary>
            /// ResourceRate field
            /// The Billable Overtime Rate value we are interested in
            /// </summary>
            public decimal OvertimeBillRate
            {
                get { return ReadProperty(OvertimeBillRateProperty); }
                set { LoadProperty(OvertimeBillRateProperty, value); }
            }

            /// <summary>
            /// Set only by the full constructor. It stays false on entries from the
            /// resource-and-currency lookup, even though that query selects only active rates.
            /// </summary>
            public static readonly PropertyInfo<bool> ActiveProperty = RegisterProperty<bool>(c => c.Active);
            /// <summary>
            /// ResourceRate field
            /// The Active state of the rate
            /// </summary>
            public bool Active
            {
                get { return ReadProperty(ActiveProperty); }
                set { LoadProperty(ActiveProperty, value); }
            }

            /// <summary>
            /// Set only by the full constructor, from the UpdatedOn column.
            /// </summary>
            public static readonly PropertyInfo<DateTime> UpdatedOnProperty = RegisterProperty<DateTime>(c => c.UpdatedOn);
            /// <summary>
            /// ResourceRate field
            /// The DateTime that the record was updated
            /// </summary>
            public DateTime UpdatedOn
            {
                get { return ReadProperty(UpdatedOnProperty); }
                set { LoadProperty(UpdatedOnProperty, value); }
            }

            /// <summary>
            /// Holds the id of the resource that last updated the rate. The rate-by-id queries join
            /// on this value to fetch the updater's names.
            /// </summary>
            public static readonly PropertyInfo<Guid> UpdatedByProperty = RegisterProperty<Guid>(c => c.UpdatedBy);
            /// <summary>
            /// ResourceRate field
            /// The Resource that performed the update on the record
            /// </summary>
            public Guid UpdatedBy
            {
                get { return ReadProperty(UpdatedByProperty); }
                set { LoadProperty(UpdatedByProperty, value); }
            }

            /// <summary>
            /// Holds the Comments column; the property name differs from the column name.
            /// </summary>
            public static readonly PropertyInfo<string> CommentsHistoryProperty = RegisterProperty<string>(c => c.CommentsHistory);
            /// <summary>
            /// ResourceRate field
            /// The Comments History of the record
            /// </summary>
            public string CommentsHistory
            {
                get { return ReadProperty(CommentsHistoryProperty); }
                set { LoadProperty(CommentsHistoryProperty, value); }
            }

            /// <summary>
            /// Rate1, Rate2 and Rate3 come from the same-named columns, and only through the full
            /// constructor.
            /// </summary>
            public static readonly PropertyInfo<decimal> Rate1Property = RegisterProperty<decimal>(c => c.Rate1);
            public decimal Rate1
            {
                get { return ReadProperty(Rate1Property); }
                set { LoadProperty(Rate1Property, value); }
            }

            public static readonly PropertyInfo<decimal> Rate2Property = RegisterProperty<decimal>(c => c.Rate2);
            public decimal Rate2
            {
                get { return ReadProperty(Rate2Property); }
                set { LoadProperty(Rate2Property, value); }
            }

            public static readonly PropertyInfo<decimal> Rate3Property = RegisterProperty<decimal>(c => c.Rate3);
            public decimal Rate3
            {
                get { return ReadProperty(Rate3Property); }
                set { LoadProperty(Rate3Property, value); }
            }

            /// <summary>
            /// Filled only by the full constructor. In the resource-and-currency lookup the
            /// resource id is the list key instead, and this property stays Guid.Empty.
            /// </summary>
            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            /// <summary>
            /// ResourceRate field
            /// The ResourceId that the record belongs to
            /// </summary>
            public Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            /// <summary>
            /// Holds the R.Name alias from the rate-by-id queries. It stays null on entries from
            /// the resource-and-currency lookup.
            /// </summary>
            public static readonly PropertyInfo<string> ResourceNameProperty = RegisterProperty<string>(c => c.ResourceName);
            /// <summary>
            /// Resourcename is not a ResourceRate field
            /// </summary>
            public string ResourceName
            {
                get { return ReadProperty(ResourceNameProperty); }
                set { LoadProperty(ResourceNameProperty, value); }
            }

            /// <summary>
            /// Holds the R.AlternateName alias from the rate-by-id queries.
            /// </summary>
            public static readonly PropertyInfo<string> ResourceAlternateNameProperty = RegisterProperty<string>(c => c.ResourceAlternateName);
            /// <summary>
            /// ResourceAlternateName 
            /// </summary>
            public string ResourceAlternateName
            {
                get { return ReadProperty(ResourceAlternateNameProperty); }
                set { LoadProperty(ResourceAlternateNameProperty, value); }
            }

            /// <summary>
            /// Comes from the left outer join on UpdatedBy, so no matching updater resource means a
            /// NULL column.
            /// </summary>
            public static readonly PropertyInfo<string> UpdatedByNameProperty = RegisterProperty<string>(c => c.UpdatedByName);
            /// <summary>
            /// UpdatedByName is not a ResourceRate field
            /// </summary>
            public string UpdatedByName
            {
                get { return ReadProperty(UpdatedByNameProperty); }
                set { LoadProperty(UpdatedByNameProperty, value); }
            }

            /// <summary>
            /// Comes from the same left outer join as UpdatedByName.
            /// </summary>
            public static readonly PropertyInfo<string> UpdatedByAlternateNameProperty = RegisterProperty<string>(c => c.UpdatedByAlternateName);
            /// <summary>
            /// UpdatedByAlternateName 
            /// </summary>
            public string UpdatedByAlternateName
            {
                get { return ReadProperty(UpdatedByAlternateNameProperty); }
                set { LoadProperty(UpdatedByAlternateNameProperty, value); }
            }

            /// <summary>
            /// This is the only optional rate field that both constructors set.
            /// </summary>
            public static readonly PropertyInfo<decimal> OvertimeCostRateProperty = RegisterProperty<decimal>(c => c.OvertimeCostRate);
            /// <summary>
            /// ResourceRate field
            /// The Cost Overtime rate 
            /// </summary>
            public decimal OvertimeCostRate
            {
                get { return ReadProperty(OvertimeCostRateProperty); }
                set { LoadProperty(OvertimeCostRateProperty, value); }
            }
            #endregion
            #region Construction

            /// <summary>
            /// The parameterless constructor leaves every field at its default value.
            /// </summary>
            public Result() { }

            /// <summary>
            /// Used by the resource-and-currency fetch. Only these seven fields are set; the rest
            /// keep their defaults.
            /// </summary>
            public Result(string Currency,
                          decimal HourlyBillRate,
                          decimal DailyBillRate,
                          decimal HourlyCostRate,
                          decimal DailyCostRate,
                          DateTime EffectiveDate,
                          decimal OvertimeCostRate)
            {
                this.Currency = Currency;
                this.HourlyBillRate = HourlyBillRate;
                this.DailyBillRate = DailyBillRate;
                this.HourlyCostRate = HourlyCostRate;
                this.DailyCostRate = DailyCostRate;
                this.EffectiveDate = EffectiveDate;
                this.OvertimeCostRate = OvertimeCostRate;
            }

            /// <summary>
            /// Used by both rate-by-id fetches. Several adjacent decimal and string parameters
            /// share a type, so a swapped argument compiles but silently stores a value in the
            /// wrong field.
            /// </summary>
            public Result(string Currency,
                          decimal HourlyBillRate,
                          decimal DailyBillRate,
                          decimal HourlyCostRate,
                          decimal DailyCostRate,
                          DateTime EffectiveDate,
                          decimal OvertimeCostRate,
                          decimal OvertimeBillRate,
                          bool Active,
                          DateTime UpdatedOn,
                          Guid UpdatedBy,
                          string CommentsHistory,
                          decimal Rate1,
                          decimal Rate2,
                          decimal Rate3,
                          Guid ResourceId,
                          string ResourceName,
                          string ResourceAlternateName,
                          string UpdatedByName,
                          string UpdatedByAlternateName)
            {
                this.Currency = Currency;
                this.HourlyBillRate = HourlyBillRate;
                this.DailyBillRate = DailyBillRate;
                this.HourlyCostRate = HourlyCostRate;
                this.DailyCostRate = DailyCostRate;
                this.EffectiveDate = EffectiveDate;
                this.OvertimeCostRate = OvertimeCostRate;
                this.OvertimeBillRate = OvertimeBillRate;
                this.Active = Active;
                this.UpdatedOn = UpdatedOn;
                this.UpdatedBy = UpdatedBy;
                this.CommentsHistory = CommentsHistory;
                this.Rate1 = Rate1;
                this.Rate2 = Rate2;
                this.Rate3 = Rate3;
                this.ResourceId = ResourceId;
                this.ResourceName = ResourceName;
                this.ResourceAlternateName = ResourceAlternateName;
                this.UpdatedByName = UpdatedByName;
                this.UpdatedByAlternateName = UpdatedByAlternateName;
            }
            
            #endregion

        }
        #endregion
	
	}
}
