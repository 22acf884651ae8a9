/*
 * Loads read-only lookup lists that map a Guid to an InitiatorResult describing either a contact
 * (InitiatorType -2) or a resource (InitiatorType -1). Each public factory wraps its arguments in
 * one of the nested criteria classes and calls DataPortal.Fetch, which CSLA routes to the
 * DataPortal_Fetch overload whose parameter type matches that criteria. Each fetch builds SQL
 * text, binds the criteria values and, in three of the four fetches, the alternate-name separator
 * read from ApplicationContext.GlobalContext. It then adds one name/value pair per row while the
 * list is unlocked. Every fetch ends by setting IsReadOnly back to true, so callers receive a
 * locked list.
 */
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using System;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Text;

namespace Albezo.CommonServices.Shared.NameValueLists
{
	/// <summary>
	/// Serializable so the loaded list can be returned through the CSLA data portal. The generic
	/// arguments make the contact or resource Guid the key and an InitiatorResult the value.
	/// </summary>
	[Serializable()]
	public class InitiatorNameValueList : CPNameValueListBase<System.Guid, InitiatorNameValueList.InitiatorResult>
	{
        #region Factory Methods

        /// <summary>
        /// Looks up one id in both the contact and the resource tables. The list is empty when
        /// neither holds it.
        /// </summary>
        public static InitiatorNameValueList GetInitiator(Guid initiatorId)
        {
            // The criteria object is all that crosses the data portal, so the id travels inside
            // it.
            return (DataPortal.Fetch<InitiatorNameValueList>(new CriteriaGetInitiator(initiatorId)));
        }


        /// <summary>
        /// Searches contacts and resources whose names fit searchString as a SQL LIKE pattern.
        /// hasVPJFeature widens one contact route with two billing-office checks, and at most
        /// maxRecords + 1 rows come back.
        /// </summary>
        public static InitiatorNameValueList GetInitiatorsByInputLetter(bool hasVPJFeature, Guid resourceId, String searchString, int maxRecords)
        {
            return (DataPortal.Fetch<InitiatorNameValueList>(new CriteriaGetInitiatorsByInputLetter(hasVPJFeature, resourceId, searchString, maxRecords)));
        }

        /// <summary>
        /// Returns the visible contacts of one customer, sorted by name, with no name filter and no
        /// row limit.
        /// </summary>
        public static InitiatorNameValueList GetContactsByCustomer(Guid resourceId, Guid customerId)
        {
            return (DataPortal.Fetch<InitiatorNameValueList>(new CriteriaGetContactsByCustomer(resourceId, customerId)));
        }

        /// <summary>
        /// Retrieves a read only list of all contacts and resources who match the given criteria
        /// </summary>
        /// <param name="resourceId">The user id</param>
        /// <param name="customerId">The customer id</param>
        /// <param name="searchString">The input letter(s) String</param>
        /// <param name="maxRecords">The maximum number of records</param>
        /// <returns></returns>
        public static InitiatorNameValueList GetInitiatorsByCustomerAndInputLetter(
            Guid resourceId
            , Guid customerId
            , String searchString
            , int maxRecords)
        {

            // Every value this query needs must be carried by the criteria's properties, since
            // only that object reaches the fetch.
            return (DataPortal.Fetch<InitiatorNameValueList>(
                new CriteriaGetInitiatorsByCustomerAndInputLetter(resourceId, customerId, searchString, maxRecords)));
        }
        #endregion

