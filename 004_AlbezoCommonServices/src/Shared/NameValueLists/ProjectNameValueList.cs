/*
 * Builds read-only lists of project id and display-name pairs by running SQL queries, with one
 * query shape per lookup case. Each public static method wraps its arguments in a nested criteria
 * object and calls DataPortal.Fetch, which routes the call to the DataPortal_Fetch overload whose
 * parameter type matches that criteria; GetProjects passes a bool and reaches the bool overload.
 * Every fetch runs in the same order: read the server settings from the global context, silence
 * list-changed events and unlock the list, build parameterized SQL, add one NameValuePair per row,
 * then lock the list and turn events back on. Most queries join a project's name and alternate
 * name with the separator taken from those settings.
 */
#nullable enable
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Text;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using Csla.Serialization;
using Csla.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// A collection of Projects
    /// </summary>
    [Serializable()]
    public class ProjectNameValueList : CPNameValueListBase<Guid, string>
    {
        #region Enterprise

        #region Project Proxies

        /// <summary>
        /// Get Project NameValueList for Enterprise Search
        /// </summary>
        public static ProjectNameValueList GetProjectsByInputLetter(bool hasVPJFeature, Guid resourceId, string searchString, int maxRecords)
        {
            // The criteria object carries all four arguments to
            // DataPortal_Fetch(CriteriaGetProjectsByInputLetter), which picks one of two queries
            // from hasVPJFeature. searchString goes unchanged into a LIKE pattern with '|' as the
            // escape character, so the caller must add any % or _ wildcards and put '|' before a
            // literal one; for example "Al%" matches names starting with Al. At most maxRecords +
            // 1 pairs come back.
            return DataPortal.Fetch<ProjectNameValueList>(new CriteriaGetProjectsByInputLetter(hasVPJFeature, resourceId, searchString, maxRecords));
        }

        /// <summary>
        /// Get Project NameValueList for Enterprise Search by Customer and Input Letter
        /// </summary>
        public static ProjectNameValueList GetProjectsByCustomerAndInputLetter(bool hasVPJFeature, Guid resourceId, Guid customerId, string searchString, int maxRecords)
        {
            // Works like GetProjectsByInputLetter, but the server query also keeps only projects
            // whose CustomerId equals customerId. A Guid.Empty customerId is sent as is, so only
            // projects stored with that exact value would match.
            return DataPortal.Fetch<ProjectNameValueList>(new CriteriaGetProjectsByCustomerAndInputLetter(hasVPJFeature, resourceId, customerId, searchString, maxRecords));
        }

        /// <summary>
        /// Get Project NameValueList by EngagementId
        /// </summary>
        public static ProjectNameValueList GetProjectsByEngagement(bool hasVPJFeature, Guid resourceId, Guid engagementId, string searchString, int maxRecords)
        {
            // Works like GetProjectsByInputLetter, but the server query keeps only projects of the
            // given engagement. The same LIKE rules for searchString and the same maxRecords + 1
            // row cap apply.
            return DataPortal.Fetch<ProjectNameValueList>(new CriteriaGetProjectsByEngagement(hasVPJFeature, resourceId, engagementId, searchString, maxRecords));
        }

        /// <summary>
        /// Get Project NameValueLis for Expense
        /// </summary>
        /// <param name="engagementId"></param>
        /// <param name="resourceId"></param>
        /// <returns></returns>
        public static ProjectNameValueList GetExpenseProject(Guid engagementId, Guid resourceId)
        {
            // The argument order here is engagementId and then resourceId, the reverse of the
            // other proxies, and the criteria constructor keeps that order. This lookup has no
            // search string and no row cap.
            return DataPortal.Fetch<ProjectNameValueList>(new CriteriaGetExpenseProject(engagementId, resourceId));
        }
        /// <summary>
        /// Gets the Engagement Project Proxy
        /// </summary>
        public static ProjectNameValueList GetEngagementProject(Guid engagementId)
        {
            // Returns every non-deleted project of the engagement, with no resource filter, no
            // status filter, no search and no row cap.
            return DataPortal.Fetch<ProjectNameValueList>(new CriteriaGetEngagementProject(engagementId));
        }

        /// <summary>
        /// Gets the Project List for Budget
        /// </summary>
        public static ProjectNameValueList GetBudgetProject(bool hasVPJFeature, Guid resourceId, Guid engagementId, string sourceProjectId, string searchString, int maxRecords)
        {
            // sourceProjectId is passed as text and must not be null, because the fetch reads its
            // Length. An empty string keeps only projects that have no live budget. Any other
            // value must parse as a Guid and removes that one project from the list.
            return DataPortal.Fetch<ProjectNameValueList>(new CriteriaGetBudgetProject(hasVPJFeature, resourceId, engagementId, sourceProjectId, searchString, maxRecords));
        }

        /// <summary>
        /// Gets the Material Project Proxy
        /// </summary>
        public static ProjectNameValueList GetMaterialProject(Guid resourceId, Guid engagementId, string searchString, int maxRecords)
        {
            // No VPJ flag is passed here; the server query asks a database function about the
            // resource's features instead, and only for the ProjectAvailableTo access route.
            return DataPortal.Fetch<ProjectNameValueList>(new CriteriaGetMaterialProject(resourceId, engagementId, searchString, maxRecords));
        }

        /// <summary>
        /// Gets all projects
        /// </summary>
        public static ProjectNameValueList GetProjects(bool includedInDemand = false)
        {
            // The bool itself serves as the criteria, so DataPortal.Fetch routes it to
            // DataPortal_Fetch(bool). false lists projects of every status code except 'C'; true
            // narrows the status codes to those marked for the histogram.
            return DataPortal.Fetch<ProjectNameValueList>(includedInDemand);
        }

        #endregion Project Proxies

        #region DataPortal Methods

        /// <summary>
        /// Fetches projects the resource can reach whose name or alternate name matches the search
        /// pattern, capped at MaxRecords + 1 rows. The VPJ branch accepts two more access routes
        /// through the engagement's billing office.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetProjectsByInputLetter criteria)
        {
            // The settings must be in ApplicationContext.GlobalContext under "ServerSettingsInfo"
            // before the fetch runs. If the key is missing, settings is null and reading
            // AlternateNameSeparator further down throws a NullReferenceException; a value of
            // another type fails here with an InvalidCastException.
            var settings = (ServerSettingsInfo)(ApplicationContext.GlobalContext["ServerSettingsInfo"]);

            // The list is normally read-only, so it must be unlocked before Add can run, and
            // events stay off so no change notice fires per added row. Both settings are restored
            // after the reader loop.
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            // A new Database object is made per fetch. The command built from it owns the
            // connection that is disposed after reading.
            var db = CPUtilities.CreateDatabase();

            var sql = new StringBuilder();
            // The two SQL texts differ only in the EXISTS subquery. The VPJ text has two extra
            // UNION branches that grant access through the engagement's billing office.
            if (criteria.HasVPJFeature)
            {
                // TOP (@MaxRecords + 1) reads one row beyond the requested count; with MaxRecords
                // 20, up to 21 rows return. If the list ends up with MaxRecords + 1 pairs, more
                // projects matched than were asked for. With MaxRecords 0, TOP (1) still returns
                // one row.
                sql.Append("SELECT   TOP ( @MaxRecords ");
                sql.Append("                 + 1 ) p.ProjectId, ");
                // The display name joins the name, the separator and the left-trimmed alternate
                // name, but only when the alternate name has text after trimming and the separator
                // is not empty. For example, Name "Alpha", AlternateName "  Beta" and separator "
                // - " give "Alpha - Beta"; an empty separator or a blank alternate name gives just
                // "Alpha".
                sql.Append("                       CASE  ");
                sql.Append("                         WHEN Len(Ltrim(Isnull(p.AlternateName,''))) > 0 ");
                sql.Append("                              AND @NameSep <> '' THEN p.Name ");
                sql.Append("                                                        + @NameSep ");
                sql.Append("                                                        + Ltrim(p.AlternateName) ");
                sql.Append("                         ELSE p.Name ");
                sql.Append("                       END Name ");
                // The inner join brings in the engagement columns used by the filters below. A
                // project with no matching engagement row drops out of the result.
                sql.Append("FROM     project p WITH (NOLOCK) inner join Engagement en WITH (NOLOCK) on p.EngagementId = en.EngagementId ");
                // Only projects with status code 'A' that are not flagged deleted are kept.
                sql.Append("WHERE    p.ProjectStatus = 'A' ");
                sql.Append("         AND p.Deleted = 0x0 ");
                // The EXISTS succeeds when any UNION branch returns a row for this project and
                // @ResourceId, so each branch is one separate way for the resource to reach the
                // project. The branches are: manage member, co-manage member, ProjectAvailableTo,
                // the two billing-office routes, and live task assignments.
                sql.Append("         AND EXISTS (SELECT mm.projectid ");
                sql.Append("                     FROM   managemember mm WITH (NOLOCK) ");
                sql.Append("                     WHERE  mm.ProjectId = P.ProjectId ");
                sql.Append("                            AND mm.resourceid = @ResourceId ");
                sql.Append("                     UNION  ");
                sql.Append("                     SELECT cmm.projectid ");
                sql.Append("                     FROM   comanagemember cmm WITH (NOLOCK) ");
                sql.Append("                     WHERE  cmm.ProjectId = P.ProjectId ");
                sql.Append("                            AND cmm.resourceid = @ResourceId ");
                sql.Append("                     UNION  ");
                sql.Append("                     SELECT pat.projectid ");
                sql.Append("                     FROM   ProjectAvailableTo pat WITH (NOLOCK) ");
                sql.Append("                     WHERE  pat.ProjectId = P.ProjectId ");
                sql.Append("                            AND pat.resourceid = @ResourceId ");
                sql.Append("                     UNION  ");
                // Billing-office co-manager route: it matches when @ResourceId is itself listed in
                // BoComanageres for the engagement's billing office and also has a WorkgroupMember
                // row with Historical = 0. The branch correlates only through en.BillingofficeId,
                // not through the project id.
                sql.Append("                     SELECT p.projectid ");
                sql.Append("                     FROM   BoComanageres bo WITH (NOLOCK) ");
                sql.Append("                            INNER JOIN WorkgroupMember wm WITH (NOLOCK) ");
                sql.Append("                              ON wm.Resourceid = bo.Resourceid ");
                sql.Append("                                 AND wm.Historical = 0x0 ");
                sql.Append("                     WHERE  bo.BillingofficeId = en.BillingofficeId ");
                sql.Append("                            AND wm.ResourceId = @ResourceId ");
                sql.Append("                     UNION  ");
                // Billing-office workgroup route: it matches when one of @ResourceId's
                // non-historical workgroups is listed in BoComanagewkgrp for the engagement's
                // billing office.
                sql.Append("                     SELECT p.projectid ");
                sql.Append("                     FROM   BoComanagewkgrp bow WITH (NOLOCK) ");
                sql.Append("                            INNER JOIN WorkgroupMember wm WITH (NOLOCK) ");
                sql.Append("                              ON wm.WorkgroupId = bow.WorkgroupId ");
                sql.Append("                                 AND wm.Historical = 0x0 ");
                sql.Append("                     WHERE  bow.BillingofficeId = en.BillingofficeId ");
                sql.Append("                            AND wm.ResourceId = @ResourceId ");
                sql.Append("                     UNION  ");
                // Task assignment route: the comma join with ta.taskid = t.taskid pairs each
                // assignment with its task. Both the task and the assignment must be neither
                // deleted nor locked, so a locked task gives no access through this branch.
                sql.Append("                     SELECT ta.projectid ");
                sql.Append("                     FROM   taskassignment ta WITH (NOLOCK), ");
                sql.Append("                            tasks t WITH (NOLOCK) ");
                sql.Append("                     WHERE  ta.ProjectId = P.ProjectId ");
                sql.Append("                            AND ta.resourceid = @ResourceId ");
                sql.Append("                            AND ta.taskid = t.taskid ");
                sql.Append("                            AND t.deleted = 0x0 ");
                sql.Append("                            AND t.locked = 0x0 ");
                sql.Append("                            AND ta.Deleted = 0x0 ");
                sql.Append("                            AND ta.locked = 0x0) ");
                // A row matches when either the name or the alternate name fits the pattern. The
                // IS NOT NULL guards leave out null columns, so a project with only an alternate
                // name can still match through that column.
                sql.Append("         AND ((p.Name IS NOT NULL  ");
                sql.Append("               AND p.Name LIKE @SearchString ESCAPE '|') ");
                sql.Append("               OR (p.AlternateName IS NOT NULL  ");
                sql.Append("                   AND p.AlternateName LIKE @SearchString ESCAPE '|')) ");
                // The engagement must not be deleted and must pass the help-desk check: either
                // AllowHDOverride is 1, or it is 0, the engagement has a HelpdeskId, and
                // dbo.F_isreqavail returns a value above zero for the resource and that help desk.
                sql.Append("       AND en.deleted = 0 ");
                sql.Append("       AND (en.AllowHDOverride = 1 ");
                sql.Append("             OR (en.AllowHDOverride = 0 ");
                sql.Append("                 AND en.HelpdeskId IS NOT NULL ");
                sql.Append("                 AND dbo.F_isreqavail(@ResourceId,NULL,en.HelpDeskId,NULL,1) > 0)) ");
                // The engagement must also have at least one non-deleted EngRequestBillingRule row
                // with AvailToEnterprise = 1.
                sql.Append("       AND en.EngagementId IN (SELECT DISTINCT EngagementId FROM EngRequestBillingRule WITH (NOLOCK) WHERE Deleted = 0 AND AvailToEnterprise = 1) ");
                // Sorting is on the raw p.name rather than the composed display name. Since the
                // composed value always starts with p.Name, the visible order follows the leading
                // name.
                sql.Append("ORDER BY p.name");
            }
            else
            {
                // Non-VPJ query: identical filters and display name, but the EXISTS has only the
                // manage member, co-manage member, ProjectAvailableTo and task assignment routes,
                // with no billing-office branches.
                sql.Append("SELECT   TOP ( @MaxRecords ");
                sql.Append("                 + 1 ) p.ProjectId, ");
                sql.Append("                       CASE  ");
                sql.Append("                         WHEN Len(Ltrim(Isnull(p.AlternateName,''))) > 0 ");
                sql.Append("                              AND @NameSep <> '' THEN p.Name ");
                sql.Append("                                                        + @NameSep ");
                sql.Append("                                                        + Ltrim(p.AlternateName) ");
                sql.Append("                         ELSE p.Name ");
                sql.Append("                       END Name ");
                sql.Append("FROM     project p WITH (NOLOCK) inner join Engagement en WITH (NOLOCK) on p.EngagementId = en.EngagementId ");
                sql.Append("WHERE    p.ProjectStatus = 'A' ");
                sql.Append("         AND p.Deleted = 0x0 ");
                sql.Append("         AND EXISTS (SELECT mm.projectid ");
                sql.Append("                     FROM   managemember mm WITH (NOLOCK) ");
                sql.Append("                     WHERE  mm.ProjectId = P.ProjectId ");
                sql.Append("                            AND mm.resourceid = @ResourceId ");
                sql.Append("                     UNION  ");
                sql.Append("                     SELECT cmm.projectid ");
                sql.Append("                     FROM   comanagemember cmm WITH (NOLOCK) ");
                sql.Append("                     WHERE  cmm.ProjectId = P.ProjectId ");
                sql.Append("                            AND cmm.resourceid = @ResourceId ");
                sql.Append("                     UNION  ");
                sql.Append("                     SELECT pat.projectid ");
                sql.Append("                     FROM   ProjectAvailableTo pat WITH (NOLOCK) ");
                sql.Append("                     WHERE  pat.ProjectId = P.ProjectId ");
                sql.Append("                            AND pat.resourceid = @ResourceId ");
                sql.Append("                     UNION  ");
                // The task assignment route here keeps the same deleted and locked checks as in
                // the VPJ text.
                sql.Append("                     SELECT ta.projectid ");
                sql.Append("                     FROM   taskassignment ta WITH (NOLOCK), ");
                sql.Append("                            tasks t WITH (NOLOCK) ");
                sql.Append("                     WHERE  ta.ProjectId = P.ProjectId ");
                sql.Append("                            AND ta.resourceid = @ResourceId ");
                sql.Append("                            AND ta.taskid = t.taskid ");
                sql.Append("                            AND t.deleted = 0x0 ");
                sql.Append("                            AND t.locked = 0x0 ");
                sql.Append("                            AND ta.Deleted = 0x0 ");
                sql.Append("                            AND ta.locked = 0x0) ");
                sql.Append("         AND ((p.Name IS NOT NULL  ");
                sql.Append("               AND p.Name LIKE @SearchString ESCAPE '|') ");
                sql.Append("               OR (p.AlternateName IS NOT NULL  ");
                sql.Append("                   AND p.AlternateName LIKE @SearchString ESCAPE '|')) ");
                sql.Append("       AND en.deleted = 0 ");
                sql.Append("       AND (en.AllowHDOverride = 1 ");
                sql.Append("             OR (en.AllowHDOverride = 0 ");
                sql.Append("                 AND en.HelpdeskId IS NOT NULL ");
                sql.Append("                 AND dbo.F_isreqavail(@ResourceId,NULL,en.HelpDeskId,NULL,1) > 0)) ");
                sql.Append("       AND en.EngagementId IN (SELECT DISTINCT EngagementId FROM EngRequestBillingRule WITH (NOLOCK) WHERE Deleted = 0 AND AvailToEnterprise = 1) ");
                sql.Append("ORDER BY p.name");
            }

            // The SQL text is fixed apart from the branch choice, and every variable value goes in
            // as a typed parameter rather than being spliced into the text.
            using (var cm = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                //Add the parameters
                db.AddInParameter(cm, "@ResourceId", DbType.Guid, criteria.ResourceId);
                // The search string is bound as is; any escaping with '|' must already be in the
                // value.
                db.AddInParameter(cm, "@SearchString", DbType.String, criteria.SearchString);
                // @MaxRecords is bound as Int32 and the query adds 1 to it, so the caller passes
                // the visible page size and not the cap plus one.
                db.AddInParameter(cm, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
                // The separator is read from the server settings and not from the criteria, so
                // every caller on the same server gets the same display format.
                db.AddInParameter(cm, "@NameSep", DbType.String, settings.AlternateNameSeparator);
                // Rows are read by column name, so the SELECT aliases ProjectId and Name must stay
                // as written.
                using (var sdr = new CPSafeDataReader(db.ExecuteReader(cm)))
                {
                    while (sdr.Read())
                    {
                        // Pairs are added in the order the query returns them, which keeps the
                        // ORDER BY p.name sort in the list.
                        Add(new NameValuePair(sdr.GetGuid("ProjectId"), sdr.GetString("Name")));
                    }
                }

                // The command's connection is disposed explicitly once the reader has been
                // disposed, because disposing the command alone is not relied on to release it.
                cm.Connection.Dispose();
            }

            // The list is locked again and events restored only after every row is added, so
            // consumers see one finished read-only list.
            IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Gets the NVL of Project by Customer and Input Letter
        /// </summary>
        /// <param name="criteria">the criteria to fetch by</param>
        protected void DataPortal_Fetch(CriteriaGetProjectsByCustomerAndInputLetter criteria)
        {
            // The same global settings entry is needed here; without it, the separator read below
            // fails.
            var settings = (ServerSettingsInfo)(ApplicationContext.GlobalContext["ServerSettingsInfo"]);

            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();

            var sql = new StringBuilder();
            // As in the input-letter fetch, the VPJ flag only decides whether the two
            // billing-office access branches are part of the EXISTS.
            if (criteria.HasVPJFeature)
            {
                sql.Append("SELECT   TOP ( @MaxRecords ");
                sql.Append("                 + 1 ) p.ProjectId, ");
                sql.Append("                       CASE  ");
                sql.Append("                         WHEN Len(Ltrim(Isnull(p.AlternateName,''))) > 0 ");
                sql.Append("                              AND @NameSep <> '' THEN p.Name ");
                sql.Append("                                                        + @NameSep ");
                sql.Append("                                                        + Ltrim(p.AlternateName) ");
                sql.Append("                         ELSE p.Name ");
                sql.Append("                       END Name ");
                sql.Append("FROM     project p WITH (NOLOCK) inner join Engagement en WITH (NOLOCK) on p.EngagementId = en.EngagementId ");
                sql.Append("WHERE    p.ProjectStatus = 'A' ");
                sql.Append("         AND p.Deleted = 0x0 ");
                // The customer filter sits on the project row itself, before the access checks
                // run.
                sql.Append("         AND p.CustomerId = @CustomerId ");
                sql.Append("         AND EXISTS (SELECT mm.projectid ");
                sql.Append("                     FROM   managemember mm WITH (NOLOCK) ");
                sql.Append("                     WHERE  mm.ProjectId = P.ProjectId ");
                sql.Append("                            AND mm.resourceid = @ResourceId ");
                sql.Append("                     UNION  ");
                sql.Append("                     SELECT cmm.projectid ");
                sql.Append("                     FROM   comanagemember cmm WITH (NOLOCK) ");
                sql.Append("                     WHERE  cmm.ProjectId = P.ProjectId ");
                sql.Append("                            AND cmm.resourceid = @ResourceId ");
                sql.Append("                     UNION  ");
                sql.Append("                     SELECT pat.projectid ");
                sql.Append("                     FROM   ProjectAvailableTo pat WITH (NOLOCK) ");
                sql.Append("                     WHERE  pat.ProjectId = P.ProjectId ");
                sql.Append("                            AND pat.resourceid = @ResourceId ");
                sql.Append("                     UNION  ");
                // Billing-office co-manager route, the same as in the input-letter VPJ query.
                sql.Append("                     SELECT p.projectid ");
                sql.Append("                     FROM   BoComanageres bo WITH (NOLOCK) ");
                sql.Append("                            INNER JOIN WorkgroupMember wm WITH (NOLOCK) ");
                sql.Append("                              ON wm.Resourceid = bo.Resourceid ");
                sql.Append("                                 AND wm.Historical = 0x0 ");
                sql.Append("                     WHERE  bo.BillingofficeId = en.BillingofficeId ");
                sql.Append("                            AND wm.ResourceId = @ResourceId ");
                sql.Append("                     UNION  ");
                // Billing-office workgroup route, the same as in the input-letter VPJ query.
                sql.Append("                     SELECT p.projectid ");
                sql.Append("                     FROM   BoComanagewkgrp bow WITH (NOLOCK) ");
                sql.Append("                            INNER JOIN WorkgroupMember wm WITH (NOLOCK) ");
                sql.Append("                              ON wm.WorkgroupId = bow.WorkgroupId ");
                sql.Append("                                 AND wm.Historical = 0x0 ");
                sql.Append("                     WHERE  bow.BillingofficeId = en.BillingofficeId ");
                sql.Append("                            AND wm.ResourceId = @ResourceId ");
                sql.Append("                     UNION  ");
                sql.Append("                     SELECT ta.projectid ");
                sql.Append("                     FROM   taskassignment ta WITH (NOLOCK), ");
                sql.Append("                            tasks t WITH (NOLOCK) ");
                sql.Append("                     WHERE  ta.ProjectId = P.ProjectId ");
                sql.Append("                            AND ta.resourceid = @ResourceId ");
                sql.Append("                            AND ta.taskid = t.taskid ");
                sql.Append("                            AND t.deleted = 0x0 ");
                sql.Append("                            AND t.locked = 0x0 ");
                sql.Append("                            AND ta.Deleted = 0x0 ");
                sql.Append("                            AND ta.locked = 0x0) ");
                sql.Append("         AND ((p.Name IS NOT NULL  ");
                sql.Append("               AND p.Name LIKE @SearchString ESCAPE '|') ");
                sql.Append("               OR (p.AlternateName IS NOT NULL  ");
                sql.Append("                   AND p.AlternateName LIKE @SearchString ESCAPE '|')) ");
                sql.Append("       AND en.deleted = 0 ");
                sql.Append("       AND (en.AllowHDOverride = 1 ");
                sql.Append("             OR (en.AllowHDOverride = 0 ");
                sql.Append("                 AND en.HelpdeskId IS NOT NULL ");
                sql.Append("                 AND dbo.F_isreqavail(@ResourceId,NULL,en.HelpDeskId,NULL,1) > 0)) ");
                sql.Append("       AND en.EngagementId IN (SELECT DISTINCT EngagementId FROM EngRequestBillingRule WITH (NOLOCK) WHERE Deleted = 0 AND AvailToEnterprise = 1) ");
                sql.Append("ORDER BY p.name");
            }
            else
            {
                // Non-VPJ query for a customer: the same text as the VPJ one minus the two
                // billing-office branches.
                sql.Append("SELECT   TOP ( @MaxRecords ");
                sql.Append("                 + 1 ) p.ProjectId, ");
                sql.Append("                       CASE  ");
                sql.Append("                         WHEN Len(Ltrim(Isnull(p.AlternateName,''))) > 0 ");
                sql.Append("                              AND @NameSep <> '' THEN p.Name ");
                sql.Append("                                                        + @NameSep ");
                sql.Append("                                                        + Ltrim(p.AlternateName) ");
                sql.Append("                         ELSE p.Name ");
                sql.Append("                       END Name ");
                sql.Append("FROM     project p WITH (NOLOCK) inner join Engagement en WITH (NOLOCK) on p.EngagementId = en.EngagementId ");
                sql.Append("WHERE    p.ProjectStatus = 'A' ");
                sql.Append("         AND p.Deleted = 0x0 ");
                // The customer filter is repeated in this branch as well, so both texts limit by
                // @CustomerId.
                sql.Append("         AND p.CustomerId = @CustomerId ");
                sql.Append("         AND EXISTS (SELECT mm.projectid ");
                sql.Append("                     FROM   managemember mm WITH (NOLOCK) ");
                sql.Append("                     WHERE  mm.ProjectId = P.ProjectId ");
                sql.Append("                            AND mm.resourceid = @ResourceId ");
                sql.Append("                     UNION  ");
                sql.Append("                     SELECT cmm.projectid ");
                sql.Append("                     FROM   comanagemember cmm WITH (NOLOCK) ");
                sql.Append("                     WHERE  cmm.ProjectId = P.ProjectId ");
                sql.Append("                            AND cmm.resourceid = @ResourceId ");
                sql.Append("                     UNION  ");
                sql.Append("                     SELECT pat.projectid ");
                sql.Append("                     FROM   ProjectAvailableTo pat WITH (NOLOCK) ");
                sql.Append("                     WHERE  pat.ProjectId = P.ProjectId ");
                sql.Append("                            AND pat.resourceid = @ResourceId ");
                sql.Append("                     UNION  ");
                sql.Append("                     SELECT ta.projectid ");
                sql.Append("                     FROM   taskassignment ta WITH (NOLOCK), ");
                sql.Append("                            tasks t WITH (NOLOCK) ");
                sql.Append("                     WHERE  ta.ProjectId = P.ProjectId ");
                sql.Append("                            AND ta.resourceid = @ResourceId ");
                sql.Append("                            AND ta.taskid = t.taskid ");
                sql.Append("                            AND t.deleted = 0x0 ");
                sql.Append("                            AND t.locked = 0x0 ");
                sql.Append("                            AND ta.Deleted = 0x0 ");
                sql.Append("                            AND ta.locked = 0x0) ");
                sql.Append("         AND ((p.Name IS NOT NULL  ");
                sql.Append("               AND p.Name LIKE @SearchString ESCAPE '|') ");
                sql.Append("               OR (p.AlternateName IS NOT NULL  ");
                sql.Append("                   AND p.AlternateName LIKE @SearchString ESCAPE '|')) ");
                sql.Append("       AND en.deleted = 0 ");
                sql.Append("       AND (en.AllowHDOverride = 1 ");
                sql.Append("             OR (en.AllowHDOverride = 0 ");
                sql.Append("                 AND en.HelpdeskId IS NOT NULL ");
                sql.Append("                 AND dbo.F_isreqavail(@ResourceId,NULL,en.HelpDeskId,NULL,1) > 0)) ");
                sql.Append("       AND en.EngagementId IN (SELECT DISTINCT EngagementId FROM EngRequestBillingRule WITH (NOLOCK) WHERE Deleted = 0 AND AvailToEnterprise = 1) ");
                sql.Append("ORDER BY p.name");
            }

            // The text is parameterized, so customer and resource ids never appear in the SQL
            // string.
            using (var cm = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                //Add the parameters
                db.AddInParameter(cm, "@ResourceId", DbType.Guid, criteria.ResourceId);
                // @CustomerId is bound only here; the other fetches do not declare it.
                db.AddInParameter(cm, "@CustomerId", DbType.Guid, criteria.CustomerId);
                db.AddInParameter(cm, "@SearchString", DbType.String, criteria.SearchString);
                db.AddInParameter(cm, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
                db.AddInParameter(cm, "@NameSep", DbType.String, settings.AlternateNameSeparator);
                // Columns are read by the aliases ProjectId and Name, the same as in the
                // input-letter fetch.
                using (var sdr = new CPSafeDataReader(db.ExecuteReader(cm)))
                {
                    while (sdr.Read())
                    {
                        Add(new NameValuePair(sdr.GetGuid("ProjectId"), sdr.GetString("Name")));
                    }
                }

                // The command's connection is disposed after the reader, as in the other fetches.
                cm.Connection.Dispose();
            }

            // The list is locked and events restored once all rows are in.
            IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Gest the NVL of PROJECT for Expense
        /// </summary>
        /// <param name="criteria">the criteria to use</param>
        protected void DataPortal_Fetch(CriteriaGetExpenseProject criteria)
        {
            var settings = (ServerSettingsInfo)(ApplicationContext.GlobalContext["ServerSettingsInfo"]);

            // Events off and the list unlocked so Add can run without per-row notices.
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            var db = CPUtilities.CreateDatabase();

            var sql = new StringBuilder();
            // DISTINCT keeps each project once, even if the joins return it more than once. The
            // display value falls back from Name to AlternateName when Name is null, with no
            // separator joining; for example Name null and AlternateName "Beta" give "Beta".
            sql.Append("SELECT DISTINCT Proj.ProjectId, isnull(Proj.Name, Proj.AlternateName) ProjectName ");
            sql.Append("FROM 	Project Proj  WITH (NOLOCK)  ");
            // Only projects of non-deleted engagements are kept; this query has no project status
            // or project deleted filter.
            sql.Append("    INNER JOIN Engagement Enga  WITH (NOLOCK)  ON Enga.EngagementId = Proj.EngagementId AND Enga.Deleted = 0 ");
            // The table-valued function dbo.FT_GetExpenseableProjects, called with the resource
            // id, limits the result to the project ids it returns for that resource.
            sql.Append("    INNER JOIN dbo.FT_GetExpenseableProjects(@ResourceId)  exProj  on  Proj.ProjectId = exProj.ProjectId ");
	        // The engagement filter is on Enga.EngagementId, which the join has tied to
	        // Proj.EngagementId.
	        sql.Append("WHERE Enga.EngagementId=@EngagementId");
            using (var cm = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                //Add the parameters
                db.AddInParameter(cm, "@ResourceId", DbType.Guid, criteria.ResourceId);
                // Only two parameters are bound, matching the two placeholders in this text; there
                // is no search string or row cap.
                db.AddInParameter(cm, "@EngagementId", DbType.Guid, criteria.EngagementId);

                using (var sdr = new CPSafeDataReader(db.ExecuteReader(cm)))
                {
                    while (sdr.Read())
                    {
                        // This fetch reads the column ProjectName, unlike the others, which read
                        // Name.
                        Add(new NameValuePair(sdr.GetGuid("ProjectId"), sdr.GetString("ProjectName")));
                    }
                }

                // The command's connection is disposed after the reader has finished.
                cm.Connection.Dispose();
            }

            // The list is locked again only after the loop ends.
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;

        }

        /// <summary>
        /// Gets the Project NVL by Engagement
        /// </summary>
        /// <param name="criteria">the criteria to use</param>
        protected void DataPortal_Fetch(CriteriaGetEngagementProject criteria)
        {
            // The separator from these settings is used in the display-name CASE below.
            var settings = (ServerSettingsInfo)(ApplicationContext.GlobalContext["ServerSettingsInfo"]);

            // The list is unlocked and events silenced before rows are added.
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            var db = CPUtilities.CreateDatabase();

            var sql = new StringBuilder();
            // Returns every project of the engagement that is not deleted. There is no resource
            // access check, status filter, search pattern or row cap.
            sql.Append("SELECT ProjectId, ");
            sql.Append("       CASE  ");
            // The same rule for joining name and alternate name as in the other fetches: both the
            // trimmed alternate name and the separator must be non-empty.
            sql.Append("         WHEN Len(Ltrim(Isnull(AlternateName,''))) > 0 ");
            sql.Append("              AND @NameSep <> '' THEN Name ");
            sql.Append("                                        + @NameSep ");
            sql.Append("                                        + Ltrim(AlternateName) ");
            sql.Append("         ELSE Name ");
            sql.Append("       END Name ");
            sql.Append("FROM   project WITH (NOLOCK) ");
            // Cast(0 AS BIT) is the same test as the 0x0 used elsewhere, written another way.
            sql.Append("WHERE  deleted = Cast(0 AS BIT) ");
            // Rows are sorted by Name, and the query uses Name both for the source column and for
            // the display alias.
            sql.Append("       AND EngagementId = @EngagementId ORDER BY Name");
            using (var cm = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                //Add the parameters
                db.AddInParameter(cm, "@EngagementId", DbType.Guid, criteria.EngagementId);
                // @NameSep is the only setting read here; the engagement id is the only filter
                // value.
                db.AddInParameter(cm, "@NameSep", DbType.String, settings.AlternateNameSeparator);

                using (var sdr = new CPSafeDataReader(db.ExecuteReader(cm)))
                {
                    while (sdr.Read())
                    {
                        // Each row becomes one pair of project id and composed display name.
                        Add(new NameValuePair(sdr.GetGuid("ProjectId"), sdr.GetString("Name")));
                    }
                }

                // The command's connection is disposed after reading, as in the other fetches.
                cm.Connection.Dispose();
            }

            // The list is locked and events restored once the reader is done.
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Gest the NVL of PROJECT by Engagement
        /// </summary>
        /// <param name="criteria">the criteria to use</param>
        protected void DataPortal_Fetch(CriteriaGetProjectsByEngagement criteria)
        {
            // Same settings entry requirement as the other fetches.
            var settings = (ServerSettingsInfo)(ApplicationContext.GlobalContext["ServerSettingsInfo"]);

            // The list is unlocked for loading and events are silenced.
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();
            var sql = new StringBuilder();
            // The VPJ flag again only adds the two billing-office access branches; the engagement
            // filter is in both texts.
            if (criteria.HasVPJFeature)
            {
                // TOP (@MaxRecords + 1) caps the rows at one past the requested count, as in the
                // input-letter fetch.
                sql.Append("SELECT   TOP ( @MaxRecords ");
                sql.Append("                 + 1 ) p.ProjectId, ");
                sql.Append("                       CASE  ");
                sql.Append("                         WHEN Len(Ltrim(Isnull(p.AlternateName,''))) > 0 ");
                sql.Append("                              AND @NameSep <> '' THEN p.Name ");
                sql.Append("                                                        + @NameSep ");
                sql.Append("                                                        + Ltrim(p.AlternateName) ");
                sql.Append("                         ELSE p.Name ");
                sql.Append("                       END Name ");
                sql.Append("FROM     project p WITH (NOLOCK) inner join Engagement en WITH (NOLOCK) on p.EngagementId = en.EngagementId ");
                // The engagement filter comes first; the status 'A' and not-deleted checks follow
                // as in the other enterprise queries.
                sql.Append("WHERE    p.engagementid = @EngagementId ");
                sql.Append("    AND p.ProjectStatus = 'A' ");
                sql.Append("         AND p.Deleted = 0x0 ");
                sql.Append("         AND EXISTS (SELECT mm.projectid ");
                sql.Append("                     FROM   managemember mm WITH (NOLOCK) ");
                sql.Append("                     WHERE  mm.ProjectId = P.ProjectId ");
                sql.Append("                            AND mm.resourceid = @ResourceId ");
                sql.Append("                     UNION  ");
                sql.Append("                     SELECT cmm.projectid ");
                sql.Append("                     FROM   comanagemember cmm WITH (NOLOCK) ");
                sql.Append("                     WHERE  cmm.ProjectId = P.ProjectId ");
                sql.Append("                            AND cmm.resourceid = @ResourceId ");
                sql.Append("                     UNION  ");
                sql.Append("                     SELECT pat.projectid ");
                sql.Append("                     FROM   ProjectAvailableTo pat WITH (NOLOCK) ");
                sql.Append("                     WHERE  pat.ProjectId = P.ProjectId ");
                sql.Append("                            AND pat.resourceid = @ResourceId ");
                sql.Append("                     UNION  ");
                // Billing-office co-manager route, tied to the project only through the
                // engagement's billing office.
                sql.Append("                     SELECT p.projectid ");
                sql.Append("                     FROM   BoComanageres bo WITH (NOLOCK) ");
                sql.Append("                            INNER JOIN WorkgroupMember wm WITH (NOLOCK) ");
                sql.Append("                              ON wm.Resourceid = bo.Resourceid ");
                sql.Append("                                 AND wm.Historical = 0x0 ");
                sql.Append("                     WHERE  bo.BillingofficeId = en.BillingofficeId ");
                sql.Append("                            AND wm.ResourceId = @ResourceId ");
                sql.Append("                     UNION  ");
                // Billing-office workgroup route, also tied through the engagement's billing
                // office.
                sql.Append("                     SELECT p.projectid ");
                sql.Append("                     FROM   BoComanagewkgrp bow WITH (NOLOCK) ");
                sql.Append("                            INNER JOIN WorkgroupMember wm WITH (NOLOCK) ");
                sql.Append("                              ON wm.WorkgroupId = bow.WorkgroupId ");
                sql.Append("                                 AND wm.Historical = 0x0 ");
                sql.Append("                     WHERE  bow.BillingofficeId = en.BillingofficeId ");
                sql.Append("                            AND wm.ResourceId = @ResourceId ");
                sql.Append("                     UNION  ");
                sql.Append("                     SELECT ta.projectid ");
                sql.Append("                     FROM   taskassignment ta WITH (NOLOCK), ");
                sql.Append("                            tasks t WITH (NOLOCK) ");
                sql.Append("                     WHERE  ta.ProjectId = P.ProjectId ");
                sql.Append("                            AND ta.resourceid = @ResourceId ");
                sql.Append("                            AND ta.taskid = t.taskid ");
                sql.Append("                            AND t.deleted = 0x0 ");
                sql.Append("                            AND t.locked = 0x0 ");
                sql.Append("                            AND ta.Deleted = 0x0 ");
                sql.Append("                            AND ta.locked = 0x0) ");
                sql.Append("         AND ((p.Name IS NOT NULL  ");
                sql.Append("               AND p.Name LIKE @SearchString ESCAPE '|') ");
                sql.Append("               OR (p.AlternateName IS NOT NULL  ");
                sql.Append("                   AND p.AlternateName LIKE @SearchString ESCAPE '|')) ");
                sql.Append("       AND en.deleted = 0 ");
                // The help-desk rule: either AllowHDOverride is 1, or the engagement has a help
                // desk for which dbo.F_isreqavail returns above zero for this resource.
                sql.Append("       AND (en.AllowHDOverride = 1 ");
                sql.Append("             OR (en.AllowHDOverride = 0 ");
                sql.Append("                 AND en.HelpdeskId IS NOT NULL ");
                sql.Append("                 AND dbo.F_isreqavail(@ResourceId,NULL,en.HelpDeskId,NULL,1) > 0)) ");
                // The engagement must have a live EngRequestBillingRule with AvailToEnterprise =
                // 1, so an engagement without such a rule yields an empty list even when
                // @EngagementId is valid.
                sql.Append("       AND en.EngagementId IN (SELECT DISTINCT EngagementId FROM EngRequestBillingRule WITH (NOLOCK) WHERE Deleted = 0 AND AvailToEnterprise = 1) ");
                sql.Append("ORDER BY p.name");
            }
            else
            {
                // Non-VPJ engagement query, without the billing-office branches.
                sql.Append("SELECT   TOP ( @MaxRecords ");
                sql.Append("                 + 1 ) p.ProjectId, ");
                sql.Append("                       CASE  ");
                sql.Append("                         WHEN Len(Ltrim(Isnull(p.AlternateName,''))) > 0 ");
                sql.Append("                              AND @NameSep <> '' THEN p.Name ");
                sql.Append("                                                        + @NameSep ");
                sql.Append("                                                        + Ltrim(p.AlternateName) ");
                sql.Append("                         ELSE p.Name ");
                sql.Append("                       END Name ");
                sql.Append("FROM     project p WITH (NOLOCK) inner join Engagement en WITH (NOLOCK) on p.EngagementId = en.EngagementId ");
                sql.Append("WHERE    p.engagementid = @EngagementId ");
                sql.Append("         AND p.ProjectStatus = 'A' ");
                sql.Append("         AND p.Deleted = 0x0 ");
                sql.Append("         AND EXISTS (SELECT mm.projectid ");
                sql.Append("                     FROM   managemember mm WITH (NOLOCK) ");
                sql.Append("                     WHERE  mm.ProjectId = P.ProjectId ");
                sql.Append("                            AND mm.resourceid = @ResourceId ");
                sql.Append("                     UNION  ");
                sql.Append("                     SELECT cmm.projectid ");
                sql.Append("                     FROM   comanagemember cmm WITH (NOLOCK) ");
                sql.Append("                     WHERE  cmm.ProjectId = P.ProjectId ");
                sql.Append("                            AND cmm.resourceid = @ResourceId ");
                sql.Append("                     UNION  ");
                sql.Append("                     SELECT pat.projectid ");
                sql.Append("                     FROM   ProjectAvailableTo pat WITH (NOLOCK) ");
                sql.Append("                     WHERE  pat.ProjectId = P.ProjectId ");
                sql.Append("                            AND pat.resourceid = @ResourceId ");
                sql.Append("                     UNION  ");
                sql.Append("                     SELECT ta.projectid ");
                sql.Append("                     FROM   taskassignment ta WITH (NOLOCK), ");
                sql.Append("                            tasks t WITH (NOLOCK) ");
                sql.Append("                     WHERE  ta.ProjectId = P.ProjectId ");
                sql.Append("                            AND ta.resourceid = @ResourceId ");
                sql.Append("                            AND ta.taskid = t.taskid ");
                sql.Append("                            AND t.deleted = 0x0 ");
                sql.Append("                            AND t.locked = 0x0 ");
                sql.Append("                            AND ta.Deleted = 0x0 ");
                sql.Append("                            AND ta.locked = 0x0) ");
                sql.Append("         AND ((p.Name IS NOT NULL  ");
                sql.Append("               AND p.Name LIKE @SearchString ESCAPE '|') ");
                sql.Append("               OR (p.AlternateName IS NOT NULL  ");
                sql.Append("                   AND p.AlternateName LIKE @SearchString ESCAPE '|')) ");
                sql.Append("       AND en.deleted = 0 ");
                sql.Append("       AND (en.AllowHDOverride = 1 ");
                sql.Append("             OR (en.AllowHDOverride = 0 ");
                sql.Append("                 AND en.HelpdeskId IS NOT NULL ");
                sql.Append("                 AND dbo.F_isreqavail(@ResourceId,NULL,en.HelpDeskId,NULL,1) > 0)) ");
                sql.Append("       AND en.EngagementId IN (SELECT DISTINCT EngagementId FROM EngRequestBillingRule WITH (NOLOCK) WHERE Deleted = 0 AND AvailToEnterprise = 1) ");
                sql.Append("ORDER BY p.name");
            }

            // The same parameter set as the input-letter fetch plus @EngagementId.
            using (var cm = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                //Add the parameters
                db.AddInParameter(cm, "@EngagementId", DbType.Guid, criteria.EngagementId);
                db.AddInParameter(cm, "@ResourceId", DbType.Guid, criteria.ResourceId);
                db.AddInParameter(cm, "@SearchString", DbType.String, criteria.SearchString);
                db.AddInParameter(cm, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
                // The separator setting formats the display names as in the other fetches.
                db.AddInParameter(cm, "@NameSep", DbType.String, settings.AlternateNameSeparator);
                using (var sdr = new CPSafeDataReader(db.ExecuteReader(cm)))
                {
                    while (sdr.Read())
                    {
                        // Pairs keep the p.name sort from the query.
                        Add(new NameValuePair(sdr.GetGuid("ProjectId"), sdr.GetString("Name")));
                    }
                }

                // The command's connection is disposed after the reader.
                cm.Connection.Dispose();
            }

            // The list is locked and events restored after loading.
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Gets the Budget Project NVL using the criteria
        /// </summary>
        /// <param name="criteria">the criteria to use</param>
        protected void DataPortal_Fetch(CriteriaGetBudgetProject criteria)
        {
            // The settings must be present for the separator read further down.
            var settings = (ServerSettingsInfo)(ApplicationContext.GlobalContext["ServerSettingsInfo"]);

            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();

            var sql = new StringBuilder();
            // The same row cap of MaxRecords + 1 and the same display-name rule as the enterprise
            // queries.
            sql.Append("SELECT   TOP ( @MaxRecords ");
            sql.Append("                 + 1 ) p.ProjectId, ");
            sql.Append("                       CASE  ");
            sql.Append("                         WHEN Len(Ltrim(Isnull(p.AlternateName,''))) > 0 ");
            sql.Append("                              AND @NameSep <> '' THEN p.Name ");
            sql.Append("                                                        + @NameSep ");
            sql.Append("                                                        + Ltrim(p.AlternateName) ");
            sql.Append("                         ELSE p.Name ");
            sql.Append("                       END Name ");
            // There is no join to Engagement here; the billing-office branches join Engagement
            // inside their own subqueries.
            sql.Append("FROM     project p WITH (NOLOCK) ");
            sql.Append("WHERE    p.engagementid = @EngagementId ");
            // With an empty SourceProjectId, projects that already have a non-deleted Budget row
            // are left out, so only projects without a live budget are offered. A null
            // SourceProjectId throws here on Length.
            if (criteria.SourceProjectId.Length == 0)
            {
                sql.Append("AND NOT EXISTS(SELECT TOP 1 1 FROM Budget b WITH(NOLOCK) WHERE b.ProjectId=p.ProjectId AND b.Deleted=0x0 ) ");
            }

            // With a SourceProjectId, that project is removed from the list, but projects that
            // already have budgets stay. Only one of these two conditions is ever added, because
            // they test the opposite sides of the same length.
            if (criteria.SourceProjectId.Length > 0)
            {
                sql.Append("     AND p.ProjectId!=@SourceProjectId ");
            }

            // Only the deleted flag is checked; unlike the enterprise queries there is no
            // ProjectStatus filter, so projects of any status can appear.
            sql.Append("         AND p.Deleted = 0x0 ");
            // The access routes are manage member, co-manage member, ProjectAvailableTo and the
            // two billing-office routes; there is no task assignment route in this query.
            sql.Append("         AND EXISTS (SELECT mm.projectid ");
            sql.Append("                     FROM   managemember mm WITH (NOLOCK) ");
            sql.Append("                     WHERE  mm.ProjectId = P.ProjectId ");
            sql.Append("                            AND mm.resourceid = @ResourceId ");
            sql.Append("                     UNION  ");
            sql.Append("                     SELECT cmm.projectid ");
            sql.Append("                     FROM   comanagemember cmm WITH (NOLOCK) ");
            sql.Append("                     WHERE  cmm.ProjectId = P.ProjectId ");
            sql.Append("                            AND cmm.resourceid = @ResourceId ");
            sql.Append("                     UNION  ");
            sql.Append("                     SELECT pat.projectid ");
            sql.Append("                     FROM   ProjectAvailableTo pat WITH (NOLOCK) ");
            sql.Append("                     WHERE  pat.ProjectId = P.ProjectId ");
            sql.Append("                            AND pat.resourceid = @ResourceId ");
            sql.Append("                     UNION  ");
            // Billing-office co-manager route: Engagement is joined inside the subquery and tied
            // to the outer project through p.EngagementId. The @HasVPJFeature=0x1 test makes the
            // branch return nothing when the flag is false.
            sql.Append("                     SELECT p.projectid ");
            sql.Append("                     FROM   Engagement e WITH (NOLOCK) ");
            sql.Append("                            INNER JOIN BoComanageres bo WITH (NOLOCK) ");
            sql.Append("                              ON bo.BillingofficeId = e.BillingofficeId ");
            sql.Append("                                 AND p.EngagementId = e.EngagementId ");
            sql.Append("                            INNER JOIN WorkgroupMember wm WITH (NOLOCK) ");
            sql.Append("                              ON wm.Resourceid = bo.Resourceid ");
            sql.Append("                                 AND wm.Historical = 0x0 ");
            sql.Append("                     WHERE  wm.Resourceid = @ResourceId AND @HasVPJFeature=0x1 ");
            sql.Append("                     UNION  ");
            // Billing-office workgroup route with the same engagement tie and the same
            // @HasVPJFeature gate; with the flag false, only the first three routes can grant
            // access.
            sql.Append("                     SELECT p.projectid ");
            sql.Append("                     FROM   Engagement e WITH (NOLOCK) ");
            sql.Append("                            INNER JOIN BoComanagewkgrp bow WITH (NOLOCK) ");
            sql.Append("                              ON bow.BillingofficeId = e.BillingofficeId ");
            sql.Append("                                 AND p.EngagementId = e.EngagementId ");
            sql.Append("                            INNER JOIN WorkgroupMember wm WITH (NOLOCK) ");
            sql.Append("                              ON wm.WorkgroupId = bow.WorkgroupId ");
            sql.Append("                                 AND wm.Historical = 0x0 ");
            sql.Append("                     WHERE  wm.Resourceid = @ResourceId AND @HasVPJFeature=0x1 ) ");
            // Name or alternate name must match the LIKE pattern with '|' as the escape character.
            sql.Append("         AND ((p.Name IS NOT NULL  ");
            sql.Append("               AND p.Name LIKE @SearchString ESCAPE '|') ");
            sql.Append("               OR (p.AlternateName IS NOT NULL  ");
            sql.Append("                   AND p.AlternateName LIKE @SearchString ESCAPE '|')) ");
            sql.Append("ORDER BY p.name");

            using (var cm = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                //Add the parameters
                db.AddInParameter(cm, "@ResourceId", DbType.Guid, criteria.ResourceId);
                db.AddInParameter(cm, "@EngagementId", DbType.Guid, criteria.EngagementId);
                // @SourceProjectId is bound only when the SQL text refers to it. new Guid throws a
                // FormatException when the text is not a valid Guid, before the query runs.
                if (criteria.SourceProjectId.Length > 0)
                {
                    db.AddInParameter(cm, "@SourceProjectId", DbType.Guid, new Guid(criteria.SourceProjectId));
                }

                db.AddInParameter(cm, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
                db.AddInParameter(cm, "@SearchString", DbType.String, criteria.SearchString);
                // The flag is bound as a Boolean so the SQL can compare it with 0x1 inside the two
                // billing-office branches.
                db.AddInParameter(cm, "@HasVPJFeature", DbType.Boolean, criteria.HasVPJFeature);
                // The separator joins name and alternate name as in the other fetches.
                db.AddInParameter(cm, "@NameSep", DbType.String, settings.AlternateNameSeparator);

                using (var sdr = new CPSafeDataReader(db.ExecuteReader(cm)))
                {
                    while (sdr.Read())
                    {
                        // Each row becomes a pair in query order, sorted by p.name.
                        Add(new NameValuePair(sdr.GetGuid("ProjectId"), sdr.GetString("Name")));
                    }
                }

                // The command's connection is disposed after the reader.
                cm.Connection.Dispose();
            }

            // The list is locked and events restored after loading.
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Gets the NVL of Project for Material
        /// </summary>
        /// <param name="criteria">the criteria to use</param>
        protected void DataPortal_Fetch(CriteriaGetMaterialProject criteria)
        {
            // The settings entry is needed for the separator parameter.
            var settings = (ServerSettingsInfo)(ApplicationContext.GlobalContext["ServerSettingsInfo"]);

            // The list is unlocked and events silenced before rows are added.
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();

            var sql = new StringBuilder();
            // The row cap of MaxRecords + 1 and the display-name rule are the same as in the other
            // searches.
            sql.Append("SELECT   TOP ( @MaxRecords ");
            sql.Append("                 + 1 ) p.ProjectId, ");
            sql.Append("                       CASE  ");
            sql.Append("                         WHEN Len(Ltrim(Isnull(p.AlternateName,''))) > 0 ");
            sql.Append("                              AND @NameSep <> '' THEN p.Name ");
            sql.Append("                                                        + @NameSep ");
            sql.Append("                                                        + Ltrim(p.AlternateName) ");
            sql.Append("                         ELSE p.Name ");
            sql.Append("                       END Name ");
	        sql.Append("FROM  Project P WITH (NOLOCK) ");
	        // p.ProjectStatus != 'C' keeps every status except 'C', so projects in statuses other
	        // than 'A' are included here.
	        sql.Append("WHERE P.EngagementId =  @EngagementId AND P.Deleted = 0x0 AND p.ProjectStatus!='C' ");
	        // Three access routes: manage member, co-manage member and ProjectAvailableTo; there
	        // are no billing-office or task assignment routes.
	        sql.Append("AND EXISTS (SELECT MM.ProjectId ");
	        sql.Append("            FROM   ManageMember MM  WITH (NOLOCK) ");
	        sql.Append("            WHERE  MM.ProjectId = P.ProjectId  ");
	        sql.Append("            AND MM.ResourceId = @ResourceId ");
	        sql.Append("            UNION  ");
	        sql.Append("            SELECT CM.ProjectId ");
	        sql.Append("            FROM   CoManageMember CM WITH (NOLOCK) ");
	        sql.Append("            WHERE  CM.ProjectId = P.ProjectId ");
	        sql.Append("            AND CM.ResourceId  = @ResourceId ");
	        sql.Append("            UNION  ");
	        sql.Append("            SELECT PA.ProjectId ");
	        sql.Append("            FROM   ProjectAvailableTo PA WITH (NOLOCK) ");
	        sql.Append("            WHERE  PA.ProjectId = P.ProjectId ");
	        sql.Append("            AND PA.ResourceId = @ResourceId ");
	        // The dbo.F_FindResourceFeature(@ResourceId,'VPJ')=1 test belongs to the
	        // ProjectAvailableTo branch only, so that route counts only when the function returns
	        // 1. The manage member and co-manage member routes do not depend on it.
	        sql.Append("            AND dbo.F_FindResourceFeature(@ResourceId,'VPJ')=1 ) ");
            // The search pattern is checked against name or alternate name, with '|' as the escape
            // character.
            sql.Append(" AND ((P.Name IS NOT NULL  ");
            sql.Append("               AND P.Name LIKE @SearchString ESCAPE '|') ");
            sql.Append("               OR (P.AlternateName IS NOT NULL  ");
            sql.Append("                   AND P.AlternateName LIKE @SearchString ESCAPE '|')) ");
            sql.Append("ORDER BY P.name");

            using (var cm = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                //Add the parameters
                db.AddInParameter(cm, "@ResourceId", DbType.Guid, criteria.ResourceId);
                // No VPJ flag is bound; the feature check runs inside the SQL through the database
                // function.
                db.AddInParameter(cm, "@EngagementId", DbType.Guid, criteria.EngagementId);
                db.AddInParameter(cm, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
                db.AddInParameter(cm, "@SearchString", DbType.String, criteria.SearchString);
                // The separator is bound as in the other fetches.
                db.AddInParameter(cm, "@NameSep", DbType.String, settings.AlternateNameSeparator);

                using (var sdr = new CPSafeDataReader(db.ExecuteReader(cm)))
                {
                    while (sdr.Read())
                    {
                        // Pairs are added in P.name order.
                        Add(new NameValuePair(sdr.GetGuid("ProjectId"), sdr.GetString("Name")));
                    }
                }

                // The command's connection is disposed after the reader.
                cm.Connection.Dispose();
            }

            // The list is locked and events restored after loading.
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Gets all projects.
        /// </summary>
        protected void DataPortal_Fetch(bool includedInDemand)
        {
            // The settings supply the separator for the display names.
            var settings = (ServerSettingsInfo)(ApplicationContext.GlobalContext["ServerSettingsInfo"]);

            // The list is unlocked and events silenced before loading.
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            Database db = CPUtilities.CreateDatabase();
            // The batch first fills a table variable with status codes, then joins projects to it.
            // When @IncludedInDemand is 0, every distinct code from ProjectStatus goes in. When it
            // is 1, only StatusCode values from ScenarioCommittedStatus with Type 'PRJ' or 'PRT'
            // and HistogramIncluded = 1 go in. Status 'C' is then excluded in either case, even if
            // it is in the set.
            const string sql = @"
DECLARE @ProjectStatus TABLE(Code VARCHAR(3));
IF @IncludedInDemand = 0x0
    BEGIN
        INSERT INTO @ProjectStatus(Code)
               SELECT DISTINCT 
                      CODE
               FROM ProjectStatus WITH(NOLOCK);
END;
    ELSE
    BEGIN
        INSERT INTO @ProjectStatus(Code)
               SELECT DISTINCT 
                      StatusCode
               FROM ScenarioCommittedStatus WITH(NOLOCK)
               WHERE(Type = 'PRJ'
                     OR TYPE = 'PRT')
                    AND HistogramIncluded = 0x1;
END; 
SELECT p.ProjectId,
       CASE
           WHEN LEN(LTRIM(ISNULL(p.AlternateName, ''))) > 0
                AND @NameSep <> ''
           THEN p.Name + @NameSep + LTRIM(p.AlternateName)
           ELSE p.Name
       END Name
FROM Project p WITH(NOLOCK)
     INNER JOIN @ProjectStatus ps ON p.ProjectStatus = ps.Code
WHERE p.Deleted = 0x0
      AND p.ProjectStatus <> 'C'
ORDER BY Name;";

            // The whole batch, including the DECLARE and IF, runs as one command text, so the
            // table variable exists only for this execution.
            using (DbCommand cm = CPUtilities.GetSqlStringCommand(db, sql))
            {
                //Add the parameters
                db.AddInParameter(cm, "@NameSep", DbType.String, settings.AlternateNameSeparator);
                // The bool is bound as a Boolean so the batch can compare it with 0x0.
                db.AddInParameter(cm, "@IncludedInDemand", DbType.Boolean, includedInDemand);
                using (var sdr = new CPSafeDataReader(db.ExecuteReader(cm)))
                {
                    while (sdr.Read())
                    {
                        // Each row becomes a pair of project id and composed display name, in the
                        // batch's Name order.
                        Add(new NameValuePair(sdr.GetGuid("ProjectId"), sdr.GetString("Name")));
                    }
                }

                // The command's connection is disposed after the reader.
                cm.Connection.Dispose();
            }

            // The list is locked and events restored after every row is added.
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        /// <summary>
        /// Load Critera for get ProjectsByInputLetter
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetProjectsByInputLetter : CPCriteriaBase<CriteriaGetProjectsByInputLetter>
        {
            /// <summary>
            /// Each value is held as a CSLA managed property registered on this criteria type, so
            /// it travels with the criteria through the data portal. ReadProperty and LoadProperty
            /// access the value directly, without CSLA authorization or rule checks.
            /// </summary>
            public static readonly PropertyInfo<bool> HasVPJFeatureProperty = RegisterProperty<bool>(c => c.HasVPJFeature);
            internal bool HasVPJFeature
            {
                get { return ReadProperty(HasVPJFeatureProperty); }
                set { LoadProperty(HasVPJFeatureProperty, value); }
            }

            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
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

            /// <summary>
            /// The parameterless constructor lets the data portal create the criteria when it is
            /// transferred and then reload its properties.
            /// </summary>
            internal CriteriaGetProjectsByInputLetter() { }

            /// <summary>
            /// Stores the four values read by DataPortal_Fetch(CriteriaGetProjectsByInputLetter);
            /// MaxRecords is the requested count before the query adds one.
            /// </summary>
            internal CriteriaGetProjectsByInputLetter(bool hasVPJFeature, Guid resourceId, string searchString, int maxRecords)
            {
                HasVPJFeature = hasVPJFeature;
                ResourceId = resourceId;
                SearchString = searchString;
                MaxRecords = maxRecords;
            }
        }

        /// <summary>
        /// Load Critera for ProjectsByCustomerAndInputLetter
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetProjectsByCustomerAndInputLetter : CPCriteriaBase<CriteriaGetProjectsByCustomerAndInputLetter>
        {
            /// <summary>
            /// Same managed-property pattern as the input-letter criteria, with one extra
            /// CustomerId value.
            /// </summary>
            public static readonly PropertyInfo<bool> HasVPJFeatureProperty = RegisterProperty<bool>(c => c.HasVPJFeature);
            internal bool HasVPJFeature
            {
                get { return ReadProperty(HasVPJFeatureProperty); }
                set { LoadProperty(HasVPJFeatureProperty, value); }
            }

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

            /// <summary>
            /// The parameterless constructor is for the data portal to create the criteria before
            /// loading its values.
            /// </summary>
            internal CriteriaGetProjectsByCustomerAndInputLetter() { }

            /// <summary>
            /// Stores the five values the customer fetch reads; the order matches the public
            /// GetProjectsByCustomerAndInputLetter method.
            /// </summary>
            internal CriteriaGetProjectsByCustomerAndInputLetter(bool hasVPJFeature, Guid resourceId, Guid customerId, string searchString, int maxRecords)
            {
                HasVPJFeature = hasVPJFeature;
                ResourceId = resourceId;
                CustomerId = customerId;
                SearchString = searchString;
                MaxRecords = maxRecords;
            }
        }

        /// <summary>
        /// Criteria for the engagement-scoped search: the VPJ flag chooses the query text,
        /// EngagementId narrows the projects, and SearchString and MaxRecords set the pattern and
        /// row cap.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetProjectsByEngagement : CPCriteriaBase<CriteriaGetProjectsByEngagement>
        {
            public static readonly PropertyInfo<bool> HasVPJFeatureProperty = RegisterProperty<bool>(c => c.HasVPJFeature);
            internal bool HasVPJFeature
            {
                get { return ReadProperty(HasVPJFeatureProperty); }
                set { LoadProperty(HasVPJFeatureProperty, value); }
            }

            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            internal Guid EngagementId
            {
                get { return ReadProperty(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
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

            /// <summary>
            /// The parameterless constructor is for the data portal; the other one stores the
            /// values the engagement fetch reads.
            /// </summary>
            internal CriteriaGetProjectsByEngagement() { }
            internal CriteriaGetProjectsByEngagement(bool hasVPJFeature, Guid resourceId, Guid engagementId, string searchString, int maxRecords)
            {
                HasVPJFeature = hasVPJFeature;
                ResourceId = resourceId;
                EngagementId = engagementId;
                SearchString = searchString;
                MaxRecords = maxRecords;
            }
        }

        // Expense: use engagement and resourceid
        [Serializable()]
        protected internal class CriteriaGetExpenseProject : CPCriteriaBase<CriteriaGetExpenseProject>
        {
            /// <summary>
            /// Criteria for the expense lookup; it holds only the engagement and resource ids,
            /// since that query has no search or row cap.
            /// </summary>
            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            internal Guid EngagementId
            {
                get { return ReadProperty(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }

            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            internal CriteriaGetExpenseProject() { }
            /// <summary>
            /// The constructor takes engagementId first, matching GetExpenseProject, and stores
            /// both ids for the fetch.
            /// </summary>
            internal CriteriaGetExpenseProject(Guid engagementId, Guid resourceId)
            {
                EngagementId = engagementId;
                ResourceId = resourceId;
            }
        }

        /// <summary>
        /// Criteria holding just the engagement id for the lookup of all non-deleted projects of an
        /// engagement.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetEngagementProject : CPCriteriaBase<CriteriaGetEngagementProject>
        {
            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            internal Guid EngagementId
            {
                get { return ReadProperty(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }
            internal CriteriaGetEngagementProject() { }
            internal CriteriaGetEngagementProject(Guid engagementId)
            {
                EngagementId = engagementId;
            }
        }

        /// <summary>
        /// Criteria for the budget lookup. Its VPJ flag is sent to SQL as a parameter instead of
        /// choosing a query text.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetBudgetProject : CPCriteriaBase<CriteriaGetBudgetProject>
        {
            internal static PropertyInfo<bool> HasVPJFeatureProperty = RegisterProperty<bool>(c => c.HasVPJFeature);
            internal bool HasVPJFeature
            {
                get { return ReadProperty(HasVPJFeatureProperty); }
                set { LoadProperty(HasVPJFeatureProperty, value); }
            }

            internal static PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            internal static PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            internal Guid EngagementId
            {
                get { return ReadProperty(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }

            /// <summary>
            /// SourceProjectId is kept as text; the fetch tests its Length and parses it into a
            /// Guid only when it is non-empty, so null is not an accepted value.
            /// </summary>
            internal static PropertyInfo<string> SourceProjectIdProperty = RegisterProperty<string>(c => c.SourceProjectId);
            internal string SourceProjectId
            {
                get { return ReadProperty(SourceProjectIdProperty); }
                set { LoadProperty(SourceProjectIdProperty, value); }
            }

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

            internal CriteriaGetBudgetProject() { }
            /// <summary>
            /// Stores all six values the budget fetch reads, in the same order as GetBudgetProject.
            /// </summary>
            internal CriteriaGetBudgetProject(bool hasVPJFeature, Guid resourceId, Guid engagementId, string sourceProjectId, string searchString, int maxRecords)
            {
                HasVPJFeature = hasVPJFeature;
                ResourceId = resourceId;
                EngagementId = engagementId;
                SourceProjectId = sourceProjectId;
                SearchString = searchString;
                MaxRecords = maxRecords;
            }
        }

        /// <summary>
        /// Criteria for the material lookup; there is no VPJ value here because the SQL checks the
        /// resource's feature itself.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetMaterialProject : CPCriteriaBase<CriteriaGetMaterialProject>
        {
            internal static PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);
            internal Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }

            internal static PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            internal Guid EngagementId
            {
                get { return ReadProperty(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }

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
            internal CriteriaGetMaterialProject() { }
            /// <summary>
            /// Stores the resource, engagement, search pattern and visible row count that the
            /// material fetch binds as parameters.
            /// </summary>
            internal CriteriaGetMaterialProject(Guid resourceId, Guid engagementId, string searchString, int maxRecords)
            {
                ResourceId = resourceId;
                EngagementId = engagementId;
                SearchString = searchString;
                MaxRecords = maxRecords;
            }
        }
        #endregion DataPortal Methods

        #endregion Enterprise
    }
}
