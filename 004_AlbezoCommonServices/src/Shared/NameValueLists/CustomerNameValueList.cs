/*
 * Loads read-only lists of Guid keys and display names from SQL Server, mostly customers, for
 * lookups and type-ahead searches. Each public static method wraps its arguments in a nested
 * criteria object and calls DataPortal.Fetch. CSLA then runs the DataPortal_Fetch overload whose
 * parameter type matches that object, or the parameterless overload when no criteria is given.
 * Every fetch except the request-template one first reads the alternate-name separator from
 * ServerSettingsInfo in the CSLA global context. Each then unlocks the list, runs parameterized
 * SQL, adds one NameValuePair per row, disposes the connection and locks the list again. Search
 * fetches cap rows with TOP and match patterns using '|' as the LIKE escape character.
 */
using System;
using System.Data;
using System.Text;
using Albezo.CommonServices.Shared;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.Common;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Name-value list of customers.
    /// </summary>
    [Serializable()]
    public class CustomerNameValueList : CPNameValueListBase<Guid, String>
    {
        #region Static Methods

        /// <summary>
        /// Retrieves the name-value pair of the specified customer.
        /// </summary>
        /// <param name="customerId">The customer to retrieve</param>
        /// <returns>Returns a customer name value list object</returns>
        public static CustomerNameValueList GetCustomer(Guid customerId)
        {
            // CriteriaGetCustomer selects the first DataPortal_Fetch overload below. That query
            // filters only on CustomerId, so an id with no Customer row gives an empty list, and a
            // deleted customer is still returned.
            return DataPortal.Fetch<CustomerNameValueList>(new CriteriaGetCustomer(customerId));
        }

        /// <summary>
        /// Retrieves a collection of Customer for the specified filter.
        /// </summary>
        /// <param name="searchString">Customer search filter</param>
        /// <returns></returns>
        public static CustomerNameValueList GetCustomersByInputLetter(Guid resourceId, bool hasVPJFeature,
             String searchString, int maxRecords)
        {
            // The resource, the search string and hasVPJFeature all feed one SQL statement;
            // hasVPJFeature only switches which membership rules the second half of its union
            // applies. maxRecords is an int here, while the sibling searches take a short, and the
            // result can hold maxRecords + 1 pairs.
            return DataPortal.Fetch<CustomerNameValueList>(new CriteriaGetCustomersByInputLetter(resourceId, hasVPJFeature, searchString, maxRecords));
        }	//	End of method GetCustomersByInputLetter

        /// <summary>
        /// Prefix search over customers the resource can access. Unlike the other searches, its
        /// fetch returns at most maxRecords pairs, with no extra row.
        /// </summary>
        public static CustomerNameValueList GetContactCustomersByInputLetter(Guid resourceId, String searchString, int maxRecords)
        {
            return DataPortal.Fetch<CustomerNameValueList>(new CriteriaGetContactCustomersByInputLetter(resourceId, searchString, maxRecords));
        }

        /// <summary>
        /// The fetch uses searchString as the whole LIKE pattern and appends no '%', so the caller
        /// supplies any wildcard. For example, 'Ac%' finds names beginning with Ac, while 'Ac'
        /// finds only names equal to Ac. Up to maxRecords + 1 pairs come back.
        /// </summary>
        public static CustomerNameValueList GetEngagementCustomersByInputLetter(Guid resourceId, String searchString, short maxRecords)
        {
            return DataPortal.Fetch<CustomerNameValueList>(new CriteriaGetEngagementCustomersByInputLetter(resourceId, searchString, maxRecords));
        }

        /// <summary>
        /// Its fetch appends '%' itself, so searchString is matched as a prefix of the name,
        /// alternate name or user-defined id; the result holds up to maxRecords + 1 pairs.
        /// </summary>
        public static CustomerNameValueList GetCampaignCustomersByInputLetter(Guid resourceId, String searchString, short maxRecords)
        {
            return DataPortal.Fetch<CustomerNameValueList>(new CriteriaGetCampaignCustomersByInputLetter(resourceId, searchString, maxRecords));
        }

        /// <summary>
        /// Retrieves a collection of Customer for the specified filter.
        /// </summary>
        /// <param name="searchString">Customer search filter</param>
        /// <returns></returns>
        public static CustomerNameValueList GetEngagementWorkPerformedForByInputLetter(Guid resourceId,
                                    String searchString, short maxRecords)
        {
            // Follows the same pattern rules as the engagement-customer search, but access is
            // decided by the customer access function rather than by billing offices.
            return DataPortal.Fetch<CustomerNameValueList>(new CriteriaGetEngagementWorkPerformedForByInputLetter(resourceId, searchString, maxRecords));
        }	//	End of method GetEngagementWorkPerformedForByInputLetter

        /// <summary>
        /// Retrieves a collection of account types for the specified filter.
        /// </summary>
        /// <param name="searchString">Customer search filter</param>
        /// <returns></returns>
        public static CustomerNameValueList GetAccountType(string searchString)
        {
            // The returned pairs hold account type codes and descriptions rather than customers.
            // searchString must be non-null, since the fetch reads its Length, and an empty one
            // lists every non-deleted account type.
            return DataPortal.Fetch<CustomerNameValueList>(new CriteriaGetAccountType(searchString));
        }	//	End of method GetAccountType

        /// <summary>
        /// accountType is compared with Customer.AccountType. searchString must be non-null, and
        /// when it is empty every non-deleted customer of that type is returned.
        /// </summary>
        public static CustomerNameValueList GetCustomerByAccountType(Guid accountType, string searchString)
        {
            return DataPortal.Fetch<CustomerNameValueList>(new CriteriaGetCustomerByAccountType(accountType, searchString));
        }

        /// <summary>
        /// Customers come back only if they are qualified and linked to the contact through a
        /// non-deleted contact row and at least one non-deleted engagement.
        /// </summary>
        public static CustomerNameValueList GetCustomerByContact(Guid contactId)
        {
            return DataPortal.Fetch<CustomerNameValueList>(new CriteriaGetCustomerByContact(contactId));
        }

        /// <summary>
        /// Looks up the customer through the project's CustomerId; neither row's deleted flag is
        /// checked.
        /// </summary>
        public static CustomerNameValueList GetCustomerByProject(Guid projectId)
        {
            return DataPortal.Fetch<CustomerNameValueList>(new CriteriaGetCustomerByProject(projectId));
        }

        public static CustomerNameValueList GetRequestTemplateCustomerSelected(Guid requestTemplateId)
        {
            // CSLA's generic SingleCriteria carries the template id, and the data portal matches
            // it to the SingleCriteria overload. The resulting pairs carry assignment ids with
            // blank text, so only the keys are meaningful.
            return DataPortal.Fetch<CustomerNameValueList>(new SingleCriteria<CustomerNameValueList, Guid>(requestTemplateId));
        }

        public static CustomerNameValueList GetExpenseCustomerByResource(Guid resourceId,
            string searchString,
            short maxRecords,
            bool newExpense)
        {
            // The four values travel in one criteria object. newExpense adds a filter on the
            // projects that the expensable-projects function marks as enabled, and the name search
            // matches anywhere in the customer's full name.
            return DataPortal.Fetch<CustomerNameValueList>(new CriteriaGetExpenseCustomerByResource(resourceId,
                searchString,
                maxRecords,
                newExpense
                ));
        }

        public static CustomerNameValueList GetInvoiceCustomerByResource(Guid resourceId,
            string searchString,
            short maxRecords)
        {
            // Lists customers with billable, non-deleted engagements that pass billing office,
            // availability and split-billing checks. searchString is the whole pattern, with no
            // '%' added.
            return DataPortal.Fetch<CustomerNameValueList>(new CriteriaGetInvoiceCustomerByResource(resourceId,
                searchString,
                maxRecords
                ));
        }

        public static CustomerNameValueList GetMaterialCustomersByInputLetter(Guid resourceId, string searchString, short maxRecords)
        {
            // Restricts the list to customers of non-deleted projects that the resource manages,
            // co-manages or has been made available to. The last of these paths also requires the
            // resource to hold the feature checked inside the query.
            return DataPortal.Fetch<CustomerNameValueList>(new CriteriaGetMaterialCustomersByInputLetter(resourceId, searchString, maxRecords));
        }

        public static CustomerNameValueList GetResourceRequestCustomers(Guid resourceId, string searchString, short maxRecords)
        {
            // All filtering happens in a database table function; this method only passes the
            // resource, the search text, the separator and maxRecords + 1 to it.
            return DataPortal.Fetch<CustomerNameValueList>(new CriteriaGetResourceRequestCustomersByInputLetter(resourceId, searchString, maxRecords));
        }

        public static CustomerNameValueList GetCustomers()
        {
            // With no criteria, the data portal runs the parameterless fetch. That fetch loads
            // every non-deleted customer with no row limit, so the list grows with the Customer
            // table.
            return DataPortal.Fetch<CustomerNameValueList>();
        }

        #endregion

        #region DataAccess & DataPortal

        #region DAO

        /// <summary>
        /// Load Name-Value list for the customers based on Customer filter.
        /// </summary>
        /// <param name="criteria">filter criteria</param>
        protected void DataPortal_Fetch(CriteriaGetCustomer criteria)
        {
            // The alternate-name separator comes from this settings object, so ServerSettingsInfo
            // must already be stored in the CSLA global context under this key. The same lookup
            // opens nearly every fetch below.
            ServerSettingsInfo GlobalInfo = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];
            this.RaiseListChangedEvents = false;	// Avoid refreshing the list 
            this.IsReadOnly = false;				// Avoid throwning exception when adding

            // Each fetch creates its own database and command through CPUtilities and releases
            // both before returning, so no connection outlives the call.
            SqlDatabase db = CPUtilities.CreateDatabase();
            var sb = new StringBuilder();
            sb.Append("SELECT CustomerId, ");
            // Name and the left-trimmed AlternateName are joined with the separator only when the
            // alternate name has non-blank text and the separator is non-empty. For example, Name
            // 'Acme', AlternateName '  ACM' and separator ' - ' give 'Acme - ACM', while a null or
            // all-space alternate name gives 'Acme'. The same expression recurs in most queries
            // below.
            sb.Append("       CASE  ");
            sb.Append("         WHEN Len(Ltrim(Isnull(AlternateName,''))) > 0 ");
            sb.Append("              AND @NameSep <> '' THEN Name ");
            sb.Append("                                        + @NameSep ");
            sb.Append("                                        + Ltrim(AlternateName) ");
            sb.Append("         ELSE Name ");
            sb.Append("       END Name ");
            // NOLOCK reads without taking shared locks, so a row from an uncommitted transaction
            // may be listed; most table reads in this class use the hint.
            sb.Append("FROM   Customer WITH (NOLOCK) ");
            // There is no Deleted filter, so a deleted customer still resolves to its name.
            sb.Append("WHERE  CustomerId = @CustomerId");

            using (var cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                //Input Parameters
                db.AddInParameter(cmd, "@CustomerId", DbType.Guid, criteria.CustomerId);
                // Every parameter named in the SQL text must be added here; one left out makes
                // execution fail with an undeclared variable.
                db.AddInParameter(cmd, "@NameSep", DbType.String, GlobalInfo.AlternateNameSeparator);

                // The wrapper reads columns by name, and the using block closes the reader before
                // the connection is disposed below; one pair is added per row, in query order.
                using (var dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {
                        Add(new NameValuePair(dr.GetGuid("CustomerId"), dr.GetString("Name")));
                    }
                }
                // Disposing a DbCommand does not dispose its connection, so the connection is
                // disposed here explicitly while cmd is still in scope.
                cmd.Connection.Dispose();
            }
            // The list is locked again and change events re-enabled only after all rows are added.
            // There is no try/finally, so if the query throws, the exception leaves
            // DataPortal.Fetch and the caller gets no list.
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Loads the customers matching the search string that the resource can request work for
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetCustomersByInputLetter criteria)
        {
            #region Parameters

            ServerSettingsInfo GlobalInfo = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];

            #endregion	//	End of Parameters Region

            this.RaiseListChangedEvents = false;	// Avoid refreshing the list 
            this.IsReadOnly = false;				// Avoid throwning exception when adding

            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder();

            // DISTINCT TOP applies to the outer select over the unioned derived table. Duplicates
            // are removed, rows are ordered by Name, and then MaxRecords + 1 are kept; for
            // example, MaxRecords 10 keeps at most 11 pairs. This fetch adds the 1 in SQL, whereas
            // most other searches add it in C#.
            sb.Append("SELECT   DISTINCT TOP ( @MaxRecords ");
            sb.Append("                          + 1 ) * ");
            sb.Append("FROM     (SELECT c.CustomerId AS CustomerId, ");
            sb.Append("                 CASE  ");
            sb.Append("                   WHEN Len(Ltrim(Isnull(c.AlternateName,''))) > 0 ");
            sb.Append("                        AND @NameSep <> '' THEN c.Name ");
            sb.Append("                                                  + @NameSep ");
            sb.Append("                                                  + Ltrim(c.AlternateName) ");
            sb.Append("                   ELSE c.Name ");
            sb.Append("                 END Name ");
            sb.Append("          FROM   Customer c WITH (NOLOCK) ");
            // The first half joins each customer to its engagements, so one customer can yield
            // several rows until DISTINCT folds them.
            sb.Append("          INNER JOIN Engagement en WITH (NOLOCK) ON c.CustomerId = en.CustomerId ");
            // CROSS APPLY removes an engagement row when the access function returns no row, and
            // the WHERE then keeps only rows whose Accessible bit is 1.
            sb.Append("          CROSS APPLY FT_AccessCheckResourceToEngagement(@ResourceId,en.EngagementId) f ");
            sb.Append("          WHERE  f.Accessible = 0x1 ");
            // The billing rule must belong to this customer and to this same engagement, and must
            // be non-deleted and available to enterprise. A rule on another engagement of the same
            // customer does not count.
            sb.Append("                 AND EXISTS (SELECT TOP 1 n.deleted ");
            sb.Append("                             FROM   EngRequestBillingRule n WITH (NOLOCK) ");
            sb.Append("                             WHERE  c.CustomerId = n.CustomerId ");
            sb.Append("                                    AND n.Deleted = 0x0 ");
            sb.Append("                                    AND n.AvailToEnterprise = 0x1 ");
            sb.Append("                                    AND n.engagementid = en.engagementid) ");
            // Both the customer and the engagement must be reachable by the resource, either
            // through an explicit AvailableTo row for @ResourceId or through their AvailableToAll
            // flag.
            sb.Append("                 AND (EXISTS (SELECT TOP 1 ca.CustomerId ");
            sb.Append("                              FROM   CustomerAvailableTo ca WITH (NOLOCK) ");
            sb.Append("                              WHERE  c.CustomerId = ca.CustomerId ");
            sb.Append("                                     AND ca.ResourceId = @ResourceId) ");
            sb.Append("                       OR c.AvailableToAll = 0x1) ");
            sb.Append("                 AND c.qualified = 0x1 ");
            sb.Append("                 AND c.deleted = 0x0 ");
            sb.Append("                 AND (EXISTS (SELECT TOP 1 ea.EngagementId ");
            sb.Append("                              FROM   EngagementAvailableTo ea WITH (NOLOCK) ");
            sb.Append("                              WHERE  en.EngagementId = ea.EngagementId ");
            sb.Append("                                     AND ea.ResourceId = @ResourceId) ");
            sb.Append("                       OR en.AvailableToAll = 0x1) ");
            sb.Append("                 AND en.deleted = 0x0 ");
            // Each field is matched as a prefix: '%' is appended and '|' is the escape character,
            // so a caller wanting a literal % or _ writes |% or |_. For example, 'AB|_' finds
            // names starting with 'AB_'. A match on any one of the three fields is enough.
            sb.Append("                 AND ((c.Name IS NOT NULL  ");
            sb.Append("                       AND c.Name LIKE @SearchString + '%' ESCAPE '|') ");
            sb.Append("                       OR (c.AlternateName IS NOT NULL  ");
            sb.Append("                           AND c.AlternateName LIKE @SearchString + '%' ESCAPE '|') ");
            sb.Append("                       OR (c.UserDefinedCustomerId IS NOT NULL  ");
            sb.Append("                           AND c.UserDefinedCustomerId LIKE @SearchString + '%' ESCAPE '|')) ");
            // A null mainEngagementId is replaced by the very literal it is compared with, so
            // engagements with no main engagement pass, along with any whose stored value equals
            // that literal.
            sb.Append("                 AND Isnull(en.mainEngagementId,'{00000000-0000-0000-0000-000000000000}') = '{00000000-0000-0000-0000-000000000000}' ");
            // UNION drops rows that both halves produce; the outer DISTINCT would remove them
            // anyway.
            sb.Append("          UNION  ");
            // The two branches below differ only in two extra membership arms in the VPJ form,
            // which admit projects through billing office co-management. A change to a shared
            // condition must be made in both branches to keep them in step.
            if (criteria.HasVPJFeature)//with vpj feature flag
            {
                sb.Append("      SELECT DISTINCT c.CustomerId AS CustomerId, ");
                sb.Append("                      CASE  ");
                sb.Append("                        WHEN Len(Ltrim(Isnull(c.AlternateName,''))) > 0 ");
                sb.Append("                          AND @NameSep <> '' THEN c.Name ");
                sb.Append("                                                  + @NameSep ");
                sb.Append("                                                  + Ltrim(c.AlternateName) ");
                sb.Append("                        ELSE c.Name ");
                sb.Append("                      END Name ");
                sb.Append("      FROM   Customer c WITH (NOLOCK) ");
                // This half starts from projects rather than engagements. Only non-deleted
                // projects with ProjectStatus 'A', under non-deleted engagements, contribute.
                sb.Append("      INNER JOIN Project p WITH (NOLOCK) ON c.CustomerId = p.CustomerId AND p.ProjectStatus = 'A' AND p.Deleted = 0x0 ");
                sb.Append("      INNER JOIN Engagement en WITH (NOLOCK) ON p.EngagementId = en.EngagementId AND en.Deleted = 0x0 ");
                // FT_IsReqAvail runs once per engagement with its HelpDeskId. CROSS APPLY drops
                // rows for which it returns nothing, even when AllowHDOverride = 1 makes its
                // Accessible value irrelevant.
                sb.Append("      CROSS APPLY FT_IsReqAvail(@ResourceId, NULL, en.HelpDeskId, NULL, 1) f ");
                // This half appends no '%', so the search string as passed is the whole pattern
                // here, while the first half treats it as a prefix. A string without wildcards
                // matches this half only on equal values.
                sb.Append("      WHERE  ((c.Name IS NOT NULL AND c.Name LIKE @SearchString ESCAPE '|') ");
                sb.Append("                OR (c.AlternateName IS NOT NULL  ");
                sb.Append("                    AND c.AlternateName LIKE @SearchString ESCAPE '|') ");
                sb.Append("                OR (c.UserDefinedCustomerId IS NOT NULL  ");
                sb.Append("                    AND c.UserDefinedCustomerId LIKE @SearchString ESCAPE '|')) ");
                // EXISTS only tests whether some arm returns a row, so the column each arm selects
                // does not matter; the resource qualifies through any one membership path.
                sb.Append("               AND EXISTS (SELECT mm.projectid ");
                sb.Append("                           FROM   managemember mm WITH (NOLOCK) ");
                sb.Append("                           WHERE  mm.ProjectId = P.ProjectId ");
                sb.Append("                                  AND mm.resourceid = @ResourceId ");
                sb.Append("                           UNION  ");
                sb.Append("                           SELECT cmm.projectid ");
                sb.Append("                           FROM   comanagemember cmm WITH (NOLOCK) ");
                sb.Append("                           WHERE  cmm.ProjectId = P.ProjectId ");
                sb.Append("                                  AND cmm.resourceid = @ResourceId ");
                sb.Append("                           UNION  ");
                sb.Append("                           SELECT pat.projectid ");
                sb.Append("                           FROM   ProjectAvailableTo pat WITH (NOLOCK) ");
                sb.Append("                           WHERE  pat.ProjectId = P.ProjectId ");
                sb.Append("                                  AND pat.resourceid = @ResourceId ");
                sb.Append("                           UNION  ");
                sb.Append("                           SELECT p.projectid ");
                // These VPJ-only arms tie the resource to the engagement's billing office through
                // a non-historical WorkgroupMember row. The resource qualifies either by being
                // listed as a co-manager resource or by belonging to a co-manager workgroup.
                sb.Append("                           FROM   BoComanageres bo WITH (NOLOCK) ");
                sb.Append("                                  INNER JOIN WorkgroupMember wm WITH (NOLOCK) ");
                sb.Append("                                    ON wm.Resourceid = bo.Resourceid ");
                sb.Append("                                       AND wm.Historical = 0x0 ");
                sb.Append("                           WHERE  bo.BillingofficeId = en.BillingofficeId ");
                sb.Append("                                  AND wm.ResourceId = @ResourceId ");
                sb.Append("                           UNION  ");
                sb.Append("                           SELECT p.projectid ");
                sb.Append("                           FROM   BoComanagewkgrp bow WITH (NOLOCK) ");
                sb.Append("                                  INNER JOIN WorkgroupMember wm WITH (NOLOCK) ");
                sb.Append("                                    ON wm.WorkgroupId = bow.WorkgroupId ");
                sb.Append("                                       AND wm.Historical = 0x0 ");
                sb.Append("                           WHERE  bow.BillingofficeId = en.BillingofficeId ");
                sb.Append("                                  AND wm.ResourceId = @ResourceId ");
                sb.Append("                           UNION  ");
                sb.Append("                           SELECT p.projectid ");
                // A task assignment counts only when both the assignment and its task are neither
                // deleted nor locked.
                sb.Append("                           FROM   taskassignment ta WITH (NOLOCK), ");
                sb.Append("                                  tasks t WITH (NOLOCK) ");
                sb.Append("                           WHERE  ta.ProjectId = P.ProjectId ");
                sb.Append("                                  AND ta.resourceid = @ResourceId ");
                sb.Append("                                  AND ta.taskid = t.taskid ");
                sb.Append("                                  AND t.deleted = 0x0 ");
                sb.Append("                                  AND t.locked = 0x0 ");
                sb.Append("                                  AND ta.Deleted = 0x0 ");
                sb.Append("                                  AND ta.locked = 0x0) ");
                // An engagement passes when AllowHDOverride is 1, or when it is 0, has a
                // HelpdeskId and FT_IsReqAvail reports Accessible above 0. Any other value of
                // AllowHDOverride, including null, excludes it.
                sb.Append("             AND (en.AllowHDOverride = 1 ");
                sb.Append("                   OR (en.AllowHDOverride = 0 ");
                sb.Append("                       AND en.HelpdeskId IS NOT NULL ");
                sb.Append("                       AND f.Accessible > 0)) ");
                // The engagement must own at least one non-deleted billing rule available to
                // enterprise. Unlike the first half, the rule does not have to name this customer.
                sb.Append("             AND en.EngagementId IN (SELECT DISTINCT EngagementId FROM EngRequestBillingRule WITH (NOLOCK) WHERE Deleted = 0 AND AvailToEnterprise = 1) ");
            }
            else
            {
                // Non-VPJ form: the same query without the two billing office arms.
                sb.Append("      SELECT DISTINCT c.CustomerId AS CustomerId, ");
                sb.Append("                      CASE  ");
                sb.Append("                        WHEN Len(Ltrim(Isnull(c.AlternateName,''))) > 0 ");
                sb.Append("                          AND @NameSep <> '' THEN c.Name ");
                sb.Append("                                                  + @NameSep ");
                sb.Append("                                                  + Ltrim(c.AlternateName) ");
                sb.Append("                        ELSE c.Name ");
                sb.Append("                      END Name ");
                sb.Append("      FROM   Customer c WITH (NOLOCK) ");
                sb.Append("      INNER JOIN Project p WITH (NOLOCK) ON c.CustomerId = p.CustomerId AND p.ProjectStatus = 'A' AND p.Deleted = 0x0 ");
                sb.Append("      INNER JOIN Engagement en WITH (NOLOCK) ON p.EngagementId = en.EngagementId AND en.Deleted = 0x0 ");
                sb.Append("      CROSS APPLY FT_IsReqAvail(@ResourceId, NULL, en.HelpDeskId, NULL, 1) f ");
                sb.Append("      WHERE  ((c.Name IS NOT NULL AND c.Name LIKE @SearchString ESCAPE '|') ");
                sb.Append("                OR (c.AlternateName IS NOT NULL  ");
                sb.Append("                    AND c.AlternateName LIKE @SearchString ESCAPE '|') ");
                sb.Append("                OR (c.UserDefinedCustomerId IS NOT NULL  ");
                sb.Append("                    AND c.UserDefinedCustomerId LIKE @SearchString ESCAPE '|')) ");
                sb.Append("               AND EXISTS (SELECT mm.projectid ");
                sb.Append("                           FROM   managemember mm WITH (NOLOCK) ");
                sb.Append("                           WHERE  mm.ProjectId = P.ProjectId ");
                sb.Append("                                  AND mm.resourceid = @ResourceId ");
                sb.Append("                           UNION  ");
                sb.Append("                           SELECT cmm.projectid ");
                sb.Append("                           FROM   comanagemember cmm WITH (NOLOCK) ");
                sb.Append("                           WHERE  cmm.ProjectId = P.ProjectId ");
                sb.Append("                                  AND cmm.resourceid = @ResourceId ");
                sb.Append("                           UNION  ");
                sb.Append("                           SELECT pat.projectid ");
                sb.Append("                           FROM   ProjectAvailableTo pat WITH (NOLOCK) ");
                sb.Append("                           WHERE  pat.ProjectId = P.ProjectId ");
                sb.Append("                                  AND pat.resourceid = @ResourceId ");
                sb.Append("                           UNION  ");
                sb.Append("                           SELECT p.projectid ");
                sb.Append("                           FROM   taskassignment ta WITH (NOLOCK), ");
                sb.Append("                                  tasks t WITH (NOLOCK) ");
                sb.Append("                           WHERE  ta.ProjectId = P.ProjectId ");
                sb.Append("                                  AND ta.resourceid = @ResourceId ");
                sb.Append("                                  AND ta.taskid = t.taskid ");
                sb.Append("                                  AND t.deleted = 0x0 ");
                sb.Append("                                  AND t.locked = 0x0 ");
                sb.Append("                                  AND ta.Deleted = 0x0 ");
                sb.Append("                                  AND ta.locked = 0x0) ");
                sb.Append("             AND (en.AllowHDOverride = 1 ");
                sb.Append("                   OR (en.AllowHDOverride = 0 ");
                sb.Append("                       AND en.HelpdeskId IS NOT NULL ");
                sb.Append("                       AND f.Accessible > 0)) ");
                sb.Append("             AND en.EngagementId IN (SELECT DISTINCT EngagementId FROM EngRequestBillingRule WITH (NOLOCK) WHERE Deleted = 0 AND AvailToEnterprise = 1) ");
            }

            // SQL Server requires the derived table to have an alias. The outer ORDER BY sorts on
            // the displayed Name, so the separator and alternate name take part in the order.
            sb.Append("        ) AS x ");
            sb.Append("ORDER BY Name");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
                // The search string is bound unchanged; any escaping of wildcards with '|' must
                // already be in it.
                db.AddInParameter(cmd, "@SearchString", DbType.String, criteria.SearchString);
                db.AddInParameter(cmd, "@NameSep", DbType.String, GlobalInfo.AlternateNameSeparator);
                // MaxRecords is bound as Int32, and the + 1 happens inside the SQL.
                db.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (reader.Read())
                    {
                        this.Add(new NameValuePair(reader.GetGuid("CustomerId"), reader.GetString("Name")));
                    }
                }
                cmd.Connection.Dispose();
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }	// End of method DataPortal_Fetch			

        /// <summary>
        /// Loads the customers matching the search string that the resource can access for contacts
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetContactCustomersByInputLetter criteria)
        {
            #region Parameters

            ServerSettingsInfo GlobalInfo = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];

            #endregion	//	End of Parameters Region

            this.RaiseListChangedEvents = false;	// Avoid refreshing the list 
            this.IsReadOnly = false;				// Avoid throwning exception when adding

            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder();

            // TOP uses MaxRecords unchanged, so this search returns at most MaxRecords pairs, one
            // fewer than the +1 searches give for the same argument. ORDER BY Name decides which
            // rows are kept when more match.
            sb.Append("SELECT DISTINCT top (@MaxRecords)  c.CustomerId AS CustomerId, ");
            sb.Append("    CASE  ");
            sb.Append("        WHEN Len(Ltrim(Isnull(c.AlternateName,''))) > 0 ");
            sb.Append("            AND @NameSep <> '' THEN c.Name ");
            sb.Append("                                    + @NameSep ");
            sb.Append("                                    + Ltrim(c.AlternateName) ");
            sb.Append("    ELSE c.Name ");
            sb.Append("    END Name ");
            sb.Append("FROM Customer c WITH (NOLOCK) ");
            // The customer access function decides visibility per customer; a customer for which
            // it returns no row, or a row whose Accessible is not 1, is dropped.
            sb.Append("CROSS APPLY FT_AccessCheckResourceToCustomer(@ResourceId ,c.CustomerId) f  ");
            sb.Append("WHERE f.Accessible = 0x1 ");
            // On top of the access check, the resource must have created the customer or be listed
            // in CustomerAvailableTo, or the customer must be available to all.
            sb.Append("AND (c.CreatedBy = @ResourceId OR c.AvailableToAll = 0x1 OR ");
            sb.Append("(EXISTS(SELECT top 1 1 FROM CustomerAvailableTo CA WITH (NOLOCK)WHERE CA.ResourceId = @ResourceId AND CA.CustomerId = C.CustomerId))) ");
            sb.Append("AND c.Deleted = 0x0 ");
            // Prefix match on three fields. A NULL field simply fails its LIKE, so no IS NOT NULL
            // guard is needed for the OR to work.
            sb.Append("AND (C.Name like @SearchString + '%'  ESCAPE '|'OR ");
            sb.Append("C.AlternateName like @SearchString + '%'  ESCAPE '|'");
            sb.Append("or c.UserdefinedCustomerId like @SearchString + '%' ESCAPE '|') ");
            sb.Append("ORDER BY Name ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
                db.AddInParameter(cmd, "@SearchString", DbType.String, criteria.SearchString);
                // Bound as Int32 with no adjustment, to match the plain TOP above.
                db.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
                db.AddInParameter(cmd, "@NameSep", DbType.String, GlobalInfo.AlternateNameSeparator);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (reader.Read())
                    {
                        this.Add(new NameValuePair(reader.GetGuid("CustomerId"), reader.GetString("Name")));
                    }
                }
                cmd.Connection.Dispose();
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }	// End of method DataPortal_Fetch

        /// <summary>
        /// Loads the customers matching the search string that allow engagements
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetEngagementCustomersByInputLetter criteria)
        {
            #region Parameters

            ServerSettingsInfo GlobalInfo = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];

            #endregion	//	End of Parameters Region

            this.RaiseListChangedEvents = false;	// Avoid refreshing the list 
            this.IsReadOnly = false;				// Avoid throwning exception when adding

            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder();

            // TOP reads @MaxRecords, which is bound below as MaxRecords + 1; for example, a
            // MaxRecords of 25 allows 26 pairs.
            sb.Append("SELECT DISTINCT top (@MaxRecords)  c.CustomerId AS CustomerId, ");
            sb.Append("    CASE  ");
            sb.Append("        WHEN Len(Ltrim(Isnull(c.AlternateName,''))) > 0 ");
            sb.Append("            AND @NameSep <> '' THEN c.Name ");
            sb.Append("                                + @NameSep ");
            sb.Append("                                + Ltrim(c.AlternateName) ");
            sb.Append("    ELSE c.Name ");
            sb.Append("    END Name ");
            sb.Append("FROM Customer C  WITH (NOLOCK) ");
            sb.Append("LEFT OUTER JOIN AccountType A  WITH (NOLOCK) ON  C.AccountType = A.Code ");
            // Only non-deleted, qualified customers with AllowEngagement set are candidates.
            sb.Append("WHERE C.Deleted = 0x0 AND C.Qualified = 0x1 AND C.AllowEngagement = 0x1 ");
            // Billing office rule: a customer with no CustomerBillingOffice rows passes. A
            // customer with rows passes only if F_AccessCheckBillingOffice returns 1 for the
            // resource and at least one of its offices.
            sb.Append("AND (NOT EXISTS(SELECT 1 FROM CustomerBillingOffice cbo WITH (NOLOCK) ");
            sb.Append("WHERE cbo.CustomerId = c.CustomerId) or EXISTS(SELECT 1 FROM CustomerBillingOffice cbo ");
            sb.Append("WITH (NOLOCK) WHERE cbo.CustomerId = c.CustomerId ");
            sb.Append("AND dbo.F_AccessCheckBillingOffice(@UserId, BillingofficeId, 1) = 0x1)) ");
            // The resource must be the creator, be listed in CustomerAvailableTo, or the customer
            // must be available to all.
            sb.Append("AND (C.AvailableToAll = 0x1 OR (C.CreatedBy = @CreatedBy) OR ");
            sb.Append("(EXISTS(SELECT top 1 1 FROM CustomerAvailableTo CA WITH (NOLOCK) ");
            sb.Append("WHERE CA.CustomerId = C.CustomerId AND CA.ResourceId =@ResourceId ))) ");
            // @Name, @AlternateName and @userdefined all carry the same search string. It is used
            // as the whole pattern with no '%' appended, so any wildcards come from the caller.
            sb.Append("AND (C.Name like @Name  ESCAPE '|'OR ");
            sb.Append("C.AlternateName like @AlternateName  ESCAPE '|'");
            sb.Append("or c.UserdefinedCustomerId like @userdefined ESCAPE '|') ");
            sb.Append("ORDER BY Name ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                // @UserId, @CreatedBy and @ResourceId are three names for the same resource id,
                // one for each place the SQL refers to it.
                db.AddInParameter(cmd, "@UserId", DbType.Guid, criteria.ResourceId);
                db.AddInParameter(cmd, "@CreatedBy", DbType.Guid, criteria.ResourceId);
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
                db.AddInParameter(cmd, "@Name", DbType.String, criteria.SearchString);
                db.AddInParameter(cmd, "@AlternateName", DbType.String, criteria.SearchString);
                db.AddInParameter(cmd, "@userdefined", DbType.String, criteria.SearchString);
                db.AddInParameter(cmd, "@NameSep", DbType.String, GlobalInfo.AlternateNameSeparator);
                // criteria.MaxRecords is a short. Adding 1 promotes it to int, so 32767 becomes
                // 32768 rather than wrapping.
                db.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords + 1);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (reader.Read())
                    {
                        this.Add(new NameValuePair(reader.GetGuid("CustomerId"), reader.GetString("Name")));
                    }
                }
                cmd.Connection.Dispose();
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }	// End of method DataPortal_Fetch

        /// <summary>
        /// Loads the customers matching the search string for campaigns
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetCampaignCustomersByInputLetter criteria)
        {
            #region Parameters

            ServerSettingsInfo GlobalInfo = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];

            #endregion	//	End of Parameters Region

            this.RaiseListChangedEvents = false;	// Avoid refreshing the list 
            this.IsReadOnly = false;				// Avoid throwning exception when adding

            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder();

            sb.Append("SELECT DISTINCT top (@MaxRecords)  c.CustomerId AS CustomerId, ");
            sb.Append("    CASE  ");
            sb.Append("        WHEN Len(Ltrim(Isnull(c.AlternateName,''))) > 0 ");
            sb.Append("            AND @NameSep <> '' THEN c.Name ");
            sb.Append("                                + @NameSep ");
            sb.Append("                                + Ltrim(c.AlternateName) ");
            sb.Append("    ELSE c.Name ");
            sb.Append("    END Name ");
            // This query has no Qualified or AllowEngagement filter. A customer only needs to pass
            // the billing office rule, the availability rule and the non-deleted check.
            sb.Append("FROM Customer C  WITH (NOLOCK) WHERE");
            sb.Append("(NOT EXISTS(SELECT 1 FROM CustomerBillingOffice cbo WITH (NOLOCK) WHERE ");
            sb.Append("cbo.CustomerId = c.CustomerId) or EXISTS(SELECT 1 FROM CustomerBillingOffice cbo ");
            sb.Append("WITH (NOLOCK) WHERE cbo.CustomerId = c.CustomerId AND ");
            sb.Append("dbo.F_AccessCheckBillingOffice(@UserId, BillingofficeId, 1) = 0x1)) ");
            sb.Append("AND (c.CreatedBy = @CreatedBy OR c.AvailableToAll = 0x1 OR ");
            sb.Append("(EXISTS(SELECT top 1 1 FROM CustomerAvailableTo CA WITH (NOLOCK) WHERE CA.ResourceId = @ResourceId AND CA.CustomerId = C.CustomerId))) ");
            // Here '%' is appended to each parameter, so the search string is a prefix, unlike in
            // the engagement search.
            sb.Append("AND c.Deleted = 0x0 and (c.Name like @Name + '%' ESCAPE '|' ");
            sb.Append("or c.AlternateName like @AlternateName + '%' ESCAPE '|' ");
            sb.Append("or c.UserdefinedCustomerId like @userdefined + '%' ESCAPE '|') ");
            sb.Append("ORDER BY Name ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                db.AddInParameter(cmd, "@UserId", DbType.Guid, criteria.ResourceId);
                db.AddInParameter(cmd, "@CreatedBy", DbType.Guid, criteria.ResourceId);
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
                db.AddInParameter(cmd, "@Name", DbType.String, criteria.SearchString);
                db.AddInParameter(cmd, "@AlternateName", DbType.String, criteria.SearchString);
                db.AddInParameter(cmd, "@userdefined", DbType.String, criteria.SearchString);
                db.AddInParameter(cmd, "@NameSep", DbType.String, GlobalInfo.AlternateNameSeparator);
                // One row beyond MaxRecords is requested, as in the engagement search.
                db.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords + 1);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (reader.Read())
                    {
                        this.Add(new NameValuePair(reader.GetGuid("CustomerId"), reader.GetString("Name")));
                    }
                }
                cmd.Connection.Dispose();
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }	// End of method DataPortal_Fetch

        /// <summary>
        /// Loads the customers matching the search string that work can be performed for
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetEngagementWorkPerformedForByInputLetter criteria)
        {
            #region Parameters

            ServerSettingsInfo GlobalInfo = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];

            #endregion	//	End of Parameters Region

            this.RaiseListChangedEvents = false;	// Avoid refreshing the list 
            this.IsReadOnly = false;				// Avoid throwning exception when adding

            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder();

            sb.Append("SELECT DISTINCT top (@MaxRecords)  c.CustomerId AS CustomerId, ");
            sb.Append("    CASE  ");
            sb.Append("        WHEN Len(Ltrim(Isnull(c.AlternateName,''))) > 0 ");
            sb.Append("            AND @NameSep <> '' THEN c.Name ");
            sb.Append("                                + @NameSep ");
            sb.Append("                                + Ltrim(c.AlternateName) ");
            sb.Append("    ELSE c.Name ");
            sb.Append("    END Name ");
            sb.Append("FROM Customer C  WITH (NOLOCK) ");
            // Visibility comes from the customer access function instead of the billing office
            // rule used by the engagement search; every other condition matches that search.
            sb.Append(" CROSS APPLY FT_AccessCheckResourceToCustomer(@UserId,C.CustomerId ) f ");
            sb.Append(" LEFT OUTER JOIN AccountType A  WITH (NOLOCK) ON  C.AccountType = A.Code ");
            sb.Append("WHERE C.Deleted = 0x0 AND C.Qualified = 0x1 AND C.AllowEngagement = 0x1 ");
            sb.Append("AND f.Accessible = 0x1 ");
            sb.Append("AND (C.AvailableToAll = 0x1 OR (C.CreatedBy = @CreatedBy) OR ");
            sb.Append("(EXISTS(SELECT top 1 1 FROM CustomerAvailableTo CA WITH (NOLOCK) WHERE CA.CustomerId = C.CustomerId AND CA.ResourceId =@ResourceId ))) ");
            // Patterns are used as passed, with no '%' added.
            sb.Append("AND (C.Name like @Name ESCAPE '|'  OR ");
            sb.Append("C.AlternateName like @AlternateName ESCAPE '|' ");
            sb.Append("or c.UserdefinedCustomerId like @userdefined ESCAPE '|') ");
            sb.Append("ORDER BY Name ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {

                db.AddInParameter(cmd, "@UserId", DbType.Guid, criteria.ResourceId);
                db.AddInParameter(cmd, "@CreatedBy", DbType.Guid, criteria.ResourceId);
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
                db.AddInParameter(cmd, "@Name", DbType.String, criteria.SearchString);
                db.AddInParameter(cmd, "@AlternateName", DbType.String, criteria.SearchString);
                db.AddInParameter(cmd, "@userdefined", DbType.String, criteria.SearchString);
                db.AddInParameter(cmd, "@NameSep", DbType.String, GlobalInfo.AlternateNameSeparator);
                // The + 1 applies here too; for example, MaxRecords 10 allows 11 pairs.
                db.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords + 1);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (reader.Read())
                    {
                        this.Add(new NameValuePair(reader.GetGuid("CustomerId"), reader.GetString("Name")));
                    }
                }
                cmd.Connection.Dispose();
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }	// End of method DataPortal_Fetch

        /// <summary>
        /// Loads the account types, optionally filtered by customer or contact name
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetAccountType criteria)
        {
            #region Parameters

            ServerSettingsInfo GlobalInfo = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];

            #endregion	//	End of Parameters Region

            this.RaiseListChangedEvents = false;	// Avoid refreshing the list 
            this.IsReadOnly = false;				// Avoid throwning exception when adding

            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder();

            // Keys come from AccountType.Code, read as a Guid, and names come from Description;
            // DISTINCT keeps each code once.
            sb.Append("SELECT DISTINCT at.Code, at.Description ");
            sb.Append(" FROM dbo.AccountType at WITH (NOLOCK) ");
            // With a non-empty search string, an inner join keeps only account types that meet one
            // of two conditions. Either a non-deleted customer's name or alternate name matches,
            // or the name of a non-deleted contact of such a customer matches. With an empty
            // string, every non-deleted type is listed.
            if (criteria.SearchString.Length > 0)
            {
                sb.Append(" INNER JOIN ");
                sb.Append("(");
                sb.Append(" SELECT  Code ");
                sb.Append(" FROM    dbo.AccountType at WITH (NOLOCK) ");
                sb.Append("         INNER JOIN dbo.Customer c WITH (NOLOCK) ON at.Code = c.AccountType AND c.Deleted = CAST(0 AS BIT)  ");
                sb.Append("         AND (c.Name LIKE @SearchString  ");
                sb.Append("                OR (c.AlternateName IS NOT NULL AND c.AlternateName LIKE @SearchString ESCAPE '|')) ");
                sb.Append(" UNION ");
                sb.Append(" SELECT Code");
                sb.Append(" FROM    dbo.AccountType at WITH (NOLOCK)");
                sb.Append("         INNER JOIN dbo.Customer c WITH (NOLOCK) ON at.Code = c.AccountType AND c.Deleted = CAST(0 AS BIT)  ");
                sb.Append("         INNER JOIN dbo.Contact con WITH (NOLOCK) ON c.CustomerId = con.CustomerId AND con.Deleted = CAST(0 AS BIT)  ");
                sb.Append("         AND con.Name LIKE @SearchString");
                sb.Append(") s ON s.Code = at.Code");

            }
            // WHERE comes after the optional join, so the Deleted filter applies to both shapes of
            // the query.
            sb.Append(" WHERE at.Deleted = 0");
            sb.Append(" ORDER BY at.Description ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                // This test must mirror the one that added the join, since @SearchString appears
                // in the SQL only then; adding the join without the parameter would make execution
                // fail.
                if (criteria.SearchString.Length > 0)
                {
                    db.AddInParameter(cmd, "@SearchString", DbType.String, criteria.SearchString);
                }
                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (reader.Read())
                    {
                        // Account type codes are Guids, so they fit the list's Guid key.
                        this.Add(new NameValuePair(reader.GetGuid("Code"),
                            reader.GetString("Description")));
                    }
                }
                cmd.Connection.Dispose();
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }	// End of method DataPortal_Fetch

        /// <summary>
        /// Loads the customers assigned to a request template
        /// </summary>
        protected void DataPortal_Fetch(SingleCriteria<CustomerNameValueList, Guid> criteria)
        {
            this.RaiseListChangedEvents = false;	// Avoid refreshing the list 
            this.IsReadOnly = false;				// Avoid throwning exception when adding

            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder();

            // Reads the request template's assignments of type 'CUS', and AssignmentId becomes the
            // key.
            sb.Append("SELECT  AssignmentId ");
            sb.Append("FROM    RequestTemplateAssignments WITH (NOLOCK) ");
            sb.Append("WHERE   RequestTemplateId = @RequestTemplateId ");
            sb.Append("        AND AssignmentType = 'CUS'");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                db.AddInParameter(cmd, "@RequestTemplateId", DbType.Guid, criteria.Value);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (reader.Read())
                    {
                        // The text is blank, so this list can show which ids are assigned but
                        // carries no names to display.
                        this.Add(new NameValuePair(reader.GetGuid("AssignmentId"), ""));
                    }
                }
                cmd.Connection.Dispose();
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Loads the customers of an account type, optionally filtered by customer or guest contact name
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetCustomerByAccountType criteria)
        {
            #region Parameters

            ServerSettingsInfo GlobalInfo = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];

            #endregion	//	End of Parameters Region

            this.RaiseListChangedEvents = false;	// Avoid refreshing the list 
            this.IsReadOnly = false;				// Avoid throwning exception when adding

            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder();

            sb.Append("SELECT DISTINCT c.CustomerId, ");
            sb.Append("       CASE  ");
            sb.Append("         WHEN Len(Ltrim(Isnull(c.AlternateName,''))) > 0 ");
            sb.Append("              AND @NameSep <> '' THEN c.Name ");
            sb.Append("                                        + @NameSep ");
            sb.Append("                                        + Ltrim(c.AlternateName) ");
            sb.Append("         ELSE c.Name ");
            sb.Append("       END Name ");
            sb.Append("FROM  dbo.Customer c WITH (NOLOCK) ");
            // A non-empty search string adds an inner join to a union of matching customer ids.
            // One part holds customers whose name or alternate name matches; the other holds
            // customers with an active guest access whose contact name matches.
            if (criteria.SearchString.Length > 0)
            {
                sb.Append(" INNER JOIN ");
                sb.Append("(");
                sb.Append(" SELECT  c.CustomerId ");
                sb.Append(" FROM    dbo.Customer c WITH (NOLOCK) ");
                sb.Append(" WHERE ((c.Name LIKE @SearchString ESCAPE '|') ");
                sb.Append("         OR (c.AlternateName IS NOT NULL AND c.AlternateName LIKE @SearchString ESCAPE '|')) ");
                sb.Append(" AND c.Deleted = CAST(0 AS BIT) ");
                sb.Append(" UNION ");
                // The guest path finds the customer through GuestAccess, so a customer can match
                // through a guest contact even when its own names do not.
                sb.Append("SELECT gu.customerid ");
                sb.Append("FROM GuestAccess gu WITH (NOLOCK)  ");
                sb.Append("	inner join contact con WITH (NOLOCK) on con.contactid = gu.contactid ");
                sb.Append("WHERE gu.Status = 'A'  ");
                // A guest access counts while its status is 'A' and today is on or before its
                // expiry day. The days since last access, or since activation when it was never
                // used, must also not exceed InactiveDays from guestAccessSettings. For example,
                // InactiveDays 30 with a last access 31 days ago excludes it.
                sb.Append("AND (DateDiff(Day,gu.ExpiryDate ,getdate())<=0  ");
                sb.Append("AND DateDiff(Day, ISNULL(gu.LastAccess, gu.ActivationDate), getdate() ) <=  (select InactiveDays from guestAccessSettings))  ");
                sb.Append("AND con.Name LIKE @SearchString ESCAPE '|' ");
                sb.Append(") s ON s.CustomerId = c.CustomerId ");
            }

            // These filters apply whether or not the join is present, so the account type and
            // Deleted checks hold in both shapes.
            sb.Append(" WHERE c.AccountType = @AccountType AND c.Deleted = 0 ");
            sb.Append(" ORDER BY Name ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                // The parameter is added under the same condition that put @SearchString into the
                // SQL, so the two tests must stay in step.
                if (criteria.SearchString.Length > 0)
                {
                    db.AddInParameter(cmd, "@SearchString", DbType.String, criteria.SearchString);
                }
                db.AddInParameter(cmd, "@AccountType", DbType.Guid, criteria.AccountType);
                db.AddInParameter(cmd, "@NameSep", DbType.String, GlobalInfo.AlternateNameSeparator);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (reader.Read())
                    {
                        this.Add(new NameValuePair(reader.GetGuid("CustomerId"), reader.GetString("Name")));
                    }
                }
                cmd.Connection.Dispose();
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }	// End of method DataPortal_Fetch

        /// <summary>
        /// Loads the customers of a contact
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetCustomerByContact criteria)
        {
            #region Parameters

            ServerSettingsInfo GlobalInfo = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];

            #endregion	//	End of Parameters Region

            this.RaiseListChangedEvents = false;	// Avoid refreshing the list 
            this.IsReadOnly = false;				// Avoid throwning exception when adding

            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder();

            sb.Append("SELECT   DISTINCT cu.CustomerId, ");
            sb.Append("                  CASE  ");
            sb.Append("                    WHEN Len(Ltrim(Isnull(cu.AlternateName,''))) > 0 ");
            sb.Append("                         AND @NameSep <> '' THEN cu.Name ");
            sb.Append("                                                   + @NameSep ");
            sb.Append("                                                   + Ltrim(cu.AlternateName) ");
            sb.Append("                    ELSE cu.Name ");
            sb.Append("                  END Name ");
            // Comma joins with equality conditions in WHERE act as inner joins. The customer must
            // have at least one non-deleted engagement, and DISTINCT folds the duplicate rows
            // produced per engagement.
            sb.Append("FROM     Contact co WITH (NOLOCK), ");
            sb.Append("         Customer cu WITH (NOLOCK), ");
            sb.Append("         Engagement en WITH (NOLOCK) ");
            sb.Append("WHERE    co.CustomerId = cu.CustomerId ");
            sb.Append("         AND co.CustomerId = en.CustomerId ");
            sb.Append("         AND co.ContactId = @ContactId ");
            sb.Append("         AND cu.qualified = 1 ");
            sb.Append("         AND co.deleted = 0 ");
            sb.Append("         AND cu.deleted = 0 ");
            sb.Append("         AND en.deleted = 0 ");
            // The ordering repeats the display-name expression, so the sort matches the Name
            // column shown.
            sb.Append("ORDER BY CASE  ");
            sb.Append("           WHEN Len(Ltrim(Isnull(cu.AlternateName,''))) > 0 ");
            sb.Append("                AND @NameSep <> '' THEN cu.Name ");
            sb.Append("                                          + @NameSep ");
            sb.Append("                                          + Ltrim(cu.AlternateName) ");
            sb.Append("           ELSE cu.Name ");
            sb.Append("         END");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                db.AddInParameter(cmd, "@ContactID", DbType.Guid, criteria.ContactId);
                db.AddInParameter(cmd, "@NameSep", DbType.String, GlobalInfo.AlternateNameSeparator);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (reader.Read())
                    {
                        this.Add(new NameValuePair(reader.GetGuid("CustomerId"), reader.GetString("Name")));
                    }
                }
                cmd.Connection.Dispose();
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Loads the customer of a project
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetCustomerByProject criteria)
        {
            #region Parameters

            ServerSettingsInfo GlobalInfo = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];

            #endregion	//	End of Parameters Region

            this.RaiseListChangedEvents = false;	// Avoid refreshing the list 
            this.IsReadOnly = false;				// Avoid throwning exception when adding

            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder();

            sb.Append("SELECT   DISTINCT cu.CustomerId, ");
            sb.Append("                  CASE  ");
            sb.Append("                    WHEN Len(Ltrim(Isnull(cu.AlternateName,''))) > 0 ");
            sb.Append("                         AND @NameSep <> '' THEN cu.Name ");
            sb.Append("                                                   + @NameSep ");
            sb.Append("                                                   + Ltrim(cu.AlternateName) ");
            sb.Append("                    ELSE cu.Name ");
            sb.Append("                  END Name ");
            // Inner join through Project.CustomerId; a project id that does not exist yields an
            // empty list.
            sb.Append("FROM     Customer cu WITH (NOLOCK), ");
            sb.Append("         Project p WITH (NOLOCK) ");
            sb.Append("WHERE    cu.CustomerId = p.CustomerId ");
            sb.Append("         AND p.ProjectId = @ProjectId ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                db.AddInParameter(cmd, "@ProjectID", DbType.Guid, criteria.ProjectId);
                db.AddInParameter(cmd, "@NameSep", DbType.String, GlobalInfo.AlternateNameSeparator);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (reader.Read())
                    {
                        this.Add(new NameValuePair(reader.GetGuid("CustomerId"), reader.GetString("Name")));
                    }
                }
                cmd.Connection.Dispose();
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Loads the customers of the projects the resource can enter expenses for
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetExpenseCustomerByResource criteria)
        {
            #region Parameters

            ServerSettingsInfo GlobalInfo = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];

            #endregion	//	End of Parameters Region

            this.RaiseListChangedEvents = false;	// Avoid refreshing the list 
            this.IsReadOnly = false;				// Avoid throwning exception when adding

            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder();

            // Names come from Customer.FullName, aliased CustomerName, so the alternate-name
            // separator does not shape this list.
            sb.Append("SELECT DISTINCT top (@MaxRecords) Cust.CustomerId, Cust.FullName as CustomerName ");
            sb.Append("FROM 	Project Proj  WITH (NOLOCK)  ");
            sb.Append("    INNER JOIN Customer Cust  WITH (NOLOCK)  ON Cust.CustomerId = Proj.CustomerId AND Cust.Deleted = 0 ");
            sb.Append("    INNER JOIN Engagement Enga  WITH (NOLOCK)  ON Enga.EngagementId = Proj.EngagementId AND Enga.Deleted = 0 ");
            // The table function supplies the projects the resource may enter expenses for, and
            // the inner join drops every other project.
            sb.Append("    INNER JOIN dbo.FT_GetExpenseableProjects(@ResourceID)  exProj  on  Proj.ProjectId = exProj.ProjectId ");
            // '%' is added on both sides, so the search string can match anywhere in FullName; for
            // example, 'corp' finds 'Acme Corp' under a case-insensitive collation.
            sb.Append("WHERE Cust.FullName LIKE '%' + @SearchString + '%' ESCAPE '|' ");
            sb.Append("AND Proj.ProjectStatus='A' ");
            // newExpense adds a further filter on the function's enableProject flag. Without it,
            // projects with that flag off are listed as well.
            if (criteria.newExpense)
            {
                sb.Append("AND exProj.enableProject=0x1");
            }
            sb.Append("ORDER BY Cust.FullName");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                // The + 1 is added in C#; a MaxRecords of 15 allows 16 pairs.
                db.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords + 1);
                db.AddInParameter(cmd, "@ResourceID", DbType.Guid, criteria.ResourceId);
                db.AddInParameter(cmd, "@SearchString", DbType.String, criteria.SearchString);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (reader.Read())
                    {
                        this.Add(new NameValuePair(reader.GetGuid("CustomerId"), reader.GetString("CustomerName")));
                    }
                }
                cmd.Connection.Dispose();
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }	// End of method DataPortal_Fetch		

        /// <summary>
        /// Loads the billable customers the resource can invoice
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetInvoiceCustomerByResource criteria)
        {
            #region Parameters

            ServerSettingsInfo GlobalInfo = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];

            #endregion	//	End of Parameters Region

            this.RaiseListChangedEvents = false;	// Avoid refreshing the list 
            this.IsReadOnly = false;				// Avoid throwning exception when adding

            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder();

            // Names come from FullName, and DISTINCT lists a customer once however many qualifying
            // engagements it has.
            sb.Append("SELECT DISTINCT top (@MaxRecords) C.CustomerId, C.FullName ");
            sb.Append("FROM Customer C WITH (NOLOCK)  ");
            // Only non-deleted, billable engagements connect a customer to this list.
            sb.Append("INNER JOIN Engagement E WITH (NOLOCK) ON  C.CustomerId= E.CustomerId And E.Deleted=0x0  And E.Billable=0x1 ");
            sb.Append("CROSS APPLY FT_AccessCheckResourceToCustomer(@ResourceID, E.CustomerId) f  ");
            sb.Append("WHERE   C.Deleted=0x0 ");
            // The billing office check runs on each engagement's office, so a customer passes
            // through any one engagement whose office the resource can access under this check.
            sb.Append("        AND dbo.F_AccessCheckBillingOffice(@ResourceID, E.BillingOfficeId, 0) = CAST(1 AS BIT)  ");
            sb.Append("        AND (C.AvailableToAll = 0x1 OR C.CreatedBy = @ResourceID OR exists  ");
            sb.Append("        (SELECT top 1 1 FROM CustomerAvailableTo ca WITH (NOLOCK) WHERE  C.CustomerID=Ca.CustomerID and ca.ResourceID = @ResourceID)) ");
            sb.Append("        AND f.Accessible = 0x1 ");
            // Engagement availability mirrors customer availability: available to all, created by
            // the resource, or listed for the resource in EngagementAvailableTo.
            sb.Append("        AND (E.AvailableToAll = 0x1 OR E.CreatedBy = @ResourceID OR ");
            sb.Append("        exists (SELECT top 1 1 FROM EngagementAvailableTo ea WITH (NOLOCK) WHERE E.EngagementId = ea.EngagementId and ea.ResourceId = @ResourceID)) ");
            // AND binds tighter than OR, so an engagement passes when SplitBilling is 0. It also
            // passes when SplitBilling is 1 and at least one SplitBillingRule names it as the main
            // engagement.
            sb.Append("        AND (E.SplitBilling=0x0 OR E.SplitBilling=0x1 AND exists (SELECT top 1 Percentage FROM SplitBillingRule sbr WITH (NOLOCK) where E.EngagementId = sbr.MainEngagementId)) ");
            // The EXISTS over three single-table lookups is true when the customer's name,
            // alternate name or user-defined id matches the pattern. The search string is used as
            // passed, with no '%' added.
            sb.Append("        AND exists (select top 1 Deleted from customer c2 WITH (NOLOCK) where c.customerid=c2.customerid and c2.name like @SearchString Escape '|'  ");
            sb.Append("        union select top 1 deleted from customer c3 WITH (NOLOCK) where c.customerid=c3.customerid and c3.alternatename like @SearchString Escape '|' ");
            sb.Append("        union select top 1 deleted from customer c4 WITH (NOLOCK) where c.customerid= c4.customerid and c4.userdefinedcustomerid like @SearchString Escape '|')  ");
            sb.Append("ORDER BY C.FullName");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                // A MaxRecords of 20 allows up to 21 invoice customers.
                db.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords + 1);
                db.AddInParameter(cmd, "@ResourceID", DbType.Guid, criteria.ResourceId);
                db.AddInParameter(cmd, "@SearchString", DbType.String, criteria.SearchString);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (reader.Read())
                    {
                        this.Add(new NameValuePair(reader.GetGuid("CustomerId"), reader.GetString("FullName")));
                    }
                }
                cmd.Connection.Dispose();
            }

            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }	// End of method DataPortal_Fetch		

        /// <summary>
        /// Loads the customers matching the search string for materials
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetMaterialCustomersByInputLetter criteria)
        {
            #region Parameters

            ServerSettingsInfo GlobalInfo = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];

            #endregion	//	End of Parameters Region

            this.RaiseListChangedEvents = false;	// Avoid refreshing the list 
            this.IsReadOnly = false;				// Avoid throwning exception when adding

            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder();

            sb.Append("SELECT DISTINCT top (@MaxRecords)  c.CustomerId AS CustomerId, ");
            sb.Append("    CASE  ");
            sb.Append("        WHEN Len(Ltrim(Isnull(c.AlternateName,''))) > 0 ");
            sb.Append("            AND @NameSep <> '' THEN c.Name ");
            sb.Append("                                + @NameSep ");
            sb.Append("                                + Ltrim(c.AlternateName) ");
            sb.Append("    ELSE c.Name ");
            sb.Append("    END Name ");
            sb.Append("FROM Customer C  WITH (NOLOCK) ");
            // Each non-deleted project of the customer is a candidate, and the membership test
            // below runs per project.
            sb.Append("INNER JOIN Project P  WITH (NOLOCK) ON  P.CustomerId = C.CustomerId AND P.Deleted = 0x0 ");
            sb.Append("CROSS APPLY FT_AccessCheckResourceToCustomer(@ResourceId ,C.CustomerId) f  ");
            // Customers must be non-deleted and qualified, and must pass the customer access
            // function.
            sb.Append("WHERE C.Deleted = 0 AND C.Qualified = '1' AND f.Accessible = 0x1 ");
            // The resource must manage or co-manage the project, or be listed in
            // ProjectAvailableTo for it. The feature check sits in the third arm's WHERE and
            // limits only that arm, so managers and co-managers qualify without the feature.
            sb.Append("AND EXISTS (SELECT MM.ProjectId ");
            sb.Append("             FROM   ManageMember MM WITH (NOLOCK) ");
            sb.Append("             WHERE  MM.ProjectId = P.ProjectId ");
            sb.Append("                    AND MM.ResourceId = @ResourceId ");
            sb.Append("             UNION  ");
            sb.Append("             SELECT CMM.ProjectId ");
            sb.Append("             FROM   CoManageMember CMM WITH (NOLOCK) ");
            sb.Append("             WHERE  CMM.ProjectId = P.ProjectId ");
            sb.Append("                    AND CMM.ResourceId = @ResourceId ");
            sb.Append("             UNION  ");
            sb.Append("             SELECT PAT.ProjectId ");
            sb.Append("             FROM   ProjectAvailableTo PAT WITH (NOLOCK) ");
            sb.Append("             WHERE  PAT.ProjectId = P.ProjectId ");
            sb.Append("                    AND PAT.ResourceId = @ResourceId ");
            sb.Append("                    AND dbo.F_FindResourceFeature(@ResourceId,'VPJ')=1  )");
            // Patterns are used as passed, with no '%' appended.
            sb.Append("AND (C.Name like @SearchString  ESCAPE '|' OR ");
            sb.Append("C.AlternateName like @SearchString  ESCAPE '|' ");
            sb.Append("OR c.UserdefinedCustomerId like @SearchString ESCAPE '|') ");
            sb.Append("ORDER BY Name ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
                db.AddInParameter(cmd, "@SearchString", DbType.String, criteria.SearchString);
                db.AddInParameter(cmd, "@NameSep", DbType.String, GlobalInfo.AlternateNameSeparator);
                db.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords + 1);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (reader.Read())
                    {
                        this.Add(new NameValuePair(reader.GetGuid("CustomerId"), reader.GetString("Name")));
                    }
                }
                cmd.Connection.Dispose();
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }	// End of method DataPortal_Fetch

        /// <summary>
        /// Loads the customers matching the search string for resource requests
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetResourceRequestCustomersByInputLetter criteria)
        {
            #region Parameters

            ServerSettingsInfo GlobalInfo = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];

            #endregion	//	End of Parameters Region

            this.RaiseListChangedEvents = false;	// Avoid refreshing the list 
            this.IsReadOnly = false;				// Avoid throwning exception when adding

            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder();

            // All filtering and limiting happen in FT_GetResourceRequestCustomers, which also
            // receives the separator as an argument. The loop below relies on the function
            // returning CustomerId and Name columns.
            sb.Append("SELECT * FROM [dbo].[FT_GetResourceRequestCustomers](@ResourceId, @Name, @NameSep, @MaxRecords)".ToString());

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sb.ToString()))
            {
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
                db.AddInParameter(cmd, "@Name", DbType.String, criteria.SearchString);
                db.AddInParameter(cmd, "@NameSep", DbType.String, GlobalInfo.AlternateNameSeparator);
                // The function receives MaxRecords + 1 as its limit argument; how it applies that
                // limit is decided inside the function.
                db.AddInParameter(cmd, "@MaxRecords", DbType.Int32, criteria.MaxRecords + 1); 
                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (reader.Read())
                    {
                        this.Add(new NameValuePair(reader.GetGuid("CustomerId"), reader.GetString("Name")));
                    }
                }
                cmd.Connection.Dispose();
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }	// End of method DataPortal_Fetch	

        /// <summary>
        /// Parameterless version of the data portal fetch
        /// used to populate the drop-down list with all values
        /// </summary>
        protected void DataPortal_Fetch()
        {
            // Even this unfiltered fetch needs the separator setting to build display names.
            ServerSettingsInfo GlobalInfo = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];

            this.RaiseListChangedEvents = false;	// Avoid refreshing the list 
            this.IsReadOnly = false;				// Avoid throwning exception when adding

            SqlDatabase db = CPUtilities.CreateDatabase();
            // A verbatim string holds the query. It lists all non-deleted customers with the usual
            // display name, ordered by Name, with no TOP.
            string dml = @"