        #region DataPortal
        /// <summary>
        /// Gets the initiator's ResourceId or ContactId
        /// Could be either
        /// </summary>
        /// <param name="criteria"></param>
		protected void DataPortal_Fetch(CriteriaGetInitiator criteria)
        {
            // The separator comes from shared context under the key ServerSettingsInfo. If nothing
            // is stored there, the cast yields null and reading AlternateNameSeparator below
            // throws a NullReferenceException.
            ServerSettingsInfo serverSettingInfo = (ServerSettingsInfo)ApplicationContext.GlobalContext["ServerSettingsInfo"];
            // IsReadOnly is lifted so the Add calls below are accepted, and list-changed events
            // are suspended while rows arrive. Both are restored once the reader is drained.
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
			var database = CPUtilities.CreateDatabase();
				 StringBuilder sb = new StringBuilder();
                 // The first SELECT finds the id among contacts and tags it -2 with the contact's
                 // own CustomerId. A null contact Name becomes an empty string.
                 sb.Append("SELECT ContactId InitiatorId, ");
                 sb.Append("       Isnull(Name,'') Name, ");
                 sb.Append("       CustomerId, ");
                 sb.Append("       -2 InitiatorType ");
                 sb.Append("FROM   Contact WITH (NOLOCK) ");
                 sb.Append("WHERE  ContactId = @InitiatorId ");
                 // UNION also removes identical rows, so there is one row per table containing the
                 // id. A Guid present in both tables would give two rows with the same key.
                 sb.Append("UNION  ");
                 sb.Append("SELECT ResourceId InitiatorId, ");
                 sb.Append("       CASE  ");
                 // The resource name is composed only when AlternateName has text after trimming
                 // and the separator is not empty. For example, Name 'X', AlternateName '  Y' and
                 // separator ' - ' give 'X - Y'; otherwise Name is returned alone.
                 sb.Append("         WHEN Len(Ltrim(Isnull(AlternateName,''))) > 0 ");
                 sb.Append("              AND @NameSep <> '' THEN Name ");
                 sb.Append("                                        + @NameSep ");
                 sb.Append("                                        + Ltrim(AlternateName) ");
                 sb.Append("         ELSE Name ");
                 sb.Append("       END Name, ");
                 // Resource rows carry a fixed literal CustomerId and type -1, so the two kinds
                 // are told apart by InitiatorType rather than by CustomerId.
                 sb.Append("       '{00000000-0000-0000-0000-000000000000}' CustomerId, ");
                 sb.Append("       -1 InitiatorType ");
                 sb.Append("FROM   Resources WITH (NOLOCK) ");
                 sb.Append("WHERE  ResourceId = @InitiatorId");
 

			// The SQL text is fixed for this fetch; the caller's id and the separator travel as
			// bound parameters, not inside the text.
			using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(database, sb.ToString()))
            {
				// Bound as DbType.Guid, so the id is compared as a uniqueidentifier against
				// ContactId and ResourceId.
				database.AddInParameter(dbCommand, "@InitiatorId", DbType.Guid, criteria.InitiatorId);
                database.AddInParameter(dbCommand, "@NameSep", DbType.String, serverSettingInfo.AlternateNameSeparator);
				using (CPSafeDataReader dataReader = new CPSafeDataReader(database.ExecuteReader(dbCommand)))
				{
					// Each row becomes one pair. The Guid is read twice: once as the key, and once
					// converted to the string stored in InitiatorResult.InitiatorId using
					// Guid.ToString's default hyphenated form.
					while (dataReader.Read())
					{
						this.Add(new NameValuePair(
                            dataReader.GetGuid("InitiatorId"),
                            new InitiatorResult(dataReader.GetGuid("InitiatorId").ToString(),
                                                dataReader.GetString("Name"),
                                                dataReader.GetGuid("CustomerId"),
                                                dataReader.GetInt32("InitiatorType")
                                                )));
					}
				}
			}
            // Locking again makes the returned list read-only for callers. Events are re-enabled
            // last, after the content is final.
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
		}

