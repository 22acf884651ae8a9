/*
 * Loads read-only lists of opportunities keyed by OpportunityId, where each value is a Result
 * holding the display name, the alternate name and an access flag. A static factory wraps its
 * arguments in a criteria object and passes it to the CSLA data portal. The data portal then calls
 * the DataPortal_Fetch overload whose parameter type matches that criteria. Each fetch unlocks the
 * list, turns off change events, runs one SQL text query, adds one pair per row and then locks the
 * list again. One path returns every non-deleted opportunity of a customer, while the other
 * filters by a LIKE pattern and returns at most MaxRecords plus one rows.
 */
using System;
using System.Text;
using System.Data;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Logging;
using Microsoft.Practices.EnterpriseLibrary.Logging;
using Albezo.WebApi.Models;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    [Serializable()]
    public class OpportunityNameValueList : CPNameValueListBase<Guid, OpportunityNameValueList.Result>
    {
        #region Factory Methods
        /// <summary>
        /// Passes no criteria, so the data portal routes the call to the parameterless
        /// DataPortal_Fetch overload.
        /// </summary>
        public static OpportunityNameValueList GetList()
        {
            return DataPortal.Fetch<OpportunityNameValueList>();
        }

        /// <summary>
        /// Returns all non-deleted opportunities of CustomerId. ResourceId does not choose which
        /// rows come back; it only sets each row's OppAccess value.
        /// </summary>
        public static OpportunityNameValueList GetOpportunities(Guid ResourceId, Guid CustomerId)
        {
            return DataPortal.Fetch<OpportunityNameValueList>(new CriteriaGetOpportunities(ResourceId, CustomerId));
        }

        /// <summary>
        /// searchString goes into a LIKE with '|' as the escape character, so the caller supplies
        /// any % wildcards and escapes literal wildcard characters with '|'. Passing Guid.Empty as
        /// CustomerId switches to a search across every customer the resource can reach.
        /// </summary>
        public static OpportunityNameValueList GetOpportunitiesByInputLetter(Guid ResourceId, Guid CustomerId, string searchString, int maxRecords)
        {
            CriteriaGetOpportunitiesByInputLetter criteria = new CriteriaGetOpportunitiesByInputLetter(ResourceId, CustomerId, searchString, maxRecords);
            return DataPortal.Fetch<OpportunityNameValueList>(criteria);
        }

        #endregion

        #region Data Access


        #region queries added for Opportunities

        protected void DataPortal_Fetch()
        {

        }

        /// <summary>
        /// Makes two round trips on the same database object: first it reads the separator setting,
        /// then it runs the opportunity query that uses that separator.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetOpportunities criteria)
        {
            string alternateNameSeparator = String.Empty;
            // Change events stay off and IsReadOnly is lifted while rows are added, because a CSLA
            // name-value list rejects Add while it is read-only. Both settings are restored at the
            // end.
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            var db = CPUtilities.CreateDatabase();
            var sb = new StringBuilder();

            // ExecuteScalar gives null when there are no rows and DBNull for a NULL column.
            // Convert.ToString turns both into an empty string, which makes the SQL CASE fall back
            // to plain Name.
            using (var cmd = CPUtilities.GetSqlStringCommand(db, "SELECT AlternateNameSeparator FROM ServerSettings"))
            {
                alternateNameSeparator = Convert.ToString(db.ExecuteScalar(cmd));
            }
            sb.Append("SELECT OpportunityId, ");
            // Builds the display name. With separator ' / ', Name 'Alpha' and AlternateName 'A1',
            // Name becomes 'Alpha / A1'. An empty separator, or a NULL or empty AlternateName,
            // leaves just Name. AlternateName is still returned raw in its own column.
            sb.Append("CASE WHEN LEN(@AlternateNameSeparator) > 0 AND LEN(ISNULL(AlternateName, '')) > 0 ");
            sb.Append(     "THEN Name + @AlternateNameSeparator + AlternateName ");
            sb.Append(     "ELSE Name END AS Name, AlternateName, CASE WHEN ");
            // OppAccess is 1 only when the resource-to-customer check reports Accessible and the
            // billing office either passes F_AccessCheckBillingOffice or is NULL or the all-zero
            // GUID; otherwise it is 0. Rows that fail the check are still returned, carrying 0.
            sb.Append("( f.Accessible = 0x1 ");
            sb.Append("  AND (BillingOfficeId IS NOT NULL AND dbo.F_AccessCheckBillingOffice(@ResourceId, BillingOfficeId, 0) = 0x1 OR BillingOfficeId IS NULL OR BillingOfficeId = '00000000-0000-0000-0000-000000000000') ");
            sb.Append(") THEN 1 ELSE 0 END AS OppAccess ");
            sb.Append("FROM Opportunity ");
            // CROSS APPLY runs the table function once per opportunity row, and a row for which
            // the function returns nothing is dropped from the result.
            sb.Append("CROSS APPLY FT_AccessCheckResourceToCustomer(@ResourceId1,CustomerId ) f  ");
            sb.Append("WHERE deleted=0 AND CustomerId=@CustomerId ");
            sb.Append("ORDER BY Name, AlternateName");

            using (var cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                // @ResourceId and @ResourceId1 both receive criteria.ResourceId. Each name used in
                // the SQL text needs its own bound parameter, so removing either line leaves a
                // variable undeclared.
                db.AddInParameter(cmd, "@AlternateNameSeparator", DbType.String, alternateNameSeparator);
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
                db.AddInParameter(cmd, "@ResourceId1", DbType.Guid, criteria.ResourceId);
                db.AddInParameter(cmd, "@CustomerId", DbType.Guid, criteria.CustomerId);

                using (var dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while(dr.Read())
                    {
                        // The Result's AltName holds the raw AlternateName, while its Name may
                        // already include the alternate name joined by the separator.
                        this.Add(new NameValuePair(dr.GetGuid("OpportunityId"),
                                                   new Result(dr.GetGuid("OpportunityId"), dr.GetString("Name"), dr.GetString("AlternateName"), dr.GetInt32("OppAccess"))));
                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Both query shapes return at most MaxRecords + 1 rows. For MaxRecords 10, up to 11 rows
        /// come back, so a count above MaxRecords shows the matches were cut off. AltName is left
        /// as string.Empty in this fetch.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetOpportunitiesByInputLetter criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            var db = CPUtilities.CreateDatabase();
            var sb = new StringBuilder();
            // Guid.Empty as CustomerId selects a search over every customer the resource can
            // reach; any other value limits the search to that one customer.
            if (criteria.CustomerId == Guid.Empty)
            {
                // Inaccessible opportunities are filtered out in WHERE here, so OppAccess is the
                // constant 1. Each name carries its customer, so O.FullName 'Deal X' with
                // C.FullName 'Cust Y' gives 'Deal X (Cust Y)'.
                sb.Append("SELECT TOP ( @MaxRecords + 1 ) O.OpportunityId, ");
                sb.Append("O.FullName + ' (' + C.FullName + ')' AS Name, 1 OppAccess ");
                sb.Append("FROM Opportunity O WITH (NOLOCK) ");
                sb.Append("CROSS APPLY FT_AccessCheckResourceToCustomer(@ResourceId, O.CustomerId) f  ");
                sb.Append("INNER JOIN Customer C WITH (NOLOCK) ON O.CustomerId = C.CustomerId ");
                sb.Append("WHERE O.deleted = 0x0 ");
                sb.Append("      AND f.Accessible = 1 ");
                // Matches the caller's pattern against either Name or AlternateName. No % is
                // appended, so 'Al%' is a prefix search while 'Al' needs an exact match.
                sb.Append("      AND (O.Name LIKE @SearchString ESCAPE '|' OR O.AlternateName LIKE @SearchString ESCAPE '|') ");
                sb.Append("      AND (BillingOfficeId IS NOT NULL AND dbo.F_AccessCheckBillingOffice(@ResourceId, BillingOfficeId, 0) = 0x1 OR BillingOfficeId IS NULL) ");
                sb.Append("ORDER BY Name");
            }
            else
            {
                // In the customer-scoped shape, rows are not removed for missing access. OppAccess
                // is computed per row as in the other fetch, and Name is FullName without a
                // customer suffix.
                sb.Append("SELECT TOP ( @MaxRecords + 1 ) OpportunityId, ");
                sb.Append("FullName AS Name, CASE WHEN ");
                sb.Append("( f.Accessible = 0x1 ");
                sb.Append("  AND (BillingOfficeId IS NOT NULL AND dbo.F_AccessCheckBillingOffice(@ResourceId, BillingOfficeId, 0) = 0x1 OR BillingOfficeId IS NULL OR BillingOfficeId = '00000000-0000-0000-0000-000000000000') ");					
                sb.Append(") THEN 1 ELSE 0 END AS OppAccess ");
                sb.Append("FROM Opportunity ");
                sb.Append("CROSS APPLY FT_AccessCheckResourceToCustomer(@ResourceId,CustomerId ) f  ");
                sb.Append("WHERE deleted=0 AND CustomerId=@CustomerId ");
                sb.Append("      AND (Name LIKE @SearchString ESCAPE '|' OR AlternateName LIKE @SearchString ESCAPE '|') ");
                sb.Append("ORDER BY Name");
            }

            using (var cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                // @ResourceId feeds both the table function and the billing-office check, so one
                // parameter serves both uses.
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
                db.AddInParameter(cmd, "@CustomerId", DbType.Guid, criteria.CustomerId);
                db.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
                db.AddInParameter(cmd, "@SearchString", DbType.String, criteria.SearchString);

                using (var dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while(dr.Read())
                    {
                        this.Add(new NameValuePair(dr.GetGuid("OpportunityId"),
                                                   new Result(dr.GetGuid("OpportunityId"), dr.GetString("Name"), string.Empty, dr.GetInt32("OppAccess"))));
                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        #endregion

        #endregion

        /// <summary>
        /// This is the class that holds the Opportunity data
        /// </summary>
        [Serializable()]
        public class Result : CPReadOnlyBase<Result>
        {

            #region Domain logic


            /// <summary>
            /// Values are set only through the private setters, which use LoadProperty.
            /// LoadProperty stores a value without running CSLA authorization or rules, so a Result
            /// does not change after construction.
            /// </summary>
            public Guid OpportunityId
            {
                get { return GetProperty(OpportunityIdProperty); }
                private set { LoadProperty(OpportunityIdProperty, value); }
            }

            public string Name
            {
                get { return GetProperty(NameProperty); }
                private set { LoadProperty(NameProperty, value); }
            }
            public string AltName
            {
                get { return GetProperty(AltNameProperty); }
                private set { LoadProperty(AltNameProperty, value); }
            }
            /// <summary>
            /// Holds 1 when the fetch query found the resource may use the opportunity, and 0
            /// otherwise.
            /// </summary>
            public int OppAccess
            {
                get { return GetProperty(OppAccessProperty); }
                private set { LoadProperty(OppAccessProperty, value); }
            }
            #endregion

            #region Factory Methods
            public Result() { }

            /// <summary>
            /// Called from the fetch loops with the values read from each row.
            /// </summary>
            public Result(Guid opportunityId, string name, string altName, int oppAccess)
            {
                OpportunityId = opportunityId;
                Name = name;
                AltName = altName;
                OppAccess = oppAccess;
            }
            #endregion

            #region Properties Definitions
            /// <summary>
            /// These registered PropertyInfo fields are the keys under which CSLA stores each
            /// property value, so each property must point at its own field.
            /// </summary>
            public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(c => c.OpportunityId);
            public static readonly PropertyInfo<string> NameProperty = RegisterProperty<string>(c => c.Name);
            public static readonly PropertyInfo<string> AltNameProperty = RegisterProperty<string>(c => c.AltName);
            public static readonly PropertyInfo<int> OppAccessProperty = RegisterProperty<int>(c => c.OppAccess);
            #endregion
        }

        #region Criteria
        /// <summary>
        /// Carries ResourceId and CustomerId across the data portal. Its type selects the fetch
        /// overload that flags access per row instead of filtering rows out.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetOpportunities : CPCriteriaBase<CriteriaGetOpportunities>
        {
            #region Properties

            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);
            internal Guid CustomerId
            {
                get { return ReadProperty(CustomerIdProperty); }
                set { LoadProperty(CustomerIdProperty, value); }
            }
            #endregion

            #region Factory Methods
            internal CriteriaGetOpportunities() { }

            internal CriteriaGetOpportunities(Guid ResourceId, Guid CustomerId)
            {
                this.ResourceId = ResourceId;
                this.CustomerId = CustomerId;
            }
            #endregion
        }

        /// <summary>
        /// Its type routes fetches to the LIKE search overload. SearchString and MaxRecords reach
        /// the SQL unchanged.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetOpportunitiesByInputLetter : CPCriteriaBase<CriteriaGetOpportunitiesByInputLetter>
        {
            #region Properties

            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);
            internal Guid CustomerId
            {
                get { return ReadProperty(CustomerIdProperty); }
                set { LoadProperty(CustomerIdProperty, value); }
            }

            public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            public static readonly PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);
            internal int MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }
            #endregion

            #region Factory Methods
            internal CriteriaGetOpportunitiesByInputLetter() { }

            internal CriteriaGetOpportunitiesByInputLetter(Guid ResourceId, Guid CustomerId, string searchString, int maxRecords)
            {
                this.ResourceId = ResourceId;
                this.CustomerId = CustomerId;
                this.SearchString = searchString;
                this.MaxRecords = maxRecords;
            }
            #endregion
        }
        #endregion
    }
}