SELECT CustomerId,
       CASE
           WHEN LEN(LTRIM(ISNULL(AlternateName, ''))) > 0
                AND @NameSep <> ''
           THEN Name + @NameSep + LTRIM(AlternateName)
           ELSE Name
       END Name
FROM Customer WITH(NOLOCK)
WHERE Deleted = 0x0
ORDER BY Name;";

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, dml))
            {
                db.AddInParameter(cmd, "@NameSep", DbType.String, GlobalInfo.AlternateNameSeparator);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (reader.Read())
                    {
                        this.Add(new NameValuePair(reader.GetGuid("CustomerId"), reader.GetString("Name")));
                    }
                }
                cmd.Connection.Dispose();
            }
            IsReadOnly = true;
            RaiseListChangedEvents = true;
        }
        #endregion

        #region Object Factory Criterion

        /// <summary>
        /// Criteria for the single-customer fetch. Its type alone steers the data portal to the
        /// matching DataPortal_Fetch overload, and being serializable lets the data portal carry it
        /// to wherever the fetch runs.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetCustomer : CPCriteriaBase<CriteriaGetCustomer>
        {
            /// <summary>
            /// Registering the property with CSLA gives ReadProperty and LoadProperty a managed
            /// field in which to store the id.
            /// </summary>
            public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);

            #region Properties

            /// <summary>
            /// LoadProperty stores the value without running business or authorization rules; the
            /// same accessor pattern repeats in every criteria class below.
            /// </summary>
            internal Guid CustomerId
            {
                get { return ReadProperty(CustomerIdProperty); }
                set { LoadProperty(CustomerIdProperty, value); }
            }

            #endregion


            /// <summary>
            /// Leaves CustomerId at its default value.
            /// </summary>
            internal CriteriaGetCustomer()
            {
            } //	End of Constructor CriteriaGetCustomer

            /// <summary>
            /// Constructor for the criteria used to fetch the object
            /// </summary>
            /// <param name="customerId">Will set this.CustomerId</param>
            internal CriteriaGetCustomer(Guid customerId)
            {
                this.CustomerId = customerId;
            }
        }


        /// <summary>
        /// Carries the four inputs of the main customer search. MaxRecords is an int here, while
        /// most other criteria use short.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetCustomersByInputLetter : CPCriteriaBase<CriteriaGetCustomersByInputLetter>
        {
            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            /// <summary>
            /// HasVPJFeature is read only while the SQL is built, to choose between the two forms
            /// of the second union half.
            /// </summary>
            public static readonly PropertyInfo<bool> HasVPJFeatureProperty = RegisterProperty<bool>(c => c.HasVPJFeature);
            public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            public static readonly PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);

            #region Properties

            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }
            internal bool HasVPJFeature
            {
                get { return ReadProperty(HasVPJFeatureProperty); }
                set { LoadProperty(HasVPJFeatureProperty, value); }
            }
            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }
            internal int MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }

            #endregion


            /// <summary>
            /// Leaves all four properties at their type defaults.
            /// </summary>
            internal CriteriaGetCustomersByInputLetter()
            {
            } //	End of Constructor CriteriaGetCustomersByInputLetter

            /// <summary>
            /// Constructor for the criteria used to fetch the object
            /// </summary>
            /// <param name="resourceId">Will set this.ResourceId</param>
            /// <param name="hasVPJFeature">Will set this.HasVPJFeature</param>
            /// <param name="searchString">Will set this.SearchString</param>
            /// <param name="maxRecords">Will set this.MaxRecords</param>
            internal CriteriaGetCustomersByInputLetter(Guid resourceId, bool hasVPJFeature, string searchString, int maxRecords)
            {
                this.ResourceId = resourceId;
                this.HasVPJFeature = hasVPJFeature;
                this.SearchString = searchString;
                this.MaxRecords = maxRecords;
            }
        }

        /// <summary>
        /// Criteria for the contact-customer search; its int MaxRecords goes into TOP unchanged.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetContactCustomersByInputLetter : CPCriteriaBase<CriteriaGetContactCustomersByInputLetter>
        {
            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            public static readonly PropertyInfo<string> searchStringProperty = RegisterProperty<string>(c => c.SearchString);
            public static readonly PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);

            #region Properties

            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }
            internal string SearchString
            {
                get { return ReadProperty(searchStringProperty); }
                set { LoadProperty(searchStringProperty, value); }
            }
            internal int MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }

            #endregion


            internal CriteriaGetContactCustomersByInputLetter()
            {
            } //	End of Constructor CriteriaGetContactCustomersByInputLetter

            /// <summary>
            /// Constructor for the criteria used to fetch the object
            /// </summary>
            /// <param name="resourceId">Will set this.ResourceId</param>
            /// <param name="searchString">Will set this.SearchString</param>
            /// <param name="maxRecords">Will set this.MaxRecords</param>
            internal CriteriaGetContactCustomersByInputLetter(Guid resourceId, String searchString, int maxRecords)
            {
                this.ResourceId = resourceId;
                this.SearchString = searchString;
                this.MaxRecords = maxRecords;
            }
        }

        /// <summary>
        /// Criteria for the engagement-customer search; MaxRecords is a short, and the fetch adds 1
        /// to it in C# before binding.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetEngagementCustomersByInputLetter : CPCriteriaBase<CriteriaGetEngagementCustomersByInputLetter>
        {
            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            public static readonly PropertyInfo<short> MaxRecordsProperty = RegisterProperty<short>(c => c.MaxRecords);

            #region Properties

            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }
            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }
            internal short MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }

            #endregion


            internal CriteriaGetEngagementCustomersByInputLetter()
            {
            } //	End of Constructor CriteriaGetEngagementCustomersByInputLetter

            /// <summary>
            /// Constructor for the criteria used to fetch the object
            /// </summary>
            /// <param name="resourceId">Will set this.ResourceId</param>
            /// <param name="searchString">Will set this.SearchString</param>
            /// <param name="maxRecords">Will set this.MaxRecords</param>
            internal CriteriaGetEngagementCustomersByInputLetter(Guid resourceId, String searchString, short maxRecords)
            {
                this.ResourceId = resourceId;
                this.SearchString = searchString;
                this.MaxRecords = maxRecords;
            }
        }

        /// <summary>
        /// Criteria for the campaign search, with the same three values and types as the
        /// engagement-customer criteria.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetCampaignCustomersByInputLetter : CPCriteriaBase<CriteriaGetCampaignCustomersByInputLetter>
        {
            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            public static readonly PropertyInfo<short> MaxRecordsProperty = RegisterProperty<short>(c => c.MaxRecords);

            #region Properties

            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }
            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }
            internal short MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }

            #endregion


            internal CriteriaGetCampaignCustomersByInputLetter()
            {
            } //	End of Constructor CriteriaGetCampaignCustomersByInputLetter

            /// <summary>
            /// Constructor for the criteria used to fetch the object
            /// </summary>
            /// <param name="resourceId">Will set this.ResourceId</param>
            /// <param name="searchString">Will set this.SearchString</param>
            /// <param name="maxRecords">Will set this.MaxRecords</param>
            internal CriteriaGetCampaignCustomersByInputLetter(Guid resourceId, String searchString, short maxRecords)
            {
                this.ResourceId = resourceId;
                this.SearchString = searchString;
                this.MaxRecords = maxRecords;
            }
        }

        /// <summary>
        /// Criteria for the work-performed-for search; the fetch binds its ResourceId under three
        /// parameter names.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetEngagementWorkPerformedForByInputLetter : CPCriteriaBase<CriteriaGetEngagementWorkPerformedForByInputLetter>
        {
            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            public static readonly PropertyInfo<short> MaxRecordsProperty = RegisterProperty<short>(c => c.MaxRecords);

            #region Properties

            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }
            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }
            internal short MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }

            #endregion


            internal CriteriaGetEngagementWorkPerformedForByInputLetter()
            {
            } //	End of Constructor CriteriaGetEngagementWorkPerformedForByInputLetter

            /// <summary>
            /// Constructor for the criteria used to fetch the object
            /// </summary>
            /// <param name="resourceId">Will set this.ResourceId</param>
            /// <param name="searchString">Will set this.SearchString</param>
            /// <param name="maxRecords">Will set this.MaxRecords</param>
            internal CriteriaGetEngagementWorkPerformedForByInputLetter(Guid resourceId, String searchString, short maxRecords)
            {
                this.ResourceId = resourceId;
                this.SearchString = searchString;
                this.MaxRecords = maxRecords;
            }
        }

        /// <summary>
        /// Holds only the search string for the account type fetch; a null value would make that
        /// fetch throw when it reads Length.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetAccountType : CPCriteriaBase<CriteriaGetAccountType>
        {
            public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);

            #region Properties

            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }

            #endregion


            internal CriteriaGetAccountType()
            {
            } //	End of Constructor CriteriaGetAccountType

            /// <summary>
            /// Constructor for the criteria used to fetch the object
            /// </summary>
            /// <param name="searchString">Will set this.SearchString</param>
            internal CriteriaGetAccountType(string searchString)
            {
                this.SearchString = searchString;
            }
        }


        /// <summary>
        /// Holds the account type id and the optional search string for the
        /// customer-by-account-type fetch.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetCustomerByAccountType : CPCriteriaBase<CriteriaGetCustomerByAccountType>
        {
            public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            public static readonly PropertyInfo<Guid> AccountTypeProperty = RegisterProperty<Guid>(c => c.AccountType);

            #region Properties

            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }
            internal Guid AccountType
            {
                get { return ReadProperty(AccountTypeProperty); }
                set { LoadProperty(AccountTypeProperty, value); }
            }

            #endregion


            internal CriteriaGetCustomerByAccountType()
            {
            } //	End of Constructor CriteriaGetCustomerByAccountType

            /// <summary>
            /// Constructor for the criteria used to fetch the object
            /// </summary>
            /// <param name="accountType">Will set this.AccountType</param>
            /// <param name="searchString">Will set this.SearchString</param>
            internal CriteriaGetCustomerByAccountType(Guid accountType, string searchString)
            {
                // The order of these two assignments does not matter, because each writes its own
                // registered field.
                this.SearchString = searchString;
                this.AccountType = accountType;
            }
        }


        /// <summary>
        /// Criteria for the customer-by-contact fetch, holding only the contact id.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetCustomerByContact : CPCriteriaBase<CriteriaGetCustomerByContact>
        {
            public static readonly PropertyInfo<Guid> ContactIdProperty = RegisterProperty<Guid>(c => c.ContactId);

            #region Properties

            internal Guid ContactId
            {
                get { return ReadProperty(ContactIdProperty); }
                set { LoadProperty(ContactIdProperty, value); }
            }

            #endregion


            internal CriteriaGetCustomerByContact()
            {
            } //	End of Constructor CriteriaGetCustomerByContact

            /// <summary>
            /// Constructor for the criteria used to fetch the object
            /// </summary>
            /// <param name="contactId">Will set this.ContactId</param>
            internal CriteriaGetCustomerByContact(Guid contactId)
            {
                this.ContactId = contactId;
            }
        }

        /// <summary>
        /// Criteria for the customer-by-project fetch, holding only the project id.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetCustomerByProject : CPCriteriaBase<CriteriaGetCustomerByProject>
        {
            public static readonly PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(c => c.ProjectId);

            #region Properties

            internal Guid ProjectId
            {
                get { return ReadProperty(ProjectIdProperty); }
                set { LoadProperty(ProjectIdProperty, value); }
            }

            #endregion


            internal CriteriaGetCustomerByProject()
            {
            } //	End of Constructor CriteriaGetCustomerByProject

            /// <summary>
            /// Constructor for the criteria used to fetch the object
            /// </summary>
            /// <param name="projectId">Will set this.ProjectId</param>
            internal CriteriaGetCustomerByProject(Guid projectId)
            {
                this.ProjectId = projectId;
            }
        }

        /// <summary>
        /// Carries the expense search inputs; newExpense decides whether the enableProject filter
        /// is appended to the SQL.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetExpenseCustomerByResource : CPCriteriaBase<CriteriaGetExpenseCustomerByResource>
        {
            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            public static readonly PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            public static readonly PropertyInfo<short> MaxRecordsProperty = RegisterProperty<short>(c => c.MaxRecords);
            public static readonly PropertyInfo<bool> newExpenseProperty = RegisterProperty<bool>(c => c.newExpense);

            #region Properties

            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }
            internal string SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }
            internal short MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }
            internal bool newExpense
            {
                get { return ReadProperty(newExpenseProperty); }
                set { LoadProperty(newExpenseProperty, value); }
            }
            #endregion


            internal CriteriaGetExpenseCustomerByResource()
            {
            }

            /// <summary>
            /// Int16 is the same type as the short that GetExpenseCustomerByResource passes in.
            /// </summary>
            internal CriteriaGetExpenseCustomerByResource(Guid resourceId,
                                                          String searchString,
                                                          Int16 maxRecords,
                                                          bool newExpense)
            {
                this.ResourceId = resourceId;
                this.SearchString = searchString;
                this.MaxRecords = maxRecords;
                this.newExpense = newExpense;
            }
        }

        /// <summary>
        /// Criteria for the invoice-customer search; MaxRecords is an Int16 to which the fetch adds
        /// 1.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetInvoiceCustomerByResource : CPCriteriaBase<CriteriaGetInvoiceCustomerByResource>
        {
            internal static PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal static PropertyInfo<String> SearchStringProperty = RegisterProperty<String>(c => c.SearchString);
            internal static PropertyInfo<Int16> MaxRecordsProperty = RegisterProperty<Int16>(c => c.MaxRecords);

            #region Properties

            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }
            internal String SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }
            internal Int16 MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }

            #endregion


            internal CriteriaGetInvoiceCustomerByResource()
            {
            }

            internal CriteriaGetInvoiceCustomerByResource(Guid resourceId,
                                                          String searchString,
                                                          Int16 maxRecords)
            {
                this.ResourceId = resourceId;
                this.SearchString = searchString;
                this.MaxRecords = maxRecords;
            }
        }

        /// <summary>
        /// Criteria for the material-customer search, with the same three values as the invoice
        /// criteria.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetMaterialCustomersByInputLetter : CPCriteriaBase<CriteriaGetMaterialCustomersByInputLetter>
        {
            internal static PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal static PropertyInfo<String> SearchStringProperty = RegisterProperty<String>(c => c.SearchString);
            internal static PropertyInfo<Int16> MaxRecordsProperty = RegisterProperty<Int16>(c => c.MaxRecords);

            #region Properties

            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }
            internal String SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }
            internal Int16 MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }

            #endregion


            internal CriteriaGetMaterialCustomersByInputLetter()
            {
            }

            internal CriteriaGetMaterialCustomersByInputLetter(Guid resourceId, String searchString, Int16 maxRecords)
            {
                this.ResourceId = resourceId;
                this.SearchString = searchString;
                this.MaxRecords = maxRecords;
            }
        }

        /// <summary>
        /// Criteria for the resource-request search; its three values are passed straight to the
        /// table function.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetResourceRequestCustomersByInputLetter : CPCriteriaBase<CriteriaGetResourceRequestCustomersByInputLetter>
        {
            internal static PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal static PropertyInfo<String> SearchStringProperty = RegisterProperty<String>(c => c.SearchString);
            internal static PropertyInfo<Int16> MaxRecordsProperty = RegisterProperty<Int16>(c => c.MaxRecords);

            #region Properties

            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }
            internal String SearchString
            {
                get { return ReadProperty(SearchStringProperty); }
                set { LoadProperty(SearchStringProperty, value); }
            }
            internal Int16 MaxRecords
            {
                get { return ReadProperty(MaxRecordsProperty); }
                set { LoadProperty(MaxRecordsProperty, value); }
            }

            #endregion


            internal CriteriaGetResourceRequestCustomersByInputLetter()
            {
            }

            internal CriteriaGetResourceRequestCustomersByInputLetter(Guid resourceId, String searchString, Int16 maxRecords)
            {
                this.ResourceId = resourceId;
                this.SearchString = searchString;
                this.MaxRecords = maxRecords;
            }
        }
        #endregion
        #endregion
    }
}