        /// <summary>
        /// Gets a read only list of all contacts and resources which match the given input letter
        /// </summary>
        /// <param name="criteria">
        /// resourceId
        /// searchString
        /// maxRecords
        /// VPJUsage (turning on will give option to select contacts from different customer)
        /// </param>
        protected void DataPortal_Fetch(CriteriaGetInitiatorsByInputLetter criteria)
        {
            // Same shared separator lookup as the single-id fetch, with the same need for
            // ServerSettingsInfo to be present in GlobalContext.
            ServerSettingsInfo serverSettingInfo = (ServerSettingsInfo)ApplicationContext.GlobalContext["ServerSettingsInfo"];
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            var database = CPUtilities.CreateDatabase();

			StringBuilder sb = new StringBuilder();
                 // The outer query returns up to MaxRecords + 1 rows of the unioned, sorted set.
                 // With MaxRecords 20, at most 21 rows come back, so a caller that receives 21 can
                 // tell more matches existed. A MaxRecords of 0 still allows one row.
                 sb.Append("SELECT   TOP ( @MaxRecords ");
                 sb.Append("                 + 1 ) * ");
                 // The derived table x unions three sources: contacts reached through an
                 // accessible engagement, contacts reached through a project the resource takes
                 // part in, and workgroup resources. UNION drops identical rows, so a contact
                 // found by both contact routes appears once.
                 sb.Append("FROM     (SELECT DISTINCT co.ContactId InitiatorId, ");
                 sb.Append("                          Isnull(co.Name,'') Name, ");
                 sb.Append("                          co.CustomerId, ");
                 sb.Append("                          -2 InitiatorType ");
                 sb.Append("          FROM   Contact co WITH (NOLOCK) ");
                 // Only contacts of non-deleted customers that also have a non-deleted engagement
                 // are considered. The join yields one row per engagement, and DISTINCT collapses
                 // them to one per contact.
                 sb.Append("          INNER JOIN  Customer cu WITH (NOLOCK) ON co.CustomerId = cu.CustomerId AND cu.deleted = 0x0 ");
                 sb.Append("          INNER JOIN  Engagement en WITH (NOLOCK) ON co.CustomerId = en.CustomerId  AND en.deleted = 0x0 ");
				 // The table-valued function runs per engagement for the calling resource, and
				 // only engagements it reports as Accessible keep the contact.
				 sb.Append("          CROSS APPLY FT_AccessCheckResourceToEngagement(@ResourceId,en.EngagementId) f ");
				 sb.Append("          WHERE f.Accessible = 0x1 ");
				 // A contact is visible to the resource if it is listed for them in
				 // ContactAvailableTo, was created by them, or is flagged AvailableToAll. The same
				 // three-way test appears in each contact query of this class.
				 sb.Append("                 AND (EXISTS (SELECT TOP 1 ca.ContactId ");
                 sb.Append("                              FROM   ContactAvailableTo ca WITH (NOLOCK) ");
                 sb.Append("                              WHERE  co.ContactId = ca.ContactId ");
                 sb.Append("                                     AND ca.ResourceId = @ResourceId) ");
                 sb.Append("                       OR co.CreatedBy = @ResourceId ");
                 sb.Append("                       OR co.AvailableToAll = 0x1) ");
                 sb.Append("                 AND co.deleted = 0x0 ");
                 // The search string is used exactly as given: a LIKE pattern with | as escape
                 // character. Any % or _ wildcards must already be in it, and a literal % is
                 // written |%. Trailing spaces of the contact name are trimmed first, and a null
                 // name is matched as an empty string.
                 sb.Append("                 AND Rtrim(Isnull(co.Name,'')) LIKE @SearchString ESCAPE '|' ");
                 // This branch also requires the customer to be qualified, a check the
                 // project-based contact branch does not make.
                 sb.Append("                 AND cu.qualified = 0x1 ");
                 // Only engagements whose MainEngagementId is null or equal to the literal shown
                 // are used. The other search branches of this class apply the same test.
                 sb.Append("                 AND Isnull(en.mainEngagementId,'{00000000-0000-0000-0000-000000000000}') = '{00000000-0000-0000-0000-000000000000}' ");
                 // The appended UNION joins this branch to whichever variant of the project-based
                 // branch the flag below selects.
                 sb.Append("          UNION  ");

                 // The two variants differ only in the project-involvement test. With
                 // HasVPJFeature it gains two billing-office routes; all other conditions are
                 // identical in both.
                 if (criteria.HasVPJFeature)
                 {
                     sb.Append("      SELECT DISTINCT co.ContactId InitiatorId, ");
                     sb.Append("                      Isnull(co.Name,'') Name, ");
                     sb.Append("                      co.CustomerId, ");
                     sb.Append("                      -2 InitiatorType ");
                     sb.Append("      FROM   Contact co WITH (NOLOCK), ");
                     sb.Append("             Engagement en WITH (NOLOCK), ");
                     sb.Append("             Project p WITH (NOLOCK) ");
                     // Contacts are reached through their customer's projects. The project must
                     // have status A, not be deleted, and belong to a non-deleted engagement of
                     // the same customer.
                     sb.Append("      WHERE  co.CustomerId = en.CustomerId ");
                     sb.Append("             AND co.CustomerId = p.CustomerId ");
                     sb.Append("             AND p.EngagementId = en.EngagementId");
                     sb.Append("             AND co.Deleted = 0x0 ");
                     sb.Append("             AND en.Deleted = 0x0 ");
                     sb.Append("             AND p.Deleted = 0x0 ");
                     sb.Append("             AND p.ProjectStatus = 'A' ");
                     sb.Append("             AND (EXISTS (SELECT TOP 1 ca.ContactId ");
                     sb.Append("                          FROM   ContactAvailableTo ca WITH (NOLOCK) ");
                     sb.Append("                          WHERE  co.ContactId = ca.ContactId ");
                     sb.Append("                                 AND ca.ResourceId = @ResourceId) ");
                     sb.Append("                   OR co.CreatedBy = @ResourceId ");
                     sb.Append("                   OR co.AvailableToAll = 0x1) ");
                     sb.Append("             AND Rtrim(Isnull(co.Name,'')) LIKE @SearchString ESCAPE '|' ");
                     sb.Append("             AND Isnull(en.MainEngagementId,'{00000000-0000-0000-0000-000000000000}') = '{00000000-0000-0000-0000-000000000000}' ");
                     // The customer must also have at least one non-deleted EngRequestBillingRule
                     // marked AvailToEnterprise.
                     sb.Append("             AND EXISTS (SELECT TOP 1 br.CustomerId ");
                     sb.Append("                         FROM   EngRequestBillingRule br WITH (NOLOCK) ");
                     sb.Append("                         WHERE  co.CustomerId = br.CustomerId ");
                     sb.Append("                                AND br.Deleted = 0x0 ");
                     sb.Append("                                AND br.AvailToEnterprise  = 0x1) ");
                     // The resource must be tied to the project by at least one UNION arm; EXISTS
                     // succeeds as soon as any arm returns a row.
                     sb.Append("             AND EXISTS (SELECT mm.ProjectId ");
                     sb.Append("                         FROM   ManageMember mm WITH (NOLOCK) ");
                     sb.Append("                         WHERE  mm.ProjectId = p.ProjectId ");
                     sb.Append("                                AND mm.ResourceId = @ResourceId ");
                     sb.Append("                         UNION  ");
                     sb.Append("                         SELECT cmm.ProjectId ");
                     sb.Append("                         FROM   CoManageMember cmm WITH (NOLOCK) ");
                     sb.Append("                         WHERE  cmm.ProjectId = p.ProjectId ");
                     sb.Append("                                AND cmm.ResourceId = @ResourceId ");
                     sb.Append("                         UNION  ");
                     sb.Append("                         SELECT pat.ProjectId ");
                     sb.Append("                         FROM   ProjectAvailableTo pat WITH (NOLOCK) ");
                     sb.Append("                         WHERE  pat.ProjectId = p.ProjectId ");
                     sb.Append("                                AND pat.ResourceId = @ResourceId ");
                     sb.Append("                         UNION  ");
                     // First billing-office route: the resource is listed in BoComanageres for the
                     // billing office of the project's engagement and has a non-historical
                     // workgroup membership. The arm selects p.ProjectId because only the
                     // existence of a row matters.
                     sb.Append("                         SELECT p.ProjectId ");
                     sb.Append("                         FROM   BoComanageres bo WITH (NOLOCK) ");
                     sb.Append("                                INNER JOIN WorkgroupMember wm WITH (NOLOCK) ");
                     sb.Append("                                  ON wm.Resourceid = bo.Resourceid ");
                     sb.Append("                                     AND wm.Historical = 0x0 ");
                     sb.Append("                         WHERE  bo.BillingofficeId = en.BillingofficeId ");
                     sb.Append("                                AND wm.ResourceId = @ResourceId ");
                     sb.Append("                         UNION  ");
                     // Second billing-office route: the billing office lists, in BoComanagewkgrp,
                     // a workgroup in which the resource is a non-historical member.
                     sb.Append("                         SELECT p.ProjectId ");
                     sb.Append("                         FROM   BoComanagewkgrp bow WITH (NOLOCK) ");
                     sb.Append("                                INNER JOIN WorkgroupMember wm WITH (NOLOCK) ");
                     sb.Append("                                  ON wm.WorkgroupId = bow.WorkgroupId ");
                     sb.Append("                                     AND wm.Historical = 0x0 ");
                     sb.Append("                         WHERE  bow.BillingofficeId = en.BillingofficeId ");
                     sb.Append("                                AND wm.ResourceId = @ResourceId ");
                     sb.Append("                         UNION  ");
                     // Task route: the resource holds a non-deleted, unlocked assignment on this
                     // project for a task that is itself non-deleted and unlocked.
                     sb.Append("                         SELECT ta.ProjectId ");
                     sb.Append("                         FROM   TaskAssignment ta WITH (NOLOCK), ");
                     sb.Append("                                Tasks t WITH (NOLOCK) ");
                     sb.Append("                         WHERE  ta.ProjectId = p.ProjectId ");
                     sb.Append("                                AND ta.ResourceId = @ResourceId ");
                     sb.Append("                                AND ta.TaskId = t.TaskId ");
                     sb.Append("                                AND t.Deleted = 0x0 ");
                     sb.Append("                                AND t.Locked = 0x0 ");
                     sb.Append("                                AND ta.Deleted = 0x0 ");
                     sb.Append("                                AND ta.Locked = 0x0) ");
                 }
                 else
                 {
                     // Without the feature, contacts are reached through the same project checks,
                     // minus the two billing-office routes.
                     sb.Append("      SELECT DISTINCT co.ContactId InitiatorId, ");
                     sb.Append("                      Isnull(co.Name,'') Name, ");
                     sb.Append("                      co.CustomerId, ");
                     sb.Append("                      -2 InitiatorType ");
                     sb.Append("      FROM   Contact co WITH (NOLOCK), ");
                     sb.Append("             Engagement en WITH (NOLOCK), ");
                     sb.Append("             Project p WITH (NOLOCK) ");
                     sb.Append("      WHERE  co.CustomerId = en.CustomerId ");
                     sb.Append("             AND co.CustomerId = p.CustomerId ");
				     sb.Append("             AND p.EngagementId = en.EngagementId");

					 sb.Append("             AND co.Deleted = 0x0 ");
                     sb.Append("             AND en.Deleted = 0x0 ");
                     sb.Append("             AND p.Deleted = 0x0 ");
                     sb.Append("             AND p.ProjectStatus = 'A' ");
                     sb.Append("             AND (EXISTS (SELECT TOP 1 ca.ContactId ");
                     sb.Append("                          FROM   ContactAvailableTo ca WITH (NOLOCK) ");
                     sb.Append("                          WHERE  co.ContactId = ca.ContactId ");
                     sb.Append("                                 AND ca.ResourceId = @ResourceId) ");
                     sb.Append("                   OR co.CreatedBy = @ResourceId ");
                     sb.Append("                   OR co.AvailableToAll = 0x1) ");
                     sb.Append("             AND Rtrim(Isnull(co.Name,'')) LIKE @SearchString ESCAPE '|' ");
                     sb.Append("             AND Isnull(en.MainEngagementId,'{00000000-0000-0000-0000-000000000000}') = '{00000000-0000-0000-0000-000000000000}' ");
                     sb.Append("             AND EXISTS (SELECT TOP 1 br.CustomerId ");
                     sb.Append("                         FROM   EngRequestBillingRule br WITH (NOLOCK) ");
                     sb.Append("                         WHERE  co.CustomerId = br.CustomerId ");
                     sb.Append("                                AND br.Deleted = 0x0 ");
                     sb.Append("                                AND br.AvailToEnterprise  = 0x1) ");
                     sb.Append("             AND EXISTS (SELECT mm.ProjectId ");
                     sb.Append("                         FROM   ManageMember mm WITH (NOLOCK) ");
                     sb.Append("                         WHERE  mm.ProjectId = p.ProjectId ");
                     sb.Append("                                AND mm.ResourceId = @ResourceId ");
                     sb.Append("                         UNION  ");
                     sb.Append("                         SELECT cmm.ProjectId ");
                     sb.Append("                         FROM   CoManageMember cmm WITH (NOLOCK) ");
                     sb.Append("                         WHERE  cmm.ProjectId = p.ProjectId ");
                     sb.Append("                                AND cmm.ResourceId = @ResourceId ");
                     sb.Append("                         UNION  ");
                     sb.Append("                         SELECT pat.ProjectId ");
                     sb.Append("                         FROM   ProjectAvailableTo pat WITH (NOLOCK) ");
                     sb.Append("                         WHERE  pat.ProjectId = p.ProjectId ");
                     sb.Append("                                AND pat.ResourceId = @ResourceId ");
                     sb.Append("                         UNION  ");
                     sb.Append("                         SELECT ta.ProjectId ");
                     sb.Append("                         FROM   TaskAssignment ta WITH (NOLOCK), ");
                     sb.Append("                                Tasks t WITH (NOLOCK) ");
                     sb.Append("                         WHERE  ta.ProjectId = p.ProjectId ");
                     sb.Append("                                AND ta.ResourceId = @ResourceId ");
                     sb.Append("                                AND ta.TaskId = t.TaskId ");
                     sb.Append("                                AND t.Deleted = 0x0 ");
                     sb.Append("                                AND t.Locked = 0x0 ");
                     sb.Append("                                AND ta.Deleted = 0x0 ");
                     sb.Append("                                AND ta.Locked = 0x0) ");
                 }

                 // Resources are matched without regard to customer: any non-deleted resource with
                 // a non-historical workgroup membership whose Name or AlternateName fits the
                 // pattern. Unlike contact names, these are not right-trimmed before LIKE.
                 sb.Append("          UNION  ");
                 sb.Append("          SELECT r.ResourceId InitiatorId, ");
                 sb.Append("                 CASE  ");
                 sb.Append("                   WHEN Len(Ltrim(Isnull(r.AlternateName,''))) > 0 ");
                 sb.Append("                        AND @NameSep <> '' THEN r.Name ");
                 sb.Append("                                                  + @NameSep ");
                 sb.Append("                                                  + Ltrim(r.AlternateName) ");
                 sb.Append("                   ELSE r.Name ");
                 sb.Append("                 END Name, ");
                 sb.Append("                 '{00000000-0000-0000-0000-000000000000}' CustomerId, ");
                 sb.Append("                 -1 InitiatorType ");
                 sb.Append("          FROM   Resources r WITH (NOLOCK), ");
                 sb.Append("                 workgroupmember wgm WITH (NOLOCK) ");
                 // A resource with several current memberships yields repeated identical rows
                 // here, which the UNION collapses into one.
                 sb.Append("          WHERE  wgm.resourceId = r.resourceId ");
                 sb.Append("                 AND wgm.historical = 0 ");
                 sb.Append("                 AND r.deleted = 0x0 ");
                 sb.Append("                 AND ((r.Name IS NOT NULL  ");
                 sb.Append("                       AND r.Name LIKE @SearchString ESCAPE '|') ");
                 sb.Append("                       OR (r.AlternateName IS NOT NULL  ");
                 sb.Append("                           AND r.AlternateName LIKE @SearchString ESCAPE '|'))) AS x ");
                 // Sorting by InitiatorType puts contacts (-2) before resources (-1), each
                 // alphabetical by Name. TOP takes rows in this order, so resources are the first
                 // to be dropped when the limit is reached.
                 sb.Append("ORDER BY InitiatorType, ");
                 sb.Append("         Name");


            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(database, sb.ToString()))
            {
                // Parameter names must match the @ names in the text. @ResourceId is referenced in
                // several branches but bound only once.
                database.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, criteria.ResourceId);
                database.AddInParameter(dbCommand, "@SearchString", DbType.String, criteria.SearchString);
                database.AddInParameter(dbCommand, "@NameSep", DbType.String, serverSettingInfo.AlternateNameSeparator);
                // TOP takes a parenthesised expression, so the limit is bound as an Int32
                // parameter rather than written into the SQL text.
                database.AddInParameter(dbCommand, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
                using (CPSafeDataReader dataReader = new CPSafeDataReader(database.ExecuteReader(dbCommand)))
                {
                    while (dataReader.Read())
                    {
                        // Rows are added in the query's sort order, so the list keeps the
                        // contacts-then-resources alphabetical sequence.
                        this.Add(new NameValuePair(
                            dataReader.GetGuid("InitiatorId"),
                            new InitiatorResult(dataReader.GetGuid("InitiatorId").ToString(),
                                                dataReader.GetString("Name"),
                                                dataReader.GetGuid("CustomerId"),
                                                dataReader.GetInt32("InitiatorType")
                                                )));
                    }
                }
            }
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        //get all contacts of a customer
        protected void DataPortal_Fetch(CriteriaGetContactsByCustomer criteria)
        {
            // This fetch does not read ServerSettingsInfo, because it returns contacts only and
            // builds no composed names.
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
			var database = CPUtilities.CreateDatabase();

            StringBuilder sb = new StringBuilder();
            // The id column keeps its name ContactId here, so the reader below reads ContactId
            // instead of InitiatorId. Every row is typed -2.
            sb.Append("SELECT DISTINCT co.ContactId, ");
            sb.Append("                isnull(co.Name,'') Name, ");
            sb.Append("                co.CustomerId, ");
            sb.Append("                -2 InitiatorType ");
            // Joining Engagement limits results to customers with at least one non-deleted
            // engagement, and DISTINCT removes repeats caused by several engagements. No
            // MainEngagementId test, name filter or row limit applies.
            sb.Append("FROM            Contact co WITH (NOLOCK), Customer cu WITH (NOLOCK), Engagement en  WITH (NOLOCK) ");
            sb.Append("WHERE           co.CustomerId = cu.CustomerId ");
            sb.Append("                AND co.CustomerId = en.CustomerId ");
            sb.Append("                AND co.CustomerId = @CustomerId ");
            sb.Append("                AND co.Deleted = 0x0 ");
            sb.Append("                AND cu.Deleted = 0x0 ");
            sb.Append("                AND en.Deleted = 0x0 ");
            // Same visibility rule as the search queries, written as IN over ContactAvailableTo
            // instead of EXISTS.
            sb.Append("                AND (co.ContactId IN (SELECT ca.ContactId ");
            sb.Append("                                      FROM   ContactAvailableTo ca WITH (NOLOCK) ");
            sb.Append("                                      WHERE  co.ContactId = ca.ContactId ");
            sb.Append("                                             AND ca.ResourceId = @ResourceId) ");
            sb.Append("                     OR co.CreatedBy = @ResourceId ");
            sb.Append("                     OR co.AvailableToAll = 1 ) ");
            sb.Append("ORDER BY        Name");


            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(database, sb.ToString()))
            {
                // Both ids are sent as strings produced by Guid.ToString() with DbType.String,
                // unlike the other fetches, which bind DbType.Guid.
                database.AddInParameter(dbCommand, "@ResourceId", DbType.String, criteria.ResourceId.ToString());
                database.AddInParameter(dbCommand, "@CustomerId", DbType.String, criteria.CustomerId.ToString());
                using (CPSafeDataReader dataReader = new CPSafeDataReader(database.ExecuteReader(dbCommand)))
                {
                    while (dataReader.Read())
                    {
                        // The key comes from ContactId, and the stored InitiatorId is that Guid's
                        // string form.
                        this.Add(new NameValuePair(
                            dataReader.GetGuid("ContactId"),
                            new InitiatorResult(dataReader.GetGuid("ContactId").ToString(),
                                                dataReader.GetString("Name"),
                                                dataReader.GetGuid("CustomerId"),
                                                dataReader.GetInt32("InitiatorType")
                                                )));
                    }
                }
            }
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Retrieves a read only list of all initiators and contacts who match the given criteria
        /// </summary>
        /// <param name="criteria">
        /// resourceId
        /// searchString
        /// customerId
        /// maxRecords
        /// </param>
        protected void DataPortal_Fetch(CriteriaGetInitiatorsByCustomerAndInputLetter criteria)
        {
            // Same separator lookup and unlock sequence as the other search fetch.
            ServerSettingsInfo serverSettingInfo = (ServerSettingsInfo)ApplicationContext.GlobalContext["ServerSettingsInfo"];
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
			var database = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder();
                 // Same MaxRecords + 1 cap and contacts-first ordering as the input-letter search,
                 // so MaxRecords 10 returns at most 11 rows.
                 sb.Append("SELECT   TOP ( @MaxRecords ");
                 sb.Append("                 + 1 ) * ");
                 sb.Append("FROM     (SELECT DISTINCT co.ContactId InitiatorId, ");
                 sb.Append("                          Isnull(co.Name,'') Name, ");
                 sb.Append("                          co.CustomerId, ");
                 sb.Append("                          -2 InitiatorType ");
                 // Contact and Engagement are cross-joined and both filtered to @CustomerId. A
                 // contact qualifies only when its customer has at least one non-deleted
                 // engagement passing the MainEngagementId test, and DISTINCT folds the
                 // per-engagement repeats.
                 sb.Append("          FROM   Contact co WITH (NOLOCK), ");
                 sb.Append("                 Engagement en WITH (NOLOCK) ");
                 // Unlike the input-letter search, there is no engagement access check, no
                 // qualified-customer test and no project route here.
                 sb.Append("          WHERE  co.CustomerId = @CustomerId ");
                 sb.Append("                 AND en.CustomerId = @CustomerId ");
                 sb.Append("                 AND (EXISTS (SELECT TOP 1 ca.ContactId ");
                 sb.Append("                              FROM   ContactAvailableTo ca WITH (NOLOCK) ");
                 sb.Append("                              WHERE  co.ContactId = ca.ContactId ");
                 sb.Append("                                     AND ca.ResourceId = @ResourceId) ");
                 sb.Append("                       OR co.CreatedBy = @ResourceId ");
                 sb.Append("                       OR co.AvailableToAll = 0x1) ");
                 sb.Append("                 AND co.deleted = 0x0 ");
                 sb.Append("                 AND en.deleted = 0x0 ");
                 sb.Append("                 AND Rtrim(Isnull(co.Name,'')) LIKE @SearchString ESCAPE '|' ");
                 sb.Append("                 AND Isnull(en.mainEngagementId,'{00000000-0000-0000-0000-000000000000}') = '{00000000-0000-0000-0000-000000000000}' ");
                 sb.Append("          UNION  ");
                 // The resource half ignores @CustomerId, so matching workgroup resources are
                 // listed alongside the chosen customer's contacts whatever customer was given.
                 sb.Append("          SELECT r.ResourceId InitiatorId, ");
                 sb.Append("                 CASE  ");
                 sb.Append("                   WHEN Len(Ltrim(Isnull(r.AlternateName,''))) > 0 ");
                 sb.Append("                        AND @NameSep <> '' THEN r.Name ");
                 sb.Append("                                                  + @NameSep ");
                 sb.Append("                                                  + Ltrim(r.AlternateName) ");
                 sb.Append("                   ELSE r.Name ");
                 sb.Append("                 END Name, ");
                 sb.Append("                 '{00000000-0000-0000-0000-000000000000}' CustomerId, ");
                 sb.Append("                 -1 InitiatorType ");
                 sb.Append("          FROM   Resources r WITH (NOLOCK), ");
                 sb.Append("                 workgroupmember wgm WITH (NOLOCK) ");
                 sb.Append("          WHERE  wgm.resourceId = r.resourceId ");
                 sb.Append("                 AND wgm.historical = 0 ");
                 sb.Append("                 AND r.deleted = 0x0 ");
                 sb.Append("                 AND ((r.Name IS NOT NULL  ");
                 sb.Append("                       AND r.Name LIKE @SearchString ESCAPE '|') ");
                 sb.Append("                       OR (r.AlternateName IS NOT NULL  ");
                 sb.Append("                           AND r.AlternateName LIKE @SearchString ESCAPE '|'))) AS x ");
                 sb.Append("ORDER BY InitiatorType, ");
                 sb.Append("         Name");


            // Guids are bound with DbType.Guid here, and each @ name in the text has exactly one
            // binding.
            using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(database, sb.ToString()))
            {
                database.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, criteria.ResourceId);
                database.AddInParameter(dbCommand, "@CustomerId", DbType.Guid, criteria.CustomerId);
                database.AddInParameter(dbCommand, "@SearchString", DbType.String, criteria.SearchString);
                database.AddInParameter(dbCommand, "@NameSep", DbType.String, serverSettingInfo.AlternateNameSeparator);
                database.AddInParameter(dbCommand, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
                using (CPSafeDataReader dataReader = new CPSafeDataReader(database.ExecuteReader(dbCommand)))
                {
                    while (dataReader.Read())
                    {
                        this.Add(new NameValuePair(
                            dataReader.GetGuid("InitiatorId"),
                            new InitiatorResult(dataReader.GetGuid("InitiatorId").ToString(),
                                                dataReader.GetString("Name"),
                                                dataReader.GetGuid("CustomerId"),
                                                dataReader.GetInt32("InitiatorType")
                                                )));
                    }
                }
            }
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        #endregion

