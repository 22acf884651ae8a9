/*
 * Loads read-only lists that pair a billing role id with its display text for pickers and lookups.
 * Each public static method wraps its arguments in a matching nested criteria object and passes it
 * to the CSLA DataPortal, which calls the DataPortal_Fetch overload whose parameter type matches
 * that criteria. Every fetch follows the same order: it unlocks the list and silences change
 * events, runs one query or stored procedure, adds one pair per row, then locks the list and
 * re-enables events. The filters differ by billing office, engagement, rate rows, deletion flags
 * and an optional prefix search.
 */
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Csla.Serialization;
using System;
using System.Data;
using System.Text;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// The key of each entry is the BillingRoleId column and the value is the Description column as
    /// the query returns it. Some queries decorate that text, so the value is not always the raw
    /// role name.
    /// </summary>
    [Serializable()]
    public class BillingRolesNameValueList : CPNameValueListBase<Guid, String>
    {
        /// <summary>
        /// Return a list of billing roles for the project team
        /// </summary>
        public static BillingRolesNameValueList GetBillingRolesProjectTeam(System.Guid billingofficeId, string searchLetter)
        {
            // The search letter becomes a prefix match in the fetch, so "Sen" matches any
            // description starting with Sen.
            return DataPortal.Fetch<BillingRolesNameValueList>(new CriteriaGetBillingRolesProjectTeam(billingofficeId, searchLetter));
        }
        /// <summary>
        /// Return a list of billing roles for budget task table strctre
        /// </summary>
        public static BillingRolesNameValueList GetBillingRolesBudget(System.Guid boId, Guid engagemendId, string searchLetter)
        {
            // The engagement id is used only to mark roles that already have engagement rate rows;
            // roles without such rows are still returned.
            return DataPortal.Fetch<BillingRolesNameValueList>(new CriteriaGetBillingRolesBudget(boId, engagemendId, searchLetter));
        }
        /// <summary>
        /// Return a list of billing roles
        /// </summary>
        public static BillingRolesNameValueList GetBillingRoles(System.Guid billingofficeId, string searchLetter)
        {
            // Unlike the project-team list, this list only keeps roles that have an active,
            // non-deleted billing office rate.
            return DataPortal.Fetch<BillingRolesNameValueList>(new CriteriaGetBillingRoles(billingofficeId, searchLetter));
        }

        /// <summary>
        /// Return a list of default billing roles for an engagement
        /// </summary>
        public static BillingRolesNameValueList GetDefaultBillingRolesByEngagement(Guid engagemendId)
        {
            // There is no search or office filter here; every role with a rate row on the
            // engagement is returned, labelled with its office.
            return DataPortal.Fetch<BillingRolesNameValueList>(new CriteriaGetDefaultBillingRolesByEngagement(engagemendId));
        }
        /// <summary>
        /// Return a list of default billing roles for task management
        /// </summary>
        public static BillingRolesNameValueList GetDefaultBillingRolesForTaskByEngagement(Guid engagemendId,
            string searchString = "", int maxRecords = 0)
        {
            // With the defaults, an empty search and zero max records, the fetch adds no name
            // filter and no row limit.
            return DataPortal.Fetch<BillingRolesNameValueList>(
                new CriteriaGetDefaultBillingRolesForTaskByEngagement(engagemendId, searchString, maxRecords));
        }

        /// <summary>
        ///  Return a list of billing roles based on the Billing Office(Name Value List)
        /// </summary>
        public static BillingRolesNameValueList GetBillingRolesByBillingOffice(System.Guid billingOfficeId)
        {
            return DataPortal.Fetch<BillingRolesNameValueList>(new CriteriaGetBillingRoleByBillingOffice(billingOfficeId));
        }

        /// <summary>
        /// Returns every non-deleted role of the billing office, with no search text and no rate
        /// requirement.
        /// </summary>
        public static BillingRolesNameValueList GetBillingRolesProjectedResource(System.Guid billingOfficeId)
        {
            // The criteria carries only the billing office id.
            return DataPortal.Fetch<BillingRolesNameValueList>(new CriteriaGetBillingRolesProjectedResource(billingOfficeId));
        }

        /// <summary>
        /// Return a list of billing roles for an engagement filtered by the search text
        /// </summary>
        public static BillingRolesNameValueList SearchBillingRolesByEngagement(Guid engagemendId, string searchLetter)
        {
            // Matches roles by prefix among those that have rate rows on the engagement, whatever
            // their billing office.
            return DataPortal.Fetch<BillingRolesNameValueList>(new CriteriaSearchBillingRolesByEngagement(engagemendId, searchLetter));
        }

        /// <summary>
        /// Load the list of  billing roles pertaining to the Project team
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetBillingRolesProjectTeam criteria)
        {
            // Events are switched off while rows are added one by one, so bound controls are not
            // notified once per row.
            this.RaiseListChangedEvents = false;
            // The list has to be writable for Add to succeed; it is locked again once loading
            // ends.
            IsReadOnly = false;
            var db = CPUtilities.CreateDatabase();
            var sql = new StringBuilder();

            sql.Append("SELECT BillingRoleId, Description FROM BillingRole  WITH (NOLOCK) ");
            // The search column is upper-cased, but the search text is bound as the caller gave
            // it. '|' is the LIKE escape character, so a caller can pass "|%" or "|_" to match a
            // literal percent sign or underscore.
            sql.Append("WHERE BillingOfficeId=@boId AND UPPER(Description) like @search ESCAPE '|' AND Deleted=0 ");
            sql.Append("ORDER BY Description");

            using (var dbCom = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(dbCom, "@boId", System.Data.DbType.Guid, criteria.BoId);
                // Appending "%" turns the text into a prefix pattern; in C# a null search string
                // concatenates to just "%", which matches every description.
                db.AddInParameter(dbCom, "@search", System.Data.DbType.String, criteria.SearchString + "%");
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCom)))
                {
                    while (dr.Read())
                    {
                        // Rows arrive already sorted by Description, and Add keeps that order.
                        this.Add(new NameValuePair(dr.GetGuid("BillingRoleId"), dr.GetString("Description")));
                    }
                }
            }
            // Locking the list again before events come back means listeners see a finished,
            // read-only list.
            IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Return list of billing roles categorised in budget task layout
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetBillingRolesBudget criteria)
        {
            this.RaiseListChangedEvents = false;
            IsReadOnly = false;
            var db = CPUtilities.CreateDatabase();
            var sql = new StringBuilder();

            // A role gets a '*' in front of its description only when a rate row exists for this
            // engagement and that row has no ResourceID. Roles with no engagement rate row, or
            // with a resource-specific one, show the plain description.
            sql.Append("SELECT Distinct B.BillingRoleId, (CASE When (BE.BillingRoleId IS Null OR NOT BE.ResourceID Is Null ) Then Description Else '*' + Description END) as Description ");
            sql.Append("FROM BillingRole B WITH (NOLOCK) ");
            // The engagement filter sits in the ON clause, not in WHERE, so roles without matching
            // rate rows survive the left join with null BE columns rather than being dropped.
            sql.Append("Left Outer Join BillingRatesEffectiveDates BE WITH (NOLOCK) ON B.BillingRoleId =BE.BillingRoleID AND BE.EngagementID =@engagementId ");
            sql.Append("WHERE B.BillingOfficeId=@boId AND UPPER(B.Description) like @search ESCAPE '|' AND B.Deleted=0 ");
            // The sort runs on the output Description, so the '*' prefix takes part in ordering.
            // DISTINCT removes duplicates only when both id and text match; a role with both plain
            // and starred rows yields two entries with the same id.
            sql.Append("ORDER BY Description ");

            using (var dbCom = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(dbCom, "@boId", System.Data.DbType.Guid, criteria.BoId);
                // The engagement id is used only inside the join condition, never in WHERE.
                db.AddInParameter(dbCom, "@engagementId", System.Data.DbType.Guid, criteria.EngagementId);
                db.AddInParameter(dbCom, "@search", System.Data.DbType.String, criteria.SearchString + "%");
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCom)))
                {
                    while (dr.Read())
                    {
                        this.Add(new NameValuePair(dr.GetGuid("BillingRoleId"), dr.GetString("Description")));
                    }
                }
            }
            IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Return list of billing roles
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetBillingRoles criteria)
        {
            this.RaiseListChangedEvents = false;
            IsReadOnly = false;
            var db = CPUtilities.CreateDatabase();
            var sql = new StringBuilder();

            // The comma join with BillingOfficeRate is an inner join. DISTINCT is needed because a
            // role can have several rate rows, and each would otherwise repeat the role.
            sql.Append("SELECT DISTINCT BR.BillingRoleId, BR.Description FROM BillingRole BR  WITH (NOLOCK), BillingOfficeRate BO  WITH (NOLOCK) ");
            sql.Append("WHERE  BR.BillingRoleId = BO.BillingRoleId AND BR.BillingOfficeId = @boId And UPPER(Description) like @search ESCAPE '|' AND ");
            // A role appears only if it is not deleted and at least one of its rates is both
            // active and not deleted.
            sql.Append("BR.Deleted = 0 AND BO.Deleted=0 AND BO.Active=1 ORDER BY BR.Description");
            using (var dbCom = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(dbCom, "@boId", System.Data.DbType.Guid, criteria.BoId);
                // Same prefix rule as the other searches: the text plus "%", with '|' as the
                // escape character.
                db.AddInParameter(dbCom, "@search", System.Data.DbType.String, criteria.SearchString + "%");
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCom)))
                {
                    while (dr.Read())
                    {
                        this.Add(new NameValuePair(dr.GetGuid("BillingRoleId"), dr.GetString("Description")));
                    }
                }
            }
            IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Return list of default billing roles
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetDefaultBillingRolesByEngagement criteria)
        {
            this.RaiseListChangedEvents = false;
            IsReadOnly = false;
            var db = CPUtilities.CreateDatabase();
            var sql = new StringBuilder();
            // The value combines role and office, e.g. role "Analyst" in office "North" gives
            // "Analyst - North". DISTINCT collapses the repeats that come from several rate rows
            // per role.
            sql.Append("select  DISTINCT BR.BillingRoleId, BR.Description + ' - ' + Bo.Description AS Description from BillingRatesEffectiveDates b ");
            sql.Append("INNER JOIN BillingRole br ON b.BillingRoleID = br.BillingRoleId ");
            sql.Append("INNER JOIN BillingOffice bo ON br.BillingOfficeID = bo.BillingOfficeId ");
            // There is no deleted-flag filter and no ORDER BY here, so rows arrive in whatever
            // order the database returns them.
            sql.Append("where b.EngagementId = @EngagementId ");

            using (var dbCom = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(dbCom, "@EngagementId", DbType.Guid, criteria.EngagementId);
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCom)))
                {
                    while (dr.Read())
                    {
                        this.Add(new NameValuePair(dr.GetGuid("BillingRoleId"), dr.GetString("Description")));
                    }
                }
            }
            IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Return list of default billing roles in task management
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetDefaultBillingRolesForTaskByEngagement criteria)
        {
            this.RaiseListChangedEvents = false;
            IsReadOnly = false;
            var db = CPUtilities.CreateDatabase();
            // The builder is created with room for 512 characters up front, because the statement
            // is put together from several optional pieces.
            var sql = new StringBuilder(512);

            sql.Append("SELECT  DISTINCT ");

            // TOP is added only for a positive MaxRecords, so zero or a negative value means no
            // limit. This check must match the one that binds @MaxRecords, or the statement would
            // reference an unbound parameter.
            if (criteria.MaxRecords > 0) sql.Append("TOP (@MaxRecords) ");
            sql.Append("BR.BillingRoleId, BR.Description from BillingRatesEffectiveDates b WITH (NOLOCK) ");
            sql.Append("INNER JOIN BillingRole br WITH (NOLOCK) ON b.BillingRoleID = br.BillingRoleId ");
            // Only rate rows that are not request-only and not tied to a resource count as default
            // roles for tasks.
            sql.Append("where b.EngagementId = @EngagementId and RequestOnly=0 and ResourceID is null ");

            // The comparison is against the empty string only. A null search string is therefore
            // not equal to empty, and the filter is still added, with a null value bound to @Name.
            // Unlike the other searches, the description is not upper-cased here.
            if (criteria.SearchString != string.Empty) sql.Append("and  BR.Description like @Name + '%' ESCAPE '|' ");

            // With DISTINCT and TOP together, the limit applies after duplicates are removed and
            // rows are sorted, so the first rows by description are the ones kept.
            sql.Append("Order by Description");

            using (var dbCom = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                // One more row than requested is fetched: a max of 10 binds 11. The list can
                // therefore hold MaxRecords + 1 entries, which shows that more matches exist
                // beyond the requested count.
                if (criteria.MaxRecords > 0) db.AddInParameter(dbCom, "@MaxRecords", DbType.Int32, criteria.MaxRecords+1);
                // This guard mirrors the one that adds the LIKE clause, so @Name is bound only
                // when the SQL references it.
                if (criteria.SearchString != string.Empty) db.AddInParameter(dbCom, "@Name", DbType.String, criteria.SearchString);
                db.AddInParameter(dbCom, "@EngagementId", DbType.Guid, criteria.EngagementId);
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCom)))
                {
                    while (dr.Read())
                    {
                        this.Add(new NameValuePair(dr.GetGuid("BillingRoleId"), dr.GetString("Description")));
                    }
                }
            }
            IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Return list of billing roles based on the Billing Office(Name Value List)
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetBillingRoleByBillingOffice criteria)
        {
            this.RaiseListChangedEvents = false;
            IsReadOnly = false;
            var db = CPUtilities.CreateDatabase();
            // The role selection for this list is done inside a stored procedure, not by inline
            // SQL, so its filters and ordering are not visible here.
            using (var dbCom = CPUtilities.GetStoredProcCommand(db, "MTS_PopulateBillingRole"))
            {
                db.AddInParameter(dbCom, "@BillingOfficeId", System.Data.DbType.Guid, criteria.BillingOfficeId);
                // The procedure takes a currency argument; this list always passes an empty string
                // for it.
                db.AddInParameter(dbCom, "@Currency", DbType.String, string.Empty);
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCom)))
                {
                    while (dr.Read())
                    {
                        this.Add(new NameValuePair(dr.GetGuid("BillingRoleId"), dr.GetString("Description")));
                    }
                }
            }
            IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Lists all non-deleted roles of one billing office, sorted by description, with no rate
        /// join and no search.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetBillingRolesProjectedResource criteria)
        {
            this.RaiseListChangedEvents = false;
            IsReadOnly = false;
            var db = CPUtilities.CreateDatabase();
            var sql = new StringBuilder();

            sql.Append("SELECT BillingRoleId, Description  ");
            sql.Append("From BillingRole  WITH (NOLOCK) ");
            // Apart from the office, the only filter is the deleted flag.
            sql.Append("Where Deleted = 0 And BillingOfficeId = @BillingOfficeId Order by Description ");

            using (var dbCom = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(dbCom, "@BillingOfficeId", System.Data.DbType.Guid, criteria.BillingOfficeId);
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCom)))
                {
                    while (dr.Read())
                    {
                        this.Add(new NameValuePair(dr.GetGuid("BillingRoleId"), dr.GetString("Description")));
                    }
                }
            }
            IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Return list of engagement billing roles filtered in the search criteria
        /// </summary>
        protected void DataPortal_Fetch(CriteriaSearchBillingRolesByEngagement criteria)
        {
           
            this.RaiseListChangedEvents = false;
            IsReadOnly = false;
            var db = CPUtilities.CreateDatabase();
            var sql = new StringBuilder();

            // Only roles with at least one rate row on the engagement qualify. DISTINCT removes
            // the repeats when a role has several rate rows.
            sql.Append("SELECT DISTINCT BR.BillingRoleId, BR.Description FROM BillingRatesEffectiveDates b ");
            sql.Append("INNER JOIN BillingRole br ON b.BillingRoleID = br.BillingRoleId ");
            sql.Append("WHERE b.EngagementId = @EngagementId ");
            // There is no deleted-flag or billing office filter; the match uses the upper-cased
            // description against the caller's text.
            sql.Append("AND UPPER(br.Description) like @search ESCAPE '|' ");
            sql.Append("ORDER BY Description ");

            using (var dbCom = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(dbCom, "@EngagementId", DbType.Guid, criteria.EngagementId);
                // The caller's text is bound with "%" appended, so it works as a prefix search
                // like the other list queries.
                db.AddInParameter(dbCom, "@search", System.Data.DbType.String, criteria.SearchString + "%");
                using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(dbCom)))
                {
                    while (dr.Read())
                    {
                        this.Add(new NameValuePair(dr.GetGuid("BillingRoleId"), dr.GetString("Description")));
                    }
                }
            }
            IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        //Criteria definitions
        [Serializable()]
        protected internal class CriteriaGetBillingRoles : CPCriteriaBase<CriteriaGetBillingRoles>
        {
            /// <summary>
            /// Registering the property with CSLA lets the criteria's value be carried by the
            /// framework's field manager when the criteria crosses the data portal.
            /// </summary>
            public static readonly PropertyInfo<Guid> BoIdProperty = RegisterProperty<Guid>(c => c.BoId);
            internal Guid BoId
            {
                // ReadProperty and LoadProperty work on the stored field directly, without the
                // authorization and rule checks that the public GetProperty and SetProperty paths
                // apply.
                get { return ReadProperty(BoIdProperty); }
                set { LoadProperty(BoIdProperty, value); }
            }

            public static readonly PropertyInfo<String> SearchStringProperty = RegisterProperty<String>(c => c.SearchString);
            internal String SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            /// <summary>
            /// The parameterless constructor lets the framework create an instance when it rebuilds
            /// the criteria on the other side of the data portal.
            /// </summary>
            internal CriteriaGetBillingRoles()
            {
            }

            /// <summary>
            /// The parameter shadows the property name, so the assignment needs "this." to reach
            /// the property.
            /// </summary>
            internal CriteriaGetBillingRoles(Guid BoId, String searchString)
            {
                this.BoId = BoId;
                SearchString = searchString;
            }
        }
        //Criteria definitions
        [Serializable()]
        protected internal class CriteriaGetBillingRolesProjectTeam : CPCriteriaBase<CriteriaGetBillingRolesProjectTeam>
        {
            /// <summary>
            /// Same shape as the general criteria, but it selects the project-team fetch, which
            /// needs no rate row.
            /// </summary>
            public static readonly PropertyInfo<Guid> BoIdProperty = RegisterProperty<Guid>(c => c.BoId);
            internal Guid BoId
            {
                get { return ReadProperty(BoIdProperty); }
                set { LoadProperty(BoIdProperty, value); }
            }

            public static readonly PropertyInfo<String> SearchStringProperty = RegisterProperty<String>(c => c.SearchString);
            internal String SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            /// <summary>
            /// Needed so the framework can build the object when the criteria is deserialized.
            /// </summary>
            internal CriteriaGetBillingRolesProjectTeam()
            {
            }

            /// <summary>
            /// Both values go straight into managed fields; the search text is not changed here,
            /// and the "%" is added later in the fetch.
            /// </summary>
            internal CriteriaGetBillingRolesProjectTeam(Guid BoId, String searchString)
            {
                this.BoId = BoId;
                SearchString = searchString;
            }
        }
        //Criteria definitions
        [Serializable()]
        protected internal class CriteriaGetBillingRolesBudget : CPCriteriaBase<CriteriaGetBillingRolesBudget>
        {
            /// <summary>
            /// The office id filters roles to one billing office in the budget query.
            /// </summary>
            internal static PropertyInfo<Guid> BoIdProperty = RegisterProperty<Guid>(c => c.BoId);            
            internal Guid BoId
            {
                get { return ReadProperty(BoIdProperty); }
                set { LoadProperty(BoIdProperty, value); }
            }
            /// <summary>
            /// The engagement id is used only in the left join that decides which roles get the '*'
            /// marker.
            /// </summary>
            internal static PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            internal Guid EngagementId
            {
                get { return ReadProperty(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }
            /// <summary>
            /// A prefix pattern is built from this text in the fetch by appending "%".
            /// </summary>
            internal static PropertyInfo<String> SearchStringProperty = RegisterProperty<String>(c => c.SearchString);
            internal String SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            /// <summary>
            /// Needed so the framework can build the object when the criteria is deserialized.
            /// </summary>
            internal CriteriaGetBillingRolesBudget()
            {
            }

            /// <summary>
            /// All three arguments are stored as given, with no validation.
            /// </summary>
            internal CriteriaGetBillingRolesBudget(Guid BoId, Guid EngagementId, String searchString)
            {
                this.BoId = BoId;
                this.EngagementId = EngagementId;
                SearchString = searchString;
            }
        }
        //default rates criteria
        [Serializable()]
        protected internal class CriteriaGetDefaultBillingRolesByEngagement : CPCriteriaBase<CriteriaGetDefaultBillingRolesByEngagement>
        {
            /// <summary>
            /// The only filter for the default-roles query: the engagement whose rate rows decide
            /// which roles appear.
            /// </summary>
            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            internal Guid EngagementId
            {
                get { return ReadProperty(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }

            /// <summary>
            /// Needed so the framework can build the object when the criteria is deserialized.
            /// </summary>
            internal CriteriaGetDefaultBillingRolesByEngagement()
            {
            }

            internal CriteriaGetDefaultBillingRolesByEngagement(Guid EngagementId)
            {
                // "this." separates the property from the parameter of the same name.
                this.EngagementId = EngagementId;
            }
        }
        //default rates criteria
        [Serializable()]
        protected internal class CriteriaGetDefaultBillingRolesForTaskByEngagement : CPCriteriaBase<CriteriaGetDefaultBillingRolesForTaskByEngagement>
        {
            /// <summary>
            /// The engagement whose non-request, non-resource rate rows supply the task roles.
            /// </summary>
            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            internal Guid EngagementId
            {
                get { return ReadProperty(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }
            /// <summary>
            /// The fetch checks this against the empty string to decide whether to add the name
            /// filter.
            /// </summary>
            internal static PropertyInfo<String> SearchStringProperty = RegisterProperty<String>(c => c.SearchString);
            internal String SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }
            /// <summary>
            /// Zero or less means unlimited; a positive value n fetches up to n + 1 rows.
            /// </summary>
            internal static PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);
            internal int MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }
            /// <summary>
            /// Needed so the framework can build the object when the criteria is deserialized.
            /// </summary>
            internal CriteriaGetDefaultBillingRolesForTaskByEngagement()
            {
            }

            /// <summary>
            /// The defaults match those of the public factory method, so leaving the optional
            /// arguments out gives an unfiltered, unlimited list.
            /// </summary>
            internal CriteriaGetDefaultBillingRolesForTaskByEngagement(Guid EngagementId, string searchString = "", int maxRecords = 0)
            {
                this.EngagementId = EngagementId;
                SearchString = searchString;
                MaxRecords = maxRecords;
            }
        }
        //Criteria definitions
        [Serializable()]
        protected internal class CriteriaGetBillingRoleByBillingOffice : CPCriteriaBase<CriteriaGetBillingRoleByBillingOffice>
        {
            /// <summary>
            /// The only input the stored procedure receives from this criteria; the currency
            /// argument is fixed in the fetch.
            /// </summary>
            public static readonly PropertyInfo<Guid> BillingOfficeIdProperty= RegisterProperty <Guid>(c => c.BillingOfficeId);
            internal Guid BillingOfficeId
            {
                get{ return ReadProperty(BillingOfficeIdProperty); }
                set { LoadProperty(BillingOfficeIdProperty, value); }
            }

            /// <summary>
            /// Needed so the framework can build the object when the criteria is deserialized.
            /// </summary>
            internal CriteriaGetBillingRoleByBillingOffice() { }

            /// <summary>
            /// Initialize a critiria the Billing Office
            /// </summary>
            /// <param name="billingOfficeId">Billing Office Guid</param>
            internal  CriteriaGetBillingRoleByBillingOffice(Guid billingOfficeId)
            {
                // Stored as given, with no check for an empty Guid.
                this.BillingOfficeId = billingOfficeId;
            }
        }

        /// <summary>
        /// Holds a single office id. A separate criteria type is still needed, because it is the
        /// criteria type that picks the projected-resource fetch overload.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetBillingRolesProjectedResource : CPCriteriaBase<CriteriaGetBillingRolesProjectedResource>
        {
            public static readonly PropertyInfo<Guid> BillingOfficeIdProperty = RegisterProperty<Guid>(c => c.BillingOfficeId);
            internal Guid BillingOfficeId
            {
                get { return ReadProperty(BillingOfficeIdProperty); }
                set { LoadProperty(BillingOfficeIdProperty, value); }
            }

            /// <summary>
            /// Needed so the framework can build the object when the criteria is deserialized.
            /// </summary>
            internal CriteriaGetBillingRolesProjectedResource() { }

            /// <summary>
            /// Initialize a critiria the Billing Office
            /// </summary>
            /// <param name="billingOfficeId">Billing Office Guid</param>
            internal CriteriaGetBillingRolesProjectedResource(Guid billingOfficeId)
            {
                // Stored as given, with no check for an empty Guid.
                this.BillingOfficeId = billingOfficeId;
            }
        }

        /// <summary>
        /// Selects the engagement search fetch, which is not limited by billing office.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaSearchBillingRolesByEngagement : CPCriteriaBase<CriteriaSearchBillingRolesByEngagement>
        {
            /// <summary>
            /// Only the rate rows of this engagement are joined in the search query.
            /// </summary>
            internal static PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            internal Guid EngagementId
            {
                get { return ReadProperty(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }
            /// <summary>
            /// The fetch appends "%" to this text, so it is a prefix match and not a contains
            /// match.
            /// </summary>
            internal static PropertyInfo<String> SearchStringProperty = RegisterProperty<String>(c => c.SearchString);
            internal String SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            /// <summary>
            /// Needed so the framework can build the object when the criteria is deserialized.
            /// </summary>
            internal CriteriaSearchBillingRolesByEngagement()
            {
            }

            /// <summary>
            /// Both values are stored as given; a null search string later becomes the pattern "%",
            /// which matches every role on the engagement.
            /// </summary>
            internal CriteriaSearchBillingRolesByEngagement(Guid EngagementId, String searchString)
            {
                this.EngagementId = EngagementId;
                SearchString = searchString;
            }
        }
    }
}