        #region Constructor
        /// <summary>
        /// Public parameterless constructor; the data portal creates the instance with it before
        /// calling the matching DataPortal_Fetch.
        /// </summary>
        public InitiatorNameValueList() { }
        #endregion

        #region Criteria

        /// <summary>
        /// Criteria classes are serializable so they can cross the data portal, and each class
        /// selects its own DataPortal_Fetch overload by type.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetInitiator : CPCriteriaBase<CriteriaGetInitiator>
        {
            /// <summary>
            /// Registered CSLA managed property. ReadProperty and LoadProperty read and store the
            /// value directly, without the authorization checks that GetProperty and SetProperty
            /// perform.
            /// </summary>
            public static readonly Csla.PropertyInfo<Guid> InitiatorIdProperty = RegisterProperty<Guid>(c => c.InitiatorId);
            internal Guid InitiatorId
            {
                get { return ReadProperty<Guid>(InitiatorIdProperty); }
                set { LoadProperty<Guid>(InitiatorIdProperty, value); }
            }

            /// <summary>
            /// The parameterless form leaves InitiatorId at its default until a value is loaded.
            /// </summary>
            internal CriteriaGetInitiator() { }
            internal CriteriaGetInitiator(Guid initiatorId)
            {
                this.InitiatorId = initiatorId;
            }
        }

        //criteria for look up initiators
        [Serializable]
        protected internal class CriteriaGetInitiatorsByInputLetter : CPCriteriaBase<CriteriaGetInitiatorsByInputLetter>
        {
            /// <summary>
            /// Chooses which SQL text the input-letter fetch builds: true adds the two
            /// billing-office project routes.
            /// </summary>
            public static readonly Csla.PropertyInfo<bool> HasVPJFeatureProperty = RegisterProperty<bool>(c => c.HasVPJFeature);
            internal bool HasVPJFeature
            {
                get { return ReadProperty<bool>(HasVPJFeatureProperty); }
                set { LoadProperty<bool>(HasVPJFeatureProperty, value); }
            }


            /// <summary>
            /// Used for the engagement access function, the contact visibility test and the
            /// project-involvement routes.
            /// </summary>
            public static readonly Csla.PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty<Guid>(ResourceIdProperty); }
                set { LoadProperty<Guid>(ResourceIdProperty, value); }
            }

            /// <summary>
            /// Passed to SQL unchanged as a LIKE pattern with | as the escape character, so the
            /// caller supplies any wildcards.
            /// </summary>
            public static readonly Csla.PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            internal string SearchString
            {
                get { return ReadProperty<string>(SearchStringProperty); }
                set { LoadProperty<string>(SearchStringProperty, value); }
            }

            /// <summary>
            /// The query returns up to one row more than this value.
            /// </summary>
            public static readonly Csla.PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);
            internal int MaxRecords
            {
                get { return ReadProperty<int>(MaxRecordsProperty); }
                set { LoadProperty<int>(MaxRecordsProperty, value); }
            }

            internal CriteriaGetInitiatorsByInputLetter() { }
            internal CriteriaGetInitiatorsByInputLetter(
                bool hasVPJFeature
                , Guid resourceId
                , String searchString
                , int maxRecords)
            {
                this.HasVPJFeature = hasVPJFeature;
                this.ResourceId = resourceId;
                this.SearchString = searchString;
                this.MaxRecords = maxRecords;
            }
        }

        //criteria for look up contacts
        [Serializable]
        protected internal class CriteriaGetContactsByCustomer : CPCriteriaBase<CriteriaGetContactsByCustomer>
        {
            /// <summary>
            /// The contacts-by-customer fetch sends this value, and CustomerId, as strings rather
            /// than Guids.
            /// </summary>
            public static readonly Csla.PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty<Guid>(ResourceIdProperty); }
                set { LoadProperty<Guid>(ResourceIdProperty, value); }
            }

            public static readonly Csla.PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);
            internal Guid CustomerId
            {
                get { return ReadProperty<Guid>(CustomerIdProperty); }
                set { LoadProperty<Guid>(CustomerIdProperty, value); }
            }


            internal CriteriaGetContactsByCustomer() { }
            internal CriteriaGetContactsByCustomer(Guid resourceId, Guid customerId)
            {
                this.ResourceId = resourceId;
                this.CustomerId = customerId;
            }
        }

        //criteria for look up initiators of a customer
        [Serializable]
        protected internal class CriteriaGetInitiatorsByCustomerAndInputLetter : CPCriteriaBase<CriteriaGetInitiatorsByCustomerAndInputLetter>
        {
            /// <summary>
            /// Same values as the input-letter criteria, except that CustomerId replaces the
            /// feature flag. SearchString is again a raw LIKE pattern, and MaxRecords is one less
            /// than the row cap.
            /// </summary>
            public static readonly Csla.PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty<Guid>(ResourceIdProperty); }
                set { LoadProperty<Guid>(ResourceIdProperty, value); }
            }
            public static readonly Csla.PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);
            internal Guid CustomerId
            {
                get { return ReadProperty<Guid>(CustomerIdProperty); }
                set { LoadProperty<Guid>(CustomerIdProperty, value); }
            }
            public static readonly Csla.PropertyInfo<string> SearchStringProperty = RegisterProperty<string>(c => c.SearchString);
            internal string SearchString
            {
                get { return ReadProperty<string>(SearchStringProperty); }
                set { LoadProperty<string>(SearchStringProperty, value); }
            }
            public static readonly Csla.PropertyInfo<int> MaxRecordsProperty = RegisterProperty<int>(c => c.MaxRecords);
            internal int MaxRecords
            {
                get { return ReadProperty<int>(MaxRecordsProperty); }
                set { LoadProperty<int>(MaxRecordsProperty, value); }
            }

            internal CriteriaGetInitiatorsByCustomerAndInputLetter() { }
            public CriteriaGetInitiatorsByCustomerAndInputLetter(Guid resourceId, Guid customerId, String searchString, int maxRecords)
            {
                this.ResourceId = resourceId;
                this.CustomerId = customerId;
                this.SearchString = searchString;
                this.MaxRecords = maxRecords;
            }
        }
        #endregion

        /// <summary>
        /// Value half of each pair, serializable so it travels with the list. InitiatorId repeats
        /// the key as a string.
        /// </summary>
        [Serializable()]
        public class InitiatorResult
        {
            public string InitiatorId { get; set; }
            public string Name { get; set; }
            /// <summary>
            /// The contact's customer for -2 rows; resource rows get the fixed literal written in
            /// the SQL.
            /// </summary>
            public Guid CustomerId { get; set; }
            /// <summary>
            /// Set to -2 for contact rows and -1 for resource rows by every query in this class.
            /// </summary>
            public int InitiatorType { get; set; }
            /// <param name="initiatorId"></param>
            /// <param name="name"></param>
            /// <param name="customerId"></param>
            /// <param name="initiatorType"> -1 is resource, -2 is contact</param>
            public InitiatorResult(string initiatorId, string name, Guid customerId, int initiatorType)
            {
                // Stores the four values as given, with no validation or conversion.
                this.InitiatorId = initiatorId;
                this.Name = name;
                this.CustomerId = customerId;
                this.InitiatorType = initiatorType;
            }
        }
	}
}
