/*
 * Turns one dropdown search request, given as string key/value pairs, into a
 * MultiPurposeDropDownListSearchCriteria that tells the caller how to get the matching items.
 * GetSearchCriteria first sets the locale from the request and refreshes three CSLA global-context
 * entries. It then reads the search type, typed text, user id and row limit, and adds one to the
 * limit. A large switch on the search type either builds SQL text or names a stored procedure and
 * collects its parameters, or calls a name-value-list factory and keeps that result with UseCSLA
 * set. Each branch also picks the display column names, and everything is copied into the returned
 * criteria; the SQL built here is not executed in this method.
 */
using Albezo.CommonServices;
using Albezo.CommonServices.DataAccess;
using Albezo.CommonServices.Enumerations;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Shared;
using Albezo.CommonServices.Shared.NameValueLists;
using Csla;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Configuration;
using System.Data;
using System.Linq;
using System.Text;
using System.Web;

namespace Albezo.Controls.Search
{
    public static partial class MultiPurposeDropDownListSearch
    {
        /// <summary>
        /// The dictionary must hold "searchQuery", "criteria", "rid" and "max". A missing key makes
        /// the indexer throw KeyNotFoundException, and most cases read further keys of their own. A
        /// bad or missing search type is reported as ArgumentException. Every other failure, such
        /// as a FormatException from a malformed GUID, reaches the caller unchanged through the
        /// rethrowing catch at the end. The result carries either SQL plus parameters to run, or a
        /// ready result list, never both from one branch.
        /// </summary>
        public static MultiPurposeDropDownListSearchCriteria GetSearchCriteria(Dictionary<string, string> searchParams)
        {
            // Holds the raw typed text. Many queries wrap it in SQL as N'%' + @SearchStr + '%' for
            // a contains match. Many other branches append '%' in C# for a prefix match instead,
            // so "ab" is sent as "ab%".
            string searchFilter = string.Empty;
            // Filled from the "rid" value. Many branches pass it as @ResourceId, to access-check
            // functions, or to name-value-list factories, so most results are scoped to this user.
            Guid rid = Guid.Empty;
            // Left empty by every branch that fills searchResult instead. The 500-character
            // capacity only sizes the first buffer; longer queries, such as the time-sheet unions,
            // make the builder grow.
            StringBuilder sql = new StringBuilder(500);
            // Collects CPDBParameter objects in the order they are added. For text queries each
            // parameter's name must match a placeholder in sql. For stored procedures the names
            // must match the procedure's own parameter names.
            ArrayList parameters = new ArrayList();
            // Starts at 500 and is replaced by the parsed "max" value. It also serves as the
            // fallback when that value is not an integer.
            int pageSize = 500;
            // Stays Text unless a branch puts a stored procedure name in sql and switches this to
            // StoredProcedure; the consumer needs both to run the command correctly.
            CommandType commandType = CommandType.Text;
            // Stays null when no case assigns it. This happens for a search type with no case
            // below, and for a TimeSheetParentEntity request whose "type" value is not S, R, O or
            // P.
            string[] columnNames = null;
            SearchType searchType = SearchType.Undefined;
            // Tells consumers of the criteria which half to use: true means NameValueList already
            // holds the items, false means Sql and DbParams must be executed.
            bool useCSLA = false;
            MultiPurposeDropDownListSearchCriteria searchCriteria = new MultiPurposeDropDownListSearchCriteria();
            // After CP_SetLocale, this object supplies LangId and CompanyProfile. Later branches
            // use them for the @Language, @Lang and @LangId parameters, and for the flag that
            // compares CompanyProfile with "ITD".
            Globalization globalization = new Globalization();
            // HttpContext.Current is only set while ASP.NET handles a request. Calling this method
            // outside a request throws NullReferenceException on this line.
            HttpRequest request = HttpContext.Current.Request;
            // The locale comes from the browser's Accept-Language header. When the header is
            // absent, the server variable is null and CP_SetLocale receives null.
            globalization.CP_SetLocale(request.ServerVariables["HTTP_ACCEPT_LANGUAGE"]);

            //Clear form the global context and repopulate it
            Csla.ApplicationContext.GlobalContext.Remove("ServerSettingsInfo");
            // Each entry is removed before it is added. Add on this dictionary throws if a key
            // left by an earlier call on the same context is still there, while Remove of an
            // absent key does nothing. Several branches below read "ServerSettingsInfo" back from
            // GlobalContext, so this refresh must run before the switch.
            Csla.ApplicationContext.GlobalContext.Add("ServerSettingsInfo", ServerSettingsInfo.GetServerSettingsInfo());
            Csla.ApplicationContext.GlobalContext.Remove("Language");
            // Stores the LangId that CP_SetLocale chose two steps earlier, so the locale must be
            // set before this entry is written.
            Csla.ApplicationContext.GlobalContext.Add("Language", globalization.LangId);
            Csla.ApplicationContext.GlobalContext.Remove("CompanyProfile");
            // Taken from the web.config appSettings section. A missing CompanyProfile key stores
            // null in the context.
            Csla.ApplicationContext.GlobalContext.Add("CompanyProfile", ConfigurationManager.AppSettings["CompanyProfile"]);

            // Filled only by branches that set useCSLA, with either a name-value list or a List
            // built here. SQL branches leave it null, and the null is still copied to the
            // criteria.
            object searchResult = null;
            try
            {
                // Enum.Parse is case-sensitive with this overload and also accepts numeric text.
                // For example, "7" parses even when no member has that value; such a value matches
                // no case, so the criteria comes back with empty sql and null columnNames.
                searchType = (SearchType)Enum.Parse(typeof(SearchType), searchParams["searchQuery"]);
            }
            catch (Exception)
            {
                // A missing "searchQuery" key, a null value and text that names no member all end
                // up here. The original exception is dropped, so callers only see this message.
                throw new ArgumentException("Invalid search type specified.");
            }

            // Everything from here to the copy into searchCriteria runs in this block. Its catch
            // only rethrows, so KeyNotFoundException, FormatException and database errors from
            // factory calls keep their original type and stack trace.
            try
            {
                // Required key; the value may still be null. SQL branches would bind null as the
                // parameter value, but branches that call .Length or .ToLower() on searchFilter
                // would throw NullReferenceException.
                searchFilter = searchParams["criteria"];
                // The value must be text that Guid's constructor accepts, such as 32 hex digits
                // with or without hyphens or braces. Anything else throws FormatException, which
                // the outer catch rethrows.
                rid = new Guid(searchParams["rid"]);

                // TryParse leaves pageSize at 0 when parsing fails, which is why it is reset. For
                // example, "abc" becomes 500, "20" stays 20 and "0" stays 0.
                if (!Int32.TryParse(searchParams["max"], out pageSize))
                {
                    pageSize = 500;
                }

                //To find out whether to show "More ... " as the last item in the results.
                pageSize++;

                // Each case sets columnNames. It then either appends sql and parameters (sometimes
                // switching commandType), or sets useCSLA and searchResult. Values with no case
                // fall through with all the defaults set above.
                switch (searchType)
                {
                    // Lists billing offices that are not deleted, are active and have at least one
                    // non-deleted fiscal year, with the text anywhere in the description. Rows are
                    // sorted by description and capped at pageSize.
                    case SearchType.ActiveBillingOffices:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // TOP receives pageSize as text through AppendFormat. Because pageSize
                            // is an int, only digits and a possible minus sign can reach the SQL
                            // from this value. The trailing AND is completed by the EXISTS clause
                            // appended next.
                            sql.AppendFormat("SELECT TOP {0} BillingOfficeid, Description " +
                                " FROM BillingOffice b WITH (NOLOCK) WHERE b.Deleted = 0x0 AND b.ACtive=0x1 AND ", pageSize.ToString());

                            // EXISTS with SELECT TOP 1 1 only tests whether any row exists. The
                            // unqualified Deleted inside the subquery resolves to FiscalYear's
                            // column, because SQL Server looks up names in the innermost FROM
                            // first.
                            sql.Append(" EXISTS( SELECT TOP 1 1 FROM FiscalYear f WITH (NOLOCK) WHERE b.BillingOfficeid = f.BillingOfficeid AND Deleted = 0x0 ) " +
                                " AND b.Description LIKE N'%' + @SearchStr + '%' ORDER BY b.Description");

                            // The text is bound as a parameter and joined to the wildcards inside
                            // SQL. Any '%', '_' or '[' the user types still acts as a LIKE pattern
                            // character, because this query has no ESCAPE clause.
                            parameters.Add(new CPDBParameter("@SearchStr", System.Data.DbType.String, searchFilter));
                            break;
                        }
                    // Same as ActiveBillingOffices without the fiscal-year requirement: active,
                    // not deleted, description contains the text.
                    case SearchType.WorkgroupBillingOffice:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            sql.AppendFormat("SELECT TOP {0} BillingOfficeid, Description " + 
                                " FROM BillingOffice b WITH (NOLOCK) WHERE b.Deleted = 0x0 AND b.ACtive=0x1 ",  pageSize.ToString());

                            sql.Append(" AND b.Description LIKE N'%' + @SearchStr + '%' ORDER BY b.Description");

                            parameters.Add(new CPDBParameter("@SearchStr", System.Data.DbType.String, searchFilter));
                            break;
                        }
                    // Ignores the Active flag and lists every non-deleted billing office. It can
                    // leave out one office given by "targetboid", and the description is aliased
                    // as Name.
                    case SearchType.CustomCodeSettingsBillingOffice:
                        {
                            string targetboId = string.Empty;

                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            sql.AppendFormat("SELECT TOP {0} b.BillingOfficeid, b.Description as Name " +
                                            "FROM BillingOffice b WITH (NOLOCK) WHERE b.Deleted = 0x0 ", pageSize.ToString());
                            // ContainsKey runs first, so an absent key skips the exclusion instead
                            // of throwing. An empty value also skips it, but a non-empty value
                            // that is not a GUID throws FormatException two lines down.
                            if (searchParams.ContainsKey("targetboid") && !string.IsNullOrEmpty(searchParams["targetboid"]))
                            {
                                targetboId = searchParams["targetboid"];
                                // Appended before the LIKE clause so that the WHERE clause stays
                                // one chain of AND conditions. The placeholder and its parameter
                                // are added together under the same condition.
                                sql.Append(" AND b.BillingOfficeid<>@BillingOfficeid");
                                parameters.Add(new CPDBParameter("@BillingOfficeid", DbType.Guid, new Guid(targetboId)));
                            }

                            sql.Append(" AND b.Description LIKE N'%' + @SearchStr + '%' ORDER BY b.Description");

                            parameters.Add(new CPDBParameter("@SearchStr", System.Data.DbType.String, searchFilter));
                            break;
                        }
                    // Like ActiveBillingOffices, but without the Active filter, and the
                    // description column is aliased BillingOffice.
                    case SearchType.PortfolioBillingOffice:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            sql.AppendFormat("SELECT TOP {0} BillingOfficeid, Description AS BillingOffice FROM BillingOffice b WITH (NOLOCK) " +
                                            "WHERE Deleted = 0x0 AND ", pageSize.ToString());
                            sql.Append(" EXISTS( SELECT TOP 1 1 FROM FiscalYear f WITH (NOLOCK) WHERE b.BillingOfficeid = f.BillingOfficeid AND Deleted = 0x0 ) " +
                                        " AND Description LIKE N'%' + @SearchStr + '%' ORDER BY Description");
                            parameters.Add(new CPDBParameter("@SearchStr", System.Data.DbType.String, searchFilter));

                            break;
                        }
                    // Runs the FindCodeDetailFilter procedure. "CodeType", "GWG" and "WG" must all
                    // be present, and GWG and WG must be GUIDs. pageSize is not passed, so the
                    // procedure decides how many rows come back.
                    case SearchType.PortfolioCodes:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            commandType = CommandType.StoredProcedure;
                            string codeType = searchParams["CodeType"];
                            string gwg = searchParams["GWG"];
                            string wg = searchParams["WG"];

                            sql.Append("FindCodeDetailFilter");
                            parameters.Add(new CPDBParameter("@globalworkgroupid", System.Data.DbType.Guid, new Guid(gwg)));
                            parameters.Add(new CPDBParameter("@workgroupid", System.Data.DbType.Guid, new Guid(wg)));
                            parameters.Add(new CPDBParameter("@codetype", System.Data.DbType.String, codeType));
                            parameters.Add(new CPDBParameter("@criteria", System.Data.DbType.String, searchFilter));

                            break;
                        }
                    // Same procedure with the same four parameters as PortfolioCodes.
                    case SearchType.PortfolioItemCodes:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            commandType = CommandType.StoredProcedure;
                            string codeType = searchParams["CodeType"];
                            string gwg = searchParams["GWG"];
                            string wg = searchParams["WG"];

                            sql.Append("FindCodeDetailFilter");
                            parameters.Add(new CPDBParameter("@globalworkgroupid", System.Data.DbType.Guid, new Guid(gwg)));
                            parameters.Add(new CPDBParameter("@workgroupid", System.Data.DbType.Guid, new Guid(wg)));
                            parameters.Add(new CPDBParameter("@codetype", System.Data.DbType.String, codeType));
                            parameters.Add(new CPDBParameter("@criteria", System.Data.DbType.String, searchFilter));

                            break;

                        }

                    // Runs SearchEmailRecipient and shows four columns per row: Name, Email, Type
                    // and SubType.
                    case SearchType.EmailRecipient:
                        {
                            columnNames = new string[4]; ;
                            columnNames[0] = "Name";
                            columnNames[1] = "Email";
                            columnNames[2] = "Type";
                            columnNames[3] = "SubType";

                            commandType = CommandType.StoredProcedure;
                            sql.Append("SearchEmailRecipient");
                            // Passes rid directly. Unlike "RequestId" below, it has already been
                            // parsed and checked.
                            parameters.Add(new CPDBParameter("@ResourceId", System.Data.DbType.Guid, rid));
                            parameters.Add(new CPDBParameter("@SearchStr", System.Data.DbType.String, searchFilter));
                            // Receives the incremented pageSize; for example, max 20 sends 21.
                            parameters.Add(new CPDBParameter("@MaxSearchResult", System.Data.DbType.Int32, pageSize));
                            // Required key, and the value must parse as a GUID, or FormatException
                            // is thrown.
                            parameters.Add(new CPDBParameter("@RequestId", System.Data.DbType.Guid, new Guid(searchParams["RequestId"])));
                            // The three flags depend only on whether s1, s2 and s3 are present. A
                            // key with any value, even "false", sends true; leaving the key out
                            // sends false.
                            parameters.Add(new CPDBParameter("@RelatedRequests", System.Data.DbType.Boolean, searchParams.ContainsKey("s1")));
                            parameters.Add(new CPDBParameter("@Contacts", System.Data.DbType.Boolean, searchParams.ContainsKey("s2")));
                            parameters.Add(new CPDBParameter("@Resources", System.Data.DbType.Boolean, searchParams.ContainsKey("s3")));
                            // Passes the LangId chosen from Accept-Language above.
                            parameters.Add(new CPDBParameter("@Language", System.Data.DbType.String, globalization.LangId));

                            break;
                        }
                    // Same as EmailRecipient, but for the SearchInvoiceEmailRecipient procedure.
                    // It takes a required "CustomerId" GUID, and s1 sets @RelatedCustomer.
                    case SearchType.InvoiceEmailRecipient:
                        {
                            columnNames = new string[4]; ;
                            columnNames[0] = "Name";
                            columnNames[1] = "Email";
                            columnNames[2] = "Type";
                            columnNames[3] = "SubType";

                            commandType = CommandType.StoredProcedure;
                            sql.Append("SearchInvoiceEmailRecipient");
                            parameters.Add(new CPDBParameter("@ResourceId", System.Data.DbType.Guid, rid));
                            parameters.Add(new CPDBParameter("@SearchStr", System.Data.DbType.String, searchFilter));
                            parameters.Add(new CPDBParameter("@MaxSearchResult", System.Data.DbType.Int32, pageSize));
                            parameters.Add(new CPDBParameter("@CustomerId", System.Data.DbType.Guid, new Guid(searchParams["CustomerId"])));
                            parameters.Add(new CPDBParameter("@RelatedCustomer", System.Data.DbType.Boolean, searchParams.ContainsKey("s1")));
                            parameters.Add(new CPDBParameter("@Contacts", System.Data.DbType.Boolean, searchParams.ContainsKey("s2")));
                            parameters.Add(new CPDBParameter("@Resources", System.Data.DbType.Boolean, searchParams.ContainsKey("s3")));
                            parameters.Add(new CPDBParameter("@Language", System.Data.DbType.String, globalization.LangId));

                            break;
                        }
                    
                    // Lists requests that could be linked to the request given by "requestId".
                    // They match the typed request-number prefix and request type, are not that
                    // request itself, are not already its dependencies, and pass F_ISREQAVAIL for
                    // rid.
                    case SearchType.GetRelatedRequests:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            // DISTINCT runs before TOP, so repeated request rows do not take up
                            // the pageSize slots.
                            sql.AppendFormat("SELECT DISTINCT TOP {0} R.RequestId, ", pageSize.ToString());
                            sql.Append( " 				R.RequestNum ");
                            sql.Append( " FROM   Request R WITH (NOLOCK) ");
                            // The pattern has no leading wildcard, so this is a prefix match: "12"
                            // finds "1234" but not "5123".
                            sql.Append( " WHERE  (RequestNum LIKE @SearchStr + '%') ");
                            sql.Append( "        AND RequestType = @RequestType ");
                            // Keeps the parent request itself out of the list.
                            sql.Append( "        AND R.RequestId <> @ParentRequestId1 ");
                            // Leaves out requests already recorded in RequestDependencies under
                            // this parent.
                            sql.Append( "        AND R.RequestId NOT IN (SELECT RD.RequestId ");
                            sql.Append( " 							   FROM   RequestDependencies RD WITH (NOLOCK) ");
                            sql.Append( " 							   WHERE  RD.parentrequestid = @ParentRequestId2) ");
                            // The function's result must be above zero for rid to see the request.
                            sql.Append( "        AND dbo.F_ISREQAVAIL(@ResourceId,R.RequestId,R.HelpdeskId,R.queueid, ");
                            sql.Append( " 							0) > 0 ");
                            sql.Append( " ORDER BY R.RequestNum ");

                            parameters.Add(new CPDBParameter("@SearchStr", System.Data.DbType.String, searchFilter));
                            // ToString on the string value returns it unchanged. A null value
                            // throws NullReferenceException here; a missing key throws
                            // KeyNotFoundException.
                            parameters.Add(new CPDBParameter("@RequestType", System.Data.DbType.String, searchParams["requestType"].ToString()));
                            // The same GUID is bound twice because the SQL text uses two
                            // placeholder names, and each name needs its own parameter entry.
                            parameters.Add(new CPDBParameter("@ParentRequestId1", System.Data.DbType.Guid, new Guid(searchParams["requestId"])));
                            parameters.Add(new CPDBParameter("@ParentRequestId2", System.Data.DbType.Guid, new Guid(searchParams["requestId"])));
                            parameters.Add(new CPDBParameter("@ResourceId", System.Data.DbType.Guid, rid));

                            break;
                        }
                    // Lists non-deleted work location groups whose names contain the text, sorted
                    // by name and capped at pageSize.
                    case SearchType.CustomerWorkLocationGroup:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            sql.AppendFormat(" SELECT TOP {0} WorkLocationGroupId, Name ", pageSize.ToString());
                            sql.Append(" FROM	WorkLocationGroups WITH (NOLOCK) ");
                            sql.Append(" WHERE	Deleted = 0x0 ");
                            sql.Append( " 		AND Name LIKE N'%' + @SearchStr + '%' ");
                            sql.Append( " ORDER BY Name ");

                            parameters.Add(new CPDBParameter("@SearchStr", System.Data.DbType.String, searchFilter));

                            break;
                        }

                    // Lists non-deleted work locations in one group, given by "wlgid", with names
                    // containing the text.
                    case SearchType.CustomerWorkLocation:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            sql.AppendFormat(" SELECT TOP {0} WorkLocationId, Name ", pageSize.ToString());
                            sql.Append(" FROM	WorkLocations WITH (NOLOCK) ");
                            sql.Append(" WHERE	Deleted = 0x0 ");
                            sql.Append( " 		AND WorkLocationGroupId = @WorkLocationGroupId ");
                            sql.Append("		AND Name LIKE N'%' + @SearchStr + '%' ");
                            sql.Append( " ORDER BY Name ");

                            parameters.Add(new CPDBParameter("@SearchStr", System.Data.DbType.String, searchFilter));
                            // An empty or null "wlgid" sends Guid.Empty instead of throwing. The
                            // key must still be present.
                            parameters.Add(new CPDBParameter("@WorkLocationGroupID", System.Data.DbType.Guid, string.IsNullOrEmpty(searchParams["wlgid"]) ? Guid.Empty : new Guid(searchParams["wlgid"])));

                            break;
                        }
                    // The nested switch on "type" picks a standard-task procedure (S), a request
                    // procedure (R) or one of two project queries (O, P). Any other value leaves
                    // sql empty and columnNames null.
                    case SearchType.TimeSheetParentEntity:
                        {
                            switch (searchParams["type"])
                            {
                                case "S":
                                    {
                                        columnNames = new string[1];
                                        columnNames[0] = "Name";
                                        commandType = CommandType.StoredProcedure;

                                        sql.Append("FindStandardTask");
                                        // Both workgroup GUIDs come from rid's
                                        // WorkgroupMemberInfo. GetWorkgroupMemberInfo is called
                                        // once for each of the two parameters.
                                        parameters.Add(new CPDBParameter("@GlobalWorkgroupId", DbType.Guid, WorkgroupMemberInfo.GetWorkgroupMemberInfo(rid).GlobalWorkgroupId));
                                        parameters.Add(new CPDBParameter("@WorkgroupId", DbType.Guid, WorkgroupMemberInfo.GetWorkgroupMemberInfo(rid).WorkgroupId));
                                        parameters.Add(new CPDBParameter("@ResourceId", DbType.Guid, rid));
                                        parameters.Add(new CPDBParameter("@SearchText", DbType.String, searchFilter));
                                        break;
                                    }
                                case "R":
                                    {
                                        columnNames = new string[1];
                                        columnNames[0] = "Name";

                                        commandType = CommandType.StoredProcedure;

                                        // Runs the tvRequest procedure with only the user and the
                                        // text, so the procedure alone decides the row limit.
                                        sql.Append("tvRequest");
                                        parameters.Add(new CPDBParameter("@ResourceId", DbType.Guid, rid));
                                        parameters.Add(new CPDBParameter("@SearchText", DbType.String, searchFilter));
                                        break;
                                    }
                                // Lists projects, shown through the pname column, in which the
                                // user has open tasks. These are either open tasks already
                                // self-assigned to the user, or open tasks that are not assigned
                                // yet but the user may take.
                                case "O":
                                    {
                                        columnNames = new string[1];
                                        columnNames[0] = "pname";

                                        // TOP is applied to the outer SELECT over the derived
                                        // table dt. The cap therefore counts rows of the combined
                                        // UNION, after duplicates across both branches have been
                                        // removed.
                                        sql.AppendFormat(" SELECT TOP {0} * ", pageSize.ToString());
                                        sql.Append(" FROM ( ");
                                        // The first branch needs an open task with a live,
                                        // unlocked, self-assigned assignment for @ResourceId whose
                                        // status is null or 'A'. The second branch needs an open,
                                        // incomplete task with no live, unlocked assignment for
                                        // the user, where F_checkaccessopentask returns 1. Both
                                        // require an active, non-deleted project whose name
                                        // contains the text. The name columns add @Sep and the
                                        // right-trimmed alternate name only when that name is
                                        // non-blank after trimming.
                                        sql.Append("SELECT DISTINCT p.projectid, " +
                                                    "                p.name " +
                                                    "                  + CASE  " +
                                                    "                      WHEN (p.alternatename IS NULL) " +
                                                    "                            OR Len(Ltrim(Rtrim(p.alternatename))) = 0 " +
                                                    "                      THEN '' " +
                                                    "                      ELSE @Sep " +
                                                    "                             + Rtrim(p.alternatename) " +
                                                    "                    END AS pname, " +
                                                    "                t.customerid, " +
                                                    "                cu.name " +
                                                    "                  + CASE  " +
                                                    "                      WHEN (cu.alternatename IS NULL) " +
                                                    "                            OR (Len(Ltrim(Rtrim(cu.alternatename))) = 0) " +
                                                    "                      THEN '' " +
                                                    "                      ELSE @Sep " +
                                                    "                             + Rtrim(cu.alternatename) " +
                                                    "                    END AS cuname, " +
                                                    "                e.name " +
                                                    "                  + CASE  " +
                                                    "                      WHEN (e.alternatename IS NULL) " +
                                                    "                            OR (Len(Rtrim(Rtrim(e.alternatename))) = 0) " +
                                                    "                      THEN '' " +
                                                    "                      ELSE @Sep " +
                                                    "                             + Rtrim(e.alternatename) " +
                                                    "                    END AS ename " +
                                                    "FROM   project p WITH (nolock) " +
                                                    "       INNER JOIN tasks t WITH (nolock) " +
                                                    "         ON p.projectid = t.projectid " +
                                                    "       INNER JOIN managemember m WITH (NOLOCK) " +
                                                    "         ON t.projectid = m.projectid " +
                                                    "       INNER JOIN resources r WITH (nolock) " +
                                                    "         ON m.resourceid = r.resourceid " +
                                                    "       INNER JOIN customer cu WITH (nolock) " +
                                                    "         ON cu.customerid = t.customerid " +
                                                    "       INNER JOIN engagement e WITH (nolock) " +
                                                    "         ON e.engagementid = t.engagementid " +
                                                    "       INNER JOIN taskassignment ta WITH (nolock) " +
                                                    "         ON ta.taskid = t.taskid " +
                                                    "            AND ta.opentaskselfassigned = Cast(1 AS BIT) " +
                                                    "            AND ta.resourceid = @ResourceId " +
                                                    "            AND ta.locked = Cast(0 AS BIT) " +
                                                    "            AND ta.deleted = Cast(0 AS BIT) " +
                                                    "WHERE  p.deleted = Cast(0 AS BIT) " +
                                                    "       AND p.projectstatus = 'A' " +
                                                    "       AND Isnull(ta.taskstatus,'A') = 'A' " +
                                                    "       AND t.opentask = Cast(1 AS BIT) " +
                                                    "       AND ta.locked = Cast(0 AS BIT) " +
                                                    "       AND t.deleted = Cast(0 AS BIT) " +
                                                    "       AND p.name LIKE N'%' " +
                                                    "                         + @SearchStr " +
                                                    "                         + '%' " +
                                                    "UNION  " +
                                                    "SELECT p.projectid, " +
                                                    "       p.name " +
                                                    "         + CASE  " +
                                                    "             WHEN (p.alternatename IS NULL) " +
                                                    "                   OR Len(Ltrim(Rtrim(p.alternatename))) = 0 " +
                                                    "             THEN '' " +
                                                    "             ELSE @Sep " +
                                                    "                    + Rtrim(p.alternatename) " +
                                                    "           END AS pname, " +
                                                    "       t.customerid, " +
                                                    "       cu.name " +
                                                    "         + CASE  " +
                                                    "             WHEN (cu.alternatename IS NULL) " +
                                                    "                   OR (Len(Ltrim(Rtrim(cu.alternatename))) = 0) " +
                                                    "             THEN '' " +
                                                    "             ELSE @Sep " +
                                                    "                    + Rtrim(cu.alternatename) " +
                                                    "           END AS cuname, " +
                                                    "       e.name " +
                                                    "         + CASE  " +
                                                    "             WHEN (e.alternatename IS NULL) " +
                                                    "                   OR (Len(Rtrim(Rtrim(e.alternatename))) = 0) " +
                                                    "             THEN '' " +
                                                    "             ELSE @Sep " +
                                                    "                    + Rtrim(e.alternatename) " +
                                                    "           END AS ename " +
                                                    "FROM   project p WITH (nolock) " +
                                                    "       INNER JOIN tasks t WITH (nolock) " +
                                                    "         ON p.projectid = t.projectid " +
                                                    "       INNER JOIN customer cu WITH (nolock) " +
                                                    "         ON cu.customerid = t.customerid " +
                                                    "       INNER JOIN engagement e WITH (nolock) " +
                                                    "         ON e.engagementid = t.engagementid " +
                                                    "       INNER JOIN managemember m WITH (nolock) " +
                                                    "         ON t.projectid = m.projectid " +
                                                    "       INNER JOIN resources r WITH (nolock) " +
                                                    "         ON m.resourceid = r.resourceid " +
                                                    "WHERE  p.deleted = Cast(0 AS BIT) " +
                                                    "       AND p.projectstatus = 'A' " +
                                                    "       AND t.completed = Cast(0 AS BIT) " +
                                                    "       AND t.opentask = Cast(1 AS BIT) " +
                                                    "       AND t.deleted = Cast(0 AS BIT) " +
                                                    "       AND t.taskid NOT IN (SELECT DISTINCT x.taskid " +
                                                    "                            FROM   taskassignment x WITH (nolock) " +
                                                    "                            WHERE  x.deleted = Cast(0 AS BIT) " +
                                                    "                                   AND x.locked = Cast(0 AS BIT) " +
                                                    "                                   AND x.resourceid = @ResourceId) " +
                                                    "       AND dbo.F_checkaccessopentask(@ResourceId,t.taskid) = 1 " +
                                                    "       AND p.name LIKE N'%' " +
                                                    "                         + @SearchStr " +
                                                    "                         + '%' " +
                                                    ") dt ");
                                        // Sorting happens outside the derived table, because ORDER
                                        // BY inside a derived table is only allowed together with
                                        // TOP.
                                        sql.Append("ORDER BY dt.pName");
                                        parameters.Add(new CPDBParameter("@ResourceId", System.Data.DbType.Guid, rid));
                                        parameters.Add(new CPDBParameter("@SearchStr", System.Data.DbType.String, searchFilter));
                                        // Worked example: name "Alpha" with alternate name "Beta
                                        // " gives pname "Alpha-Beta". An alternate name of "   "
                                        // is blank after LTRIM and RTRIM, so pname stays "Alpha".
                                        parameters.Add(new CPDBParameter("@Sep", System.Data.DbType.String, "-"));

                                        break;
                                    }
                                // Lists projects in which the user has a live, unlocked assignment
                                // with status null or 'A' on a task that has no children. Open
                                // self-assigned tasks count only when the task itself is no longer
                                // open.
                                case "P":
                                    {
                                        columnNames = new string[1];
                                        columnNames[0] = "pname";
                                        sql.AppendFormat(" SELECT TOP {0} * ", pageSize.ToString());
                                        sql.Append(" FROM ( ");
                                        // Joins customer → engagement → project → task →
                                        // assignment. The deleted and active checks sit in the ON
                                        // clauses, and @Sep builds the same "name-alternate" text
                                        // as in case O.
                                        sql.Append( "SELECT DISTINCT p.projectid, " +
                                                    "                  p.name " +
                                                    "                    + CASE  " +
                                                    "                        WHEN (p.alternatename IS NULL) " +
                                                    "                              OR Len(Ltrim(Rtrim(p.alternatename))) = 0 " +
                                                    "                        THEN '' " +
                                                    "                        ELSE @Sep " +
                                                    "                               + Rtrim(p.alternatename) " +
                                                    "                      END AS pname, " +
                                                    "                  t.customerid, " +
                                                    "                  cu.name " +
                                                    "                    + CASE  " +
                                                    "                        WHEN (cu.alternatename IS NULL) " +
                                                    "                              OR (Len(Ltrim(Rtrim(cu.alternatename))) = 0) " +
                                                    "                        THEN '' " +
                                                    "                        ELSE @Sep " +
                                                    "                               + Rtrim(cu.alternatename) " +
                                                    "                      END AS cuname, " +
                                                    "                  e.name " +
                                                    "                    + CASE  " +
                                                    "                        WHEN (e.alternatename IS NULL) " +
                                                    "                              OR (Len(Rtrim(Rtrim(e.alternatename))) = 0) " +
                                                    "                        THEN '' " +
                                                    "                        ELSE @Sep " +
                                                    "                               + Rtrim(e.alternatename) " +
                                                    "                      END AS ename " +
                                                    "FROM     customer cu WITH (nolock) " +
                                                    "         INNER JOIN engagement e WITH (NOLOCK) " +
                                                    "           ON cu.customerid = e.customerid " +
                                                    "              AND cu.deleted = Cast(0 AS BIT) " +
                                                    "         INNER JOIN project p WITH (nolock) " +
                                                    "           ON e.engagementid = p.engagementid " +
                                                    "              AND e.deleted = Cast(0 AS BIT) " +
                                                    "              AND p.deleted = Cast(0 AS BIT) " +
                                                    "         INNER JOIN tasks ta WITH (nolock) " +
                                                    "           ON p.projectid = ta.projectid " +
                                                    "              AND p.projectstatus = 'A' " +
                                                    "              AND ta.deleted = Cast(0 AS BIT) " +
                                                    "         INNER JOIN taskassignment t WITH (nolock) " +
                                                    "           ON ta.taskid = t.taskid " +
                                                    "WHERE    t.resourceid = @ResourceId " +
                                                    "         AND t.locked = Cast(0 AS BIT) " +
                                                    "         AND t.deleted = Cast(0 AS BIT) " +
                                                    "         AND Isnull(t.taskstatus,'A') = 'A' " +
                                                    "         AND (t.opentaskselfassigned = Cast(0 AS BIT) " +
                                                    "               OR (t.opentaskselfassigned = Cast(1 AS BIT) " +
                                                    "                   AND ta.opentask = Cast(0 AS BIT))) " +
                                                    "         AND NOT EXISTS (SELECT 1 " +
                                                    "                         FROM   tasks x WITH (NOLOCK) " +
                                                    "                         WHERE  x.wbs LIKE ta.wbs " +
                                                    "                                             + '.%' " +
                                                    "                                AND x.projectid = p.projectid " +
                                                    "                                AND x.deleted = Cast(0 AS BIT)) " +
                                                    "         AND (p.name LIKE N'%' " +
                                                    "                            + @SearchStr " +
                                                    "                            + '%') " +
                                                    ") dt " +
                                                    "ORDER BY pname");
                                        // The parameter order here differs from case O. For text
                                        // commands, parameters match placeholders by name, so the
                                        // order does not matter.
                                        parameters.Add(new CPDBParameter("@Sep", System.Data.DbType.String, "-"));
                                        parameters.Add(new CPDBParameter("@ResourceId", System.Data.DbType.Guid, rid));
                                        parameters.Add(new CPDBParameter("@SearchStr", System.Data.DbType.String, searchFilter));
                                        break;
                                    }
                            }

                            break;
                        }
                    // Lists tasks of one project, given by "projectId", with the work defaults for
                    // each row. "type" picks the query; any value other than O or P leaves sql
                    // empty, but columnNames is already set to tname.
                    case SearchType.TimeSheetTask:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "tname";

                            switch (searchParams["type"])
                            {
                                // Open-task variant: tasks of the project that are already
                                // self-assigned to the user, combined with open tasks the user may
                                // take.
                                case "O":
                                    {
                                        sql.AppendFormat(" SELECT TOP {0} * ", pageSize.ToString());
                                        sql.Append(" FROM ( ");
                                        // completed is 1 when the user's assignment has status 'C'
                                        // or the task itself is completed, and 0 otherwise. In the
                                        // first branch, location and work-code defaults and
                                        // override flags come from the assignment's defaults. In
                                        // the second branch they come from the task's defaults,
                                        // and each override flag falls back to the task's flag
                                        // when the assignment has no default row.
                                        sql.Append("SELECT DISTINCT t.taskid, " +
                                                    "                t.name AS tname, " +
                                                    "                t.milestone, " +
                                                    "                t.wbs, " +
                                                    "                CASE  " +
                                                    "                  WHEN EXISTS (SELECT TOP 1 1 " +
                                                    "                               FROM   taskassignment ta " +
                                                    "                               WHERE  ta.taskid = t.taskid " +
                                                    "                                      AND ta.resourceid = @ResourceId " +
                                                    "                                      AND ta.taskstatus = 'C') " +
                                                    "                  THEN 1 " +
                                                    "                  WHEN EXISTS (SELECT TOP 1 1 " +
                                                    "                               FROM   tasks t1 " +
                                                    "                               WHERE  t1.taskid = t.taskid " +
                                                    "                                      AND t1.completed = 1) " +
                                                    "                  THEN 1 " +
                                                    "                  ELSE 0 " +
                                                    "                END completed, " +
                                                    "                tawd.worklocationgroupid, " +
                                                    "                tawd.worklocationid, " +
                                                    "                tawd.workcodecategoryid, " +
                                                    "                tawd.workcodeid, " +
                                                    "                wlg.name AS wlgname, " +
                                                    "                wl.name AS wlname, " +
                                                    "                wcc.name AS wccname, " +
                                                    "                wc.name AS wcname, " +
                                                    "                tawd.allowtalocoverride AS locoverride, " +
                                                    "                tawd.allowtaworkcodeoverride AS workoverride, " +
                                                    "                t.billable " +
                                                    "FROM   tasks t WITH (nolock) " +
                                                    "       INNER JOIN managemember m WITH (NOLOCK) " +
                                                    "         ON t.projectid = m.projectid " +
                                                    "       INNER JOIN resources r WITH (nolock) " +
                                                    "         ON m.resourceid = r.resourceid " +
                                                    "       INNER JOIN taskassignment ta WITH (nolock) " +
                                                    "         ON ta.taskid = t.taskid " +
                                                    "            AND ta.opentaskselfassigned = Cast(1 AS BIT) " +
                                                    "            AND ta.resourceid = @ResourceId " +
                                                    "            AND ta.locked = Cast(0 AS BIT) " +
                                                    "            AND ta.deleted = Cast(0 AS BIT) " +
                                                    "       JOIN taskassignmentworkdefaults tawd WITH (NOLOCK) " +
                                                    "         ON ta.taskassignmentid = tawd.taskassignmentid " +
                                                    "       JOIN worklocationgroups wlg WITH (NOLOCK) " +
                                                    "         ON wlg.worklocationgroupid = tawd.worklocationgroupid " +
                                                    "       JOIN worklocations wl WITH (NOLOCK) " +
                                                    "         ON wl.worklocationid = tawd.worklocationid " +
                                                    "       JOIN workcodecategories wcc WITH (NOLOCK) " +
                                                    "         ON wcc.workcodecategoryid = tawd.workcodecategoryid " +
                                                    "       JOIN workcodes wc WITH (NOLOCK) " +
                                                    "         ON wc.workcodeid = tawd.workcodeid " +
                                                    "WHERE  t.projectid = @ProjectId " +
                                                    "       AND Isnull(ta.taskstatus,'A') = 'A' " +
                                                    "       AND t.opentask = Cast(1 AS BIT) " +
                                                    "       AND ta.locked = Cast(0 AS BIT) " +
                                                    "       AND t.deleted = Cast(0 AS BIT) " +
                                                    "       AND (t.name LIKE N'%' " +
                                                    "                          + @SearchStr " +
                                                    "                          + '%') " +
                                                    "UNION  " +
                                                    "SELECT DISTINCT t.taskid, " +
                                                    "                t.name AS tname, " +
                                                    "                t.milestone, " +
                                                    "                t.wbs, " +
                                                    "                CASE  " +
                                                    "                  WHEN EXISTS (SELECT TOP 1 1 " +
                                                    "                               FROM   taskassignment ta " +
                                                    "                               WHERE  ta.taskid = t.taskid " +
                                                    "                                      AND ta.resourceid = @ResourceId " +
                                                    "                                      AND ta.taskstatus = 'C') " +
                                                    "                  THEN 1 " +
                                                    "                  WHEN EXISTS (SELECT TOP 1 1 " +
                                                    "                               FROM   tasks t1 " +
                                                    "                               WHERE  t1.taskid = t.taskid " +
                                                    "                                      AND t1.completed = 1) " +
                                                    "                  THEN 1 " +
                                                    "                  ELSE 0 " +
                                                    "                END completed, " +
                                                    "                tw.worklocationgroupid, " +
                                                    "                tw.worklocationid, " +
                                                    "                tw.workcodecategoryid, " +
                                                    "                tw.workcodeid, " +
                                                    "                lg.name AS wlgname, " +
                                                    "                l.name AS wlname, " +
                                                    "                wc.name AS wccname, " +
                                                    "                w.name AS wcname, " +
                                                    "                CASE  " +
                                                    "                  WHEN tawd.allowtalocoverride IS NULL " +
                                                    "                  THEN t.allowtalocoverride " +
                                                    "                  ELSE tawd.allowtalocoverride " +
                                                    "                END AS locoverride, " +
                                                    "                CASE  " +
                                                    "                  WHEN tawd.allowtaworkcodeoverride IS NULL " +
                                                    "                  THEN t.allowtaworkcodeoverride " +
                                                    "                  ELSE tawd.allowtaworkcodeoverride " +
                                                    "                END AS workoverride, " +
                                                    "                t.billable " +
                                                    "FROM   tasks t WITH (nolock) " +
                                                    "       INNER JOIN managemember m WITH (nolock) " +
                                                    "         ON t.projectid = m.projectid " +
                                                    "       INNER JOIN resources r WITH (nolock) " +
                                                    "         ON m.resourceid = r.resourceid " +
                                                    "       INNER JOIN taskworkdefaults tw WITH (NOLOCK) " +
                                                    "         ON tw.taskid = t.taskid " +
                                                    "       INNER JOIN workcodecategories wc WITH (NOLOCK) " +
                                                    "         ON wc.workcodecategoryid = tw.workcodecategoryid " +
                                                    "       INNER JOIN workcodes w WITH (NOLOCK) " +
                                                    "         ON w.workcodeid = tw.workcodeid " +
                                                    "       INNER JOIN worklocationgroups lg WITH (NOLOCK) " +
                                                    "         ON lg.worklocationgroupid = tw.worklocationgroupid " +
                                                    "       INNER JOIN worklocations l WITH (NOLOCK) " +
                                                    "         ON l.worklocationid = tw.worklocationid " +
                                                    "       LEFT OUTER JOIN taskassignment ta WITH (NOLOCK) " +
                                                    "         ON t.taskid = ta.taskid " +
                                                    "            AND ta.deleted = 0 " +
                                                    "            AND ta.resourceid = @ResourceId " +
                                                    "            AND ta.locked = 0 " +
                                                    "       LEFT OUTER JOIN taskassignmentworkdefaults tawd WITH (NOLOCK) " +
                                                    "         ON ta.taskassignmentid = tawd.taskassignmentid " +
                                                    "WHERE  t.projectid = @ProjectId " +
                                                    "       AND t.completed = Cast(0 AS BIT) " +
                                                    "       AND t.opentask = Cast(1 AS BIT) " +
                                                    "       AND t.deleted = Cast(0 AS BIT) " +
                                                    "       AND t.taskid NOT IN (SELECT DISTINCT x.taskid " +
                                                    "                            FROM   taskassignment x WITH (nolock) " +
                                                    "                            WHERE  x.deleted = Cast(0 AS BIT) " +
                                                    "                                   AND x.resourceid = @ResourceId) " +
                                                    "       AND dbo.F_checkaccessopentask(@ResourceId,t.taskid) = 1 " +
                                                    "       AND (t.name LIKE N'%' " +
                                                    "                          + @SearchStr " +
                                                    "                          + '%') " +
                                                    ") dt ");
                                        // Sorts the union by task name after TOP has been applied
                                        // to the derived table dt.
                                        sql.Append("ORDER BY tName");
                                        parameters.Add(new CPDBParameter("@ResourceId", System.Data.DbType.Guid, rid));
                                        parameters.Add(new CPDBParameter("@SearchStr", System.Data.DbType.String, searchFilter));
                                        // Required key whose value must parse as a GUID, or
                                        // FormatException is thrown.
                                        parameters.Add(new CPDBParameter("@ProjectId", System.Data.DbType.Guid, new Guid(searchParams["projectId"])));

                                        break;
                                    }
                                // Lists tasks of the project assigned to the user that are not
                                // open self-assigned tasks still marked open. Defaults come only
                                // from the assignment, through inner joins, so a task without a
                                // full set of assignment defaults drops out.
                                case "P":
                                    {
                                        sql.AppendFormat(" SELECT TOP {0} * ", pageSize.ToString());
                                        sql.Append(" FROM ( ");
                                        // Here alias t is taskassignment and ta is tasks, the
                                        // reverse of the other queries, so t.taskstatus and
                                        // t.resourceid refer to the assignment.
                                        sql.Append("SELECT   DISTINCT t.taskid, " +
                                                    "                  ta.name AS tname, " +
                                                    "                  ta.milestone, " +
                                                    "                  ta.wbs, " +
                                                    "                  t.defaulttask, " +
                                                    "                  tawd.worklocationgroupid, " +
                                                    "                  tawd.worklocationid, " +
                                                    "                  tawd.workcodecategoryid, " +
                                                    "                  tawd.workcodeid, " +
                                                    "                  wlg.name AS wlgname, " +
                                                    "                  wl.name AS wlname, " +
                                                    "                  wcc.name AS wccname, " +
                                                    "                  wc.name AS wcname, " +
                                                    "                  tawd.allowtalocoverride AS locoverride, " +
                                                    "                  tawd.allowtaworkcodeoverride AS workoverride, " +
                                                    "                  ta.billable " +
                                                    "FROM     tasks ta WITH (nolock) " +
                                                    "         INNER JOIN taskassignment t WITH (nolock) " +
                                                    "           ON ta.taskid = t.taskid " +
                                                    "         JOIN taskassignmentworkdefaults tawd WITH (NOLOCK) " +
                                                    "           ON t.taskassignmentid = tawd.taskassignmentid " +
                                                    "         JOIN worklocationgroups wlg WITH (NOLOCK) " +
                                                    "           ON wlg.worklocationgroupid = tawd.worklocationgroupid " +
                                                    "         JOIN worklocations wl WITH (NOLOCK) " +
                                                    "           ON wl.worklocationid = tawd.worklocationid " +
                                                    "         JOIN workcodecategories wcc WITH (NOLOCK) " +
                                                    "           ON wcc.workcodecategoryid = tawd.workcodecategoryid " +
                                                    "         JOIN workcodes wc WITH (NOLOCK) " +
                                                    "           ON wc.workcodeid = tawd.workcodeid " +
                                                    "WHERE    ta.projectid = @ProjectId " +
                                                    "         AND ta.deleted = Cast(0 AS BIT) " +
                                                    "         AND t.resourceid = @ResourceId " +
                                                    "         AND t.locked = Cast(0 AS BIT) " +
                                                    "         AND t.deleted = Cast(0 AS BIT) " +
                                                    "         AND Isnull(t.taskstatus,'A') = 'A' " +
                                                    "         AND (t.opentaskselfassigned = Cast(0 AS BIT) " +
                                                    "               OR (t.opentaskselfassigned = Cast(1 AS BIT) " +
                                                    "                   AND ta.opentask = Cast(0 AS BIT))) " +
                                                    "         AND (ta.name LIKE N'%' " +
                                                    "                             + @SearchStr " +
                                                    "                             + '%') " +
                                                    ") dt " +
                                                    "ORDER BY tname");
                                        parameters.Add(new CPDBParameter("@ResourceId", System.Data.DbType.Guid, rid));

                                        parameters.Add(new CPDBParameter("@ProjectId", System.Data.DbType.Guid, new Guid(searchParams["projectId"])));
                                        parameters.Add(new CPDBParameter("@SearchStr", System.Data.DbType.String, searchFilter));
                                        break;
                                    }
                            }

                            break;
                        }
                    // Lists the work location groups allowed for the id in "prjid". There are four
                    // UNION branches. A project that allows all locations gets every group;
                    // otherwise it gets its ProjectLocations groups. An engagement reached through
                    // a request that allows all locations gets every group; otherwise it gets its
                    // EngagementLocations groups.
                    case SearchType.TimeSheetWorkLocationGroup:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            // TOP applies to the outer SELECT over the union in derived table a,
                            // so the cap counts the combined, de-duplicated rows.
                            sql.AppendFormat(" SELECT TOP {0} ", pageSize.ToString());
                            sql.Append("		a.WorkLocationGroupId");
                            sql.Append( "		, a.Name");
                            sql.Append( " FROM ( ");
                            sql.Append( " SELECT DISTINCT wlg.WorkLocationGroupId ");
                            sql.Append( "		, wlg.Name ");
                            sql.Append( " FROM	WorkLocationGroups wlg WITH (NOLOCK) ");
                            sql.Append( " WHERE	wlg.Deleted = 0x0 ");
                            sql.Append( "		AND EXISTS( ");
                            sql.Append( "					SELECT	TOP 1 1 ");
                            sql.Append( "					FROM	ProjectWorkDefaults pwd WITH (NOLOCK) ");
                            // In the first two branches @ProjectID is matched against
                            // ProjectWorkDefaults.ProjectId. In the last two it is matched against
                            // Request.RequestId, so one id is looked up both as a project and as a
                            // request.
                            sql.Append( "					WHERE	pwd.ProjectId = @ProjectID ");
                            sql.Append( "						and pwd.AllLocations = 0x1 ");
                            sql.Append( "		) ");
                            sql.Append( " 		AND wlg.Name LIKE N'%' + @SearchStr + '%' ");
                            sql.Append( " UNION ");
                            sql.Append( " SELECT DISTINCT wlg.WorkLocationGroupId ");
                            sql.Append( "		, wlg.Name ");
                            sql.Append( " FROM	WorkLocationGroups wlg WITH (NOLOCK) ");
                            sql.Append( "		INNER JOIN ProjectLocations pl  WITH (NOLOCK) ON WLG.WorkLocationGroupId = PL.WorkLocationGroupId ");
                            sql.Append( "		INNER JOIN ProjectWorkDefaults pwd WITH (NOLOCK) ON pwd.ProjectID = pl.ProjectID ");
                            sql.Append( " WHERE	pwd.AllLocations = 0x0 ");
                            sql.Append( "		AND WLG.Deleted = 0x0 ");
                            sql.Append( "		AND pl.ProjectId = @ProjectID ");
                            sql.Append( " 		AND wlg.Name LIKE N'%' + @SearchStr + '%' ");
                            sql.Append( " UNION ");
                            sql.Append( " SELECT DISTINCT wlg.WorkLocationGroupId ");
                            sql.Append( "		, wlg.Name ");
                            sql.Append( " FROM	WorkLocationGroups wlg WITH (NOLOCK) ");
                            sql.Append( " WHERE	wlg.Deleted = 0x0 ");
                            sql.Append( "		AND EXISTS( ");
                            sql.Append( "					SELECT	TOP 1 1 ");
                            sql.Append( "					FROM	Engagement e WITH (NOLOCK) ");
                            sql.Append( "							INNER JOIN Request r  WITH (NOLOCK) ON r.EngagementId = e.EngagementId ");
                            sql.Append( "					WHERE 	e.Deleted = 0x0 ");
                            sql.Append( "							AND e.AllLocations = 0x1 ");
                            sql.Append( "							AND r.RequestId = @ProjectID ");
                            sql.Append( "			) ");
                            sql.Append( " 		AND wlg.Name LIKE N'%' + @SearchStr + '%' ");
                            sql.Append( " UNION ");
                            sql.Append( " SELECT DISTINCT wlg.WorkLocationGroupId ");
                            sql.Append( "		, wlg.Name ");
                            sql.Append( " FROM	WorkLocationGroups wlg WITH (NOLOCK) ");
                            sql.Append( "		INNER JOIN EngagementLocations el WITH (NOLOCK) ON wlg.WorkLocationGroupId = el.WorkLocationGroupId ");
                            sql.Append( "		INNER JOIN Request r WITH (NOLOCK) ON el.EngagementID = r.EngagementId ");
                            sql.Append( " WHERE	wlg.Deleted = 0x0 ");
                            sql.Append( "		AND EXISTS( ");
                            sql.Append( "					SELECT	TOP 1 1 ");
                            sql.Append( "					FROM	Engagement e WITH (NOLOCK) ");
                            sql.Append( "							INNER JOIN Request r WITH (NOLOCK) ON r.EngagementId  = e.EngagementId ");
                            sql.Append( "					WHERE 	e.Deleted = 0x0 ");
                            sql.Append( "							AND e.AllLocations = 0x0 ");
                            sql.Append( "							AND r.RequestId = @ProjectID ");
                            sql.Append( "			) ");
                            // This second test on r is needed because the EXISTS subquery has its
                            // own Request alias and does not limit the outer join rows to this
                            // request.
                            sql.Append( "		AND r.RequestId =  @ProjectID ");
                            sql.Append( " 		AND wlg.Name LIKE N'%' + @SearchStr + '%' ");
                            sql.Append( " ) a ");
                            sql.Append( " ORDER BY Name ");

                            parameters.Add(new CPDBParameter("@SearchStr", System.Data.DbType.String, searchFilter));
                            // An empty or null "prjid" sends Guid.Empty instead of throwing; the
                            // key must be present.
                            parameters.Add(new CPDBParameter("@ProjectID", System.Data.DbType.Guid, string.IsNullOrEmpty(searchParams["prjid"]) ? Guid.Empty : new Guid(searchParams["prjid"])));

                            break;
                        }

                    // Follows the same four-branch rule as TimeSheetWorkLocationGroup, but returns
                    // work locations. Each branch also requires the location's group to equal
                    // @WorkLocationGroupId.
                    case SearchType.TimeSheetWorkLocation:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            sql.AppendFormat(" SELECT TOP {0} ", pageSize.ToString());
                            sql.Append("		a.WorkLocationId ");
                            sql.Append( "		, a.Name ");
                            sql.Append( " FROM ( ");
                            sql.Append( " SELECT DISTINCT wl.WorkLocationId ");
                            sql.Append( "		, wl.Name ");
                            sql.Append( " FROM	WorkLocations wl  WITH (NOLOCK) ");
                            sql.Append( " WHERE	wl.Deleted = 0x0 ");
                            sql.Append( "		AND EXISTS( ");
                            sql.Append( "					SELECT	TOP 1 1 ");
                            sql.Append( "					FROM	ProjectWorkDefaults pwd WITH (NOLOCK) ");
                            sql.Append( "					WHERE	pwd.ProjectId = @ProjectID ");
                            sql.Append( "						and pwd.AllLocations = 0x1 ");
                            sql.Append( "		) ");
                            sql.Append( "		AND  wl.WorkLocationGroupId = @WorkLocationGroupId ");
                            sql.Append( "		AND wl.Name LIKE N'%' + @SearchStr + '%' ");
                            sql.Append( " UNION ");
                            sql.Append( " SELECT DISTINCT wl.WorkLocationId ");
                            sql.Append( "		, wl.Name ");
                            sql.Append( " FROM	WorkLocations wl WITH (NOLOCK) ");
                            sql.Append( "		INNER JOIN ProjectLocations pl  WITH (NOLOCK) ON wl.WorkLocationId = pl.WorkLocationId ");
                            sql.Append( "		INNER JOIN ProjectWorkDefaults pwd WITH (NOLOCK) ON pwd.ProjectID = pl.ProjectID ");
                            sql.Append( " WHERE	wl.Deleted = 0x0 ");
                            sql.Append( "		AND pwd.AllLocations = 0x0 ");
                            sql.Append( "		AND pl.ProjectId = @ProjectID ");
                            sql.Append( "		AND PL.WorkLocationGroupId = @WorkLocationGroupId ");
                            sql.Append( "		AND wl.Name LIKE N'%' + @SearchStr + '%' ");
                            sql.Append( " UNION ");
                            sql.Append( " SELECT DISTINCT wl.WorkLocationId ");
                            sql.Append( "		, wl.Name ");
                            sql.Append( " FROM	WorkLocations wl WITH (NOLOCK) ");
                            sql.Append( " WHERE	wl.Deleted = 0x0 ");
                            sql.Append( "		AND EXISTS( ");
                            sql.Append( "					SELECT	TOP 1 1 ");
                            sql.Append( "					FROM	Engagement e WITH (NOLOCK) ");
                            sql.Append( "							INNER JOIN Request r  WITH (NOLOCK) ON r.EngagementId = e.EngagementId ");
                            sql.Append( "					WHERE 	e.Deleted = 0x0 ");
                            sql.Append( "							AND e.AllLocations = 0x1 ");
                            sql.Append( "							AND r.RequestId = @ProjectID ");
                            sql.Append( "			) ");
                            sql.Append( "		AND wl.WorkLocationGroupId = @WorkLocationGroupId ");
                            sql.Append( "		AND wl.Name LIKE N'%' + @SearchStr + '%' ");
                            sql.Append( " UNION ");
                            sql.Append( " SELECT DISTINCT wl.WorkLocationId ");
                            sql.Append( "		, wl.Name ");
                            sql.Append( " FROM	WorkLocations wl  WITH (NOLOCK) ");
                            sql.Append( "		INNER JOIN EngagementLocations el  WITH (NOLOCK) ON wl.WorkLocationId = el.WorkLocationId ");
                            sql.Append( "		INNER JOIN Request r  WITH (NOLOCK) ON el.EngagementId = r.EngagementId ");
                            sql.Append( " WHERE	wl.Deleted = 0x0 ");
                            sql.Append( "		AND EXISTS( ");
                            sql.Append( "					SELECT	TOP 1 1 ");
                            sql.Append( "					FROM	Engagement e WITH (NOLOCK) ");
                            sql.Append( "							INNER JOIN Request r  WITH (NOLOCK) ON r.EngagementId  = e.EngagementId ");
                            sql.Append( "					WHERE 	e.Deleted = 0x0 ");
                            sql.Append( "							AND e.AllLocations = 0x0 ");
                            sql.Append( "							AND r.RequestId = @ProjectID ");
                            sql.Append( "			) ");
                            sql.Append( "		AND r.RequestId =  @ProjectID ");
                            sql.Append( "		AND el.WorkLocationGroupId = @WorkLocationGroupId ");
                            sql.Append( "		AND wl.Name LIKE N'%' + @SearchStr + '%' ");
                            sql.Append( " ) a ");
                            sql.Append( " ORDER BY Name ");

                            parameters.Add(new CPDBParameter("@SearchStr", System.Data.DbType.String, searchFilter));
                            // "wlgid" and "prjid" must both be present; either may be empty, in
                            // which case Guid.Empty is sent.
                            parameters.Add(new CPDBParameter("@WorkLocationGroupID", System.Data.DbType.Guid, string.IsNullOrEmpty(searchParams["wlgid"]) ? Guid.Empty : new Guid(searchParams["wlgid"])));
                            parameters.Add(new CPDBParameter("@ProjectID", System.Data.DbType.Guid, string.IsNullOrEmpty(searchParams["prjid"]) ? Guid.Empty : new Guid(searchParams["prjid"])));

                            break;
                        }

                    // Follows the same four-branch rule for work code categories, but driven by
                    // the AllWorkCodes flags and the ProjectWorkCodes and EngagementWorkCodes
                    // tables instead of the location tables.
                    case SearchType.TimeSheetWorkCodeCategory:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            sql.AppendFormat(" SELECT TOP {0} ", pageSize.ToString());
                            sql.Append("		a.WorkCodeCategoryId ");
                            sql.Append( "		, a.Name ");
                            sql.Append( " FROM ( ");
                            sql.Append( " SELECT DISTINCT wcc.WorkCodeCategoryId ");
                            sql.Append( "		, wcc.Name ");
                            sql.Append( " FROM	WorkCodeCategories wcc WITH (NOLOCK)  ");
                            sql.Append( " WHERE	wcc.Deleted = 0x0 ");
                            sql.Append( "		AND EXISTS( ");
                            sql.Append( "					SELECT	TOP 1 1 ");
                            sql.Append( "					FROM	ProjectWorkDefaults pwd WITH (NOLOCK) ");
                            sql.Append( "					WHERE	pwd.ProjectId = @ProjectID ");
                            sql.Append( "						and pwd.AllWorkCodes = 0x1 ");
                            sql.Append( "		) ");
                            sql.Append( "		AND wcc.Name like N'%' + @SearchStr + '%' ");
                            sql.Append( " UNION ");
                            sql.Append( " SELECT DISTINCT wcc.WorkCodeCategoryId ");
                            sql.Append( "		, wcc.Name ");
                            sql.Append( " FROM	WorkCodeCategories wcc WITH (NOLOCK) ");
                            sql.Append( "		INNER JOIN ProjectWorkCodes pwc  WITH (NOLOCK) ON wcc.WorkCodeCategoryId = pwc.WorkCodeCategoryId ");
                            sql.Append( "		INNER JOIN ProjectWorkDefaults pwd WITH (NOLOCK) ON pwd.ProjectID = pwc.ProjectID ");
                            sql.Append( " WHERE	wcc.Deleted = 0x0 ");
                            sql.Append( "		AND pwd.AllWorkCodes = 0x0 ");
                            sql.Append( "		AND pwc.ProjectId = @ProjectID ");
                            sql.Append( "		AND wcc.Name like N'%' + @SearchStr + '%' ");
                            sql.Append( " UNION ");
                            sql.Append( " SELECT DISTINCT wcc.WorkCodeCategoryId ");
                            sql.Append( "		, wcc.Name ");
                            sql.Append( " FROM	WorkCodeCategories wcc WITH (NOLOCK) ");
                            sql.Append( " WHERE	wcc.Deleted = 0x0 ");
                            sql.Append( "		AND EXISTS( ");
                            sql.Append( "					SELECT	TOP 1 1 ");
                            sql.Append( "					FROM	Engagement e WITH (NOLOCK) ");
                            sql.Append( "							INNER JOIN Request r  WITH (NOLOCK) ON r.EngagementId  = e.EngagementId ");
                            sql.Append( "					WHERE 	e.Deleted = 0x0 ");
                            sql.Append( "							AND e.AllWorkCodes = 0x1 ");
                            sql.Append( "							AND r.RequestId = @ProjectID ");
                            sql.Append( "		)");
                            sql.Append( "		AND wcc.Name like N'%' + @SearchStr + '%' ");
                            sql.Append( " UNION ");
                            sql.Append( " SELECT DISTINCT wcc.WorkCodeCategoryId ");
                            sql.Append( "		, wcc.Name ");
                            sql.Append( " FROM	WorkCodeCategories wcc WITH (NOLOCK) ");
                            sql.Append( "		INNER JOIN EngagementWorkCodes ewc WITH (NOLOCK) ON wcc.WorkCodeCategoryId = ewc.WorkCodeCategoryId ");
                            sql.Append( "		INNER JOIN Request r  WITH (NOLOCK) ON ewc.EngagementId = r.EngagementId ");
                            sql.Append( " WHERE	wcc.Deleted = 0x0 ");
                            sql.Append( "		AND EXISTS( ");
                            sql.Append( "					SELECT	TOP 1 1 ");
                            sql.Append( "					FROM	Engagement e WITH (NOLOCK) ");
                            sql.Append( "							INNER JOIN Request r  WITH (NOLOCK) ON r.EngagementId  = e.EngagementId ");
                            sql.Append( "					WHERE 	e.Deleted = 0x0 ");
                            sql.Append( "							AND e.AllWorkCodes = 0x0 ");
                            sql.Append( "							AND r.RequestId = @ProjectID ");
                            sql.Append( "			) ");
                            sql.Append( "		AND r.RequestId = @ProjectID ");
                            sql.Append( "		AND wcc.Name like N'%' + @SearchStr + '%' ");
                            sql.Append( " ) a ");
                            sql.Append( " ORDER BY Name ");

                            parameters.Add(new CPDBParameter("@SearchStr", System.Data.DbType.String, searchFilter));
                            parameters.Add(new CPDBParameter("@ProjectID", System.Data.DbType.Guid, string.IsNullOrEmpty(searchParams["prjid"]) ? Guid.Empty : new Guid(searchParams["prjid"])));

                            break;
                        }

                    // Follows the category rule for work codes, adding a match on
                    // @WorkCodeCategoryID in every branch.
                    case SearchType.TimeSheetWorkCode:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            sql.AppendFormat(" SELECT TOP {0} ", pageSize.ToString());
                            sql.Append("		a.WorkCodeId");
                            sql.Append( "		, a.Name ");
                            sql.Append( " FROM ( ");
                            sql.Append( " SELECT DISTINCT wc.WorkCodeId ");
                            sql.Append( "		, wc.Name ");
                            sql.Append( " FROM	WorkCodes wc WITH (NOLOCK) ");
                            sql.Append( " WHERE	wc.Deleted = 0x0 ");
                            sql.Append( "		AND EXISTS( ");
                            sql.Append( "					SELECT	TOP 1 1 ");
                            sql.Append( "					FROM	ProjectWorkDefaults pwd WITH (NOLOCK) ");
                            sql.Append( "					WHERE	pwd.ProjectId = @ProjectID ");
                            sql.Append( "						and pwd.AllWorkCodes = 0x1 ");
                            sql.Append( "		) ");
                            sql.Append( "		AND wc.WorkCodeCategoryId = @WorkCodeCategoryID ");
                            sql.Append( "		AND wc.Name like N'%' + @SearchStr + '%' ");
                            sql.Append( " UNION ");
                            sql.Append( " SELECT DISTINCT wc.WorkCodeId ");
                            sql.Append( "		, wc.Name ");
                            sql.Append( " FROM	WorkCodes wc  WITH (NOLOCK) ");
                            sql.Append( "		INNER JOIN ProjectWorkCodes pwc  WITH (NOLOCK) ON wc.WorkCodeId = pwc.WorkCodeId ");
                            sql.Append( "		INNER JOIN ProjectWorkDefaults pwd WITH (NOLOCK) ON pwd.ProjectID = pwc.ProjectID ");
                            sql.Append( " WHERE	wc.Deleted = 0x0 ");
                            sql.Append( "		AND pwd.AllWorkCodes = 0x0 ");
                            sql.Append( "		AND pwc.ProjectId = @ProjectID ");
                            sql.Append( "		AND pwc.WorkCodeCategoryId =  @WorkCodeCategoryID ");
                            sql.Append( "		AND wc.Name like N'%' + @SearchStr + '%' ");
                            sql.Append( " UNION ");
                            sql.Append( " SELECT DISTINCT wc.WorkCodeId ");
                            sql.Append( "		, wc.Name  ");
                            sql.Append( " FROM	WorkCodes wc WITH (NOLOCK) ");
                            sql.Append( " WHERE	wc.Deleted = 0x0 ");
                            sql.Append( "		AND EXISTS(");
                            sql.Append( "					SELECT	TOP 1 1 ");
                            sql.Append( "					FROM	Engagement e WITH (NOLOCK) ");
                            sql.Append( "							INNER JOIN Request r  WITH (NOLOCK) ON r.EngagementId  = e.EngagementId  ");
                            sql.Append( "					WHERE 	e.Deleted = 0x0 ");
                            sql.Append( "							AND e.AllWorkCodes = 0x1 ");
                            sql.Append( "							AND r.RequestId = @ProjectID ");
                            sql.Append( "		)");
                            sql.Append( "		AND wc.WorkCodeCategoryId = @WorkCodeCategoryID ");
                            sql.Append( "		AND wc.Name like N'%' + @SearchStr + '%' ");
                            sql.Append( " UNION ");
                            sql.Append( " SELECT DISTINCT wc.WorkCodeId ");
                            sql.Append( "		, wc.Name ");
                            sql.Append( " FROM	WorkCodes wc WITH (NOLOCK) ");
                            sql.Append( "		INNER JOIN EngagementWorkCodes ewc WITH (NOLOCK) ON wc.WorkCodeId = EWC.WorkCodeId ");
                            sql.Append( "		INNER JOIN Request r  WITH (NOLOCK) ON ewc.EngagementId = r.EngagementId ");
                            sql.Append( " WHERE	wc.Deleted = 0x0 ");
                            sql.Append( "		AND EXISTS( ");
                            sql.Append( "					SELECT	TOP 1 1 ");
                            sql.Append( "					FROM	Engagement e WITH (NOLOCK) ");
                            sql.Append( "							INNER JOIN Request r  WITH (NOLOCK) ON r.EngagementId  = e.EngagementId ");
                            sql.Append( "					WHERE 	e.Deleted = 0x0 ");
                            sql.Append( "							AND e.AllWorkCodes = 0x0 ");
                            sql.Append( "							AND r.RequestId = @ProjectID ");
                            sql.Append( "		) ");
                            sql.Append( "		AND r.RequestId = @ProjectID ");
                            sql.Append("		AND ewc.WorkCodeCategoryId = @WorkCodeCategoryID ");
                            sql.Append( "		AND wc.Name like N'%' + @SearchStr + '%' ");
                            sql.Append( " ) a ");
                            sql.Append( " ORDER BY Name ");

                            parameters.Add(new CPDBParameter("@SearchStr", System.Data.DbType.String, searchFilter));
                            // "wccid" and "prjid" must both be present; an empty value sends
                            // Guid.Empty.
                            parameters.Add(new CPDBParameter("@WorkCodeCategoryId", System.Data.DbType.Guid, string.IsNullOrEmpty(searchParams["wccid"]) ? Guid.Empty : new Guid(searchParams["wccid"])));
                            parameters.Add(new CPDBParameter("@ProjectID", System.Data.DbType.Guid, string.IsNullOrEmpty(searchParams["prjid"]) ? Guid.Empty : new Guid(searchParams["prjid"])));

                            break;
                        }

                    // Lists non-deleted code details of one code type whose description contains
                    // the text. Three sources are combined: workgroup lookups for both workgroup
                    // ids, global-workgroup lookups for the global id, and system lookups with no
                    // workgroup filter. Each source only counts when its lookup table points at
                    // the 'Codedetail' table.
                    case SearchType.TimeSheetCodes:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // The UNION sits inside the derived table result, so TOP counts the
                            // combined rows and ORDER BY Description runs on the outer SELECT.
                            sql.AppendFormat("SELECT TOP {0} * FROM ( SELECT	C.Codedetail ", pageSize.ToString());
                            sql.Append( " 		, C.[Description] ");
                            sql.Append( " FROM	Codedetail C WITH (NOLOCK) ");
                            sql.Append( " 		INNER JOIN Workgrouplookup W WITH (NOLOCK) ON W.Code = C.Codetypesummary ");
                            sql.Append( " 		INNER JOIN TableName tn WITH (NOLOCK) ON W.Tableid = tn.TableId ");
                            sql.Append( " WHERE	W.Globalworkgroupid = @globalworkgroupid ");
                            sql.Append( " 		AND W.Workgroupid = @workgroupid ");
                            sql.Append( " 		AND C.Codetype = @codetype ");
                            sql.Append( " 		AND C.Deleted = 0x0 ");
                            sql.Append( " 		AND tn.Name = 'Codedetail' ");
                            sql.Append( "		AND C.[Description] like N'%' + @SearchStr + '%' ");
                            sql.Append( " UNION ");
                            sql.Append( " SELECT	C.Codedetail ");
                            sql.Append( " 		, C.[Description] ");
                            sql.Append( " FROM	Codedetail C WITH (NOLOCK) ");
                            sql.Append( " 		INNER JOIN Globalworkgrouplookup G WITH (NOLOCK) ON G.Code = C.Codetypesummary ");
                            sql.Append( " 		INNER JOIN TableName tn WITH (NOLOCK) ON G.Tableid = tn.TableId ");
                            sql.Append( " WHERE	G.Globalworkgroupid = @globalworkgroupid ");
                            sql.Append( " 		AND C.Codetype = @codetype ");
                            sql.Append( " 		AND tn.Name = 'Codedetail' ");
                            sql.Append( " 		AND C.Deleted = 0x0 ");
                            sql.Append( "		AND C.[Description] like N'%' + @SearchStr + '%' ");
                            sql.Append( " UNION ");
                            sql.Append( " SELECT	C.Codedetail ");
                            sql.Append( " 		, C.[Description] ");
                            sql.Append( " FROM	Codedetail C WITH (NOLOCK) ");
                            sql.Append( " 		INNER JOIN Systemlookup S WITH (NOLOCK) ON S.Code = C.Codetypesummary ");
                            sql.Append( " 		INNER JOIN TableName tn WITH (NOLOCK) ON S.Tableid = tn.TableId ");
                            sql.Append( " WHERE	C.Codetype = @codetype ");
                            sql.Append( " 		AND C.Deleted = 0x0 ");
                            sql.Append( " 		AND tn.Name = 'Codedetail' ");
                            sql.Append( "		AND C.[Description] like N'%' + @SearchStr + '%' ");
                            sql.Append( ") result ORDER BY Description ");

                            parameters.Add(new CPDBParameter("@SearchStr", System.Data.DbType.String, searchFilter));
                            // Empty "gwgid" and "wgid" values send Guid.Empty, and an empty "code"
                            // sends an empty string. All three keys must still be present.
                            parameters.Add(new CPDBParameter("@globalworkgroupid", DbType.Guid, string.IsNullOrEmpty(searchParams["gwgid"]) ? Guid.Empty : new Guid(searchParams["gwgid"])));
                            parameters.Add(new CPDBParameter("@workgroupid", DbType.Guid, string.IsNullOrEmpty(searchParams["wgid"]) ? Guid.Empty : new Guid(searchParams["wgid"])));
                            parameters.Add(new CPDBParameter("@codetype", DbType.String, string.IsNullOrEmpty(searchParams["code"]) ? string.Empty : searchParams["code"]));

                            break;
                        }
                    // From here on, CSLA branches leave sql empty and return the factory's list as
                    // searchResult. The (short) cast wraps large limits: max 40000 becomes 40001,
                    // which casts to -25535.
                    case SearchType.CampaignCustomer:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Passes the text without an added wildcard, so the factory decides
                            // how it matches.
                            searchResult = CustomerNameValueList.GetCampaignCustomersByInputLetter(rid, searchFilter, (short)pageSize);
                        }
                        break;

                    case SearchType.ParentCustomer:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Passes "customerId" as raw text along with a fixed 1; only the
                            // factory knows what that argument selects.
                            searchResult = ParentCustomerNameValueList.GetParentCustomers(searchParams["customerId"], rid, 1, searchFilter, (short)pageSize);
                        }
                        break;
                    case SearchType.Provinces:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Only the country and the text are passed, so no row limit is applied
                            // here.
                            searchResult = ProvinceNameValueList.GetProvinces(searchParams["countryId"], searchFilter);
                        }
                        break;
                    case SearchType.AccountManagers:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // The three manager lookups take only the text and the limit, so they
                            // are not scoped to rid.
                            searchResult = CustomerManagersNameValueList.GetAccountManagerByInputLetter(searchFilter, (short)pageSize);
                        }
                        break;
                    case SearchType.TeleMarketers:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            searchResult = CustomerManagersNameValueList.GetTelemarketersByInputLetter(searchFilter, (short)pageSize);
                        }
                        break;
                    case SearchType.SalesReps:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            searchResult = CustomerManagersNameValueList.GetSalesRepByInputLetter(searchFilter, (short)pageSize);
                        }
                        break;
                    case SearchType.ContactCustomer:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Scoped to rid like CampaignCustomer, through the contact-customer
                            // factory.
                            searchResult = CustomerNameValueList.GetContactCustomersByInputLetter(rid, searchFilter, (short)pageSize);
                        }
                        break;
                    // Lists dated products of one engagement whose product name or comment starts
                    // with the text. It can leave out the product being edited.
                    case SearchType.EngProdParentEP:
                        {
                            ServerSettingsInfo serverSettingsInfo = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            // The column aliased Name is the one shown in the dropdown, as given
                            // in columnNames.
                            sql.AppendFormat("Select TOP {0} ep.EngagementProductId, p.ProductName as Name, ep.ProductDate, ep.Comments ", pageSize.ToString());
                            sql.Append("From EngagementProduct ep  WITH (NOLOCK) inner join Product p  WITH (NOLOCK) on ep.ProductId=p.ProductId ");
                            // These conditions continue the ON clause of the inner join. For an
                            // inner join that filters the same way a WHERE clause would.
                            sql.Append("And ep.Deleted = 0x0 And ep.EngagementId = @EngagementId and ep.ProductDate is not null ");

                            // The "EngagementProductId" key must exist; the null check only skips
                            // the exclusion when the stored value is null. The same test guards
                            // the parameter below, so placeholder and parameter are always added
                            // together.
                            if (searchParams["EngagementProductId"] != null)
                            {
                                sql.Append("And ep.EngagementProductId <> @EngagementProductId ");
                            }

                            // Only the first 25 characters of the comment are compared. A prefix
                            // longer than 25 characters can therefore only match through the
                            // product name.
                            sql.Append("And (cast(ep.Comments as nvarchar(25)) Like @search + '%' or p.ProductName Like @search + '%') ");
                            sql.Append("Order By p.ProductName, ep.ProductDate ");

                            // The engagement id is bound as a string, so SQL Server converts it
                            // when comparing with ep.EngagementId.
                            parameters.Add(new CPDBParameter("@EngagementId", DbType.String, searchParams["EngagementId"]));
                            if (searchParams["EngagementProductId"] != null)
                            {
                                //Do not search for this EngagementProductId if when we are editing
                                parameters.Add(new CPDBParameter("@EngagementProductId", DbType.Guid, new Guid(searchParams["EngagementProductId"])));
                            }
                            parameters.Add(new CPDBParameter("@search", DbType.String, searchFilter));
                        }

                        break;
                    // Reads from the table-valued function FT_FundingSourceEntityList, which
                    // receives the entity type, language, ITD flag, user, a record cap and the
                    // text.
                    case SearchType.FundingSourceEntity:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            // The outer TOP uses pageSize, while the function gets its own cap in
                            // @MaxRecords.
                            sql.AppendFormat("SELECT TOP {0} EntityId, EntityName FROM dbo.[FT_FundingSourceEntityList](@EntityType, @Lang, @ITDFlag, @Rid, @MaxRecords, @SearchString) ORDER BY EntityName ", pageSize.ToString());
                            parameters.Add(new CPDBParameter("@EntityType", System.Data.DbType.String, searchParams["EntityType"]));
                            parameters.Add(new CPDBParameter("@Lang", System.Data.DbType.String, globalization.LangId));
                            // True only when CompanyProfile is exactly "ITD"; the comparison is
                            // case-sensitive.
                            parameters.Add(new CPDBParameter("@ITDFlag", System.Data.DbType.Boolean, globalization.CompanyProfile == "ITD"));
                            // rid is sent as its default hyphenated string form, not as a Guid.
                            parameters.Add(new CPDBParameter("@Rid", System.Data.DbType.String, rid.ToString()));
                            // Worked numbers: max 20 gives pageSize 21, so the outer query is TOP
                            // 21 and @MaxRecords is 22.
                            parameters.Add(new CPDBParameter("@MaxRecords", System.Data.DbType.Int32, pageSize + 1));
                            parameters.Add(new CPDBParameter("@SearchString", System.Data.DbType.String, searchFilter));

                        }
                        break;
                    // These four search types share one query. It lists licensed, non-deleted
                    // resources with a current workgroup membership in a workgroup that
                    // FT_GetAccessibleWorkGroups returns for @Rid, with the full name containing
                    // the text.
                    case SearchType.MarketingContact:
                    case SearchType.ProdResource:
                    case SearchType.InternalContact:
                    case SearchType.FundingSourceOwner:
                        {
                            ServerSettingsInfo serverSettingsInfo = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];
                            columnNames = new string[1];
                            columnNames[0] = "ResourceName";

                            sql.AppendFormat("SELECT TOP {0} r.ResourceId AS ResourceId, r.FullName as ResourceName ", pageSize.ToString());
                            sql.Append("    FROM   Resources r WITH (NOLOCK), ");
                            sql.Append("        workgroupmember wm WITH (NOLOCK) ");
                            sql.Append("    WHERE  wm.resourceId = r.resourceId ");
                            sql.Append("        AND wm.historical = 0 ");
                            sql.Append("        AND r.deleted = 0x0 ");
                            sql.Append("        AND R.Licensed = 0x1 ");
                            // Runs the access function once for each membership row. Only
                            // workgroups the function lists for @Rid let a resource through.
                            sql.Append("        AND (exists (SELECT top 1 f.accessible FROM dbo.FT_GetAccessibleWorkGroups(@Rid, 1, 2, 0, null ) f where f.WorkgroupId=WM.WorkgroupId)) ");
                            // With ESCAPE '|', a typed '|' before '%', '_' or '[' makes that
                            // character match literally. Without it, those characters act as
                            // wildcards.
                            sql.Append("        AND (r.FullName IS NOT NULL AND r.FullName LIKE  N'%' + @SearchString + '%' ESCAPE '|') ");
                            sql.Append("ORDER BY r.FullName");

                            parameters.Add(new CPDBParameter("@SearchString", System.Data.DbType.String, searchFilter));
                            parameters.Add(new CPDBParameter("@Rid", System.Data.DbType.String, rid.ToString()));

                        }
                        break;
                    // Lists fixed-fee entries of one engagement that are not schedule items and
                    // have no live schedule child, with a deliverable starting with the text.
                    case SearchType.EngFFParentFF:
                        {
                            ServerSettingsInfo serverSettingsInfo = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            // "FixedFeeId" must be a GUID. When it parses to Guid.Empty, no
                            // self-exclusion is added; otherwise the entry with that id is left
                            // out of its own parent list.
                            if (new Guid(searchParams["FixedFeeId"]) == new Guid("00000000-0000-0000-0000-000000000000"))
                            {
                                // ISNULL turns a null deliverable into an empty string, so rows
                                // without a deliverable still match an empty search.
                                sql.AppendFormat("Select TOP {0} F.FixedFeeId, F.Deliverable as Name, F.BillingDate From FixedFeeSchedule F  WITH (NOLOCK) ", pageSize.ToString());
                                sql.Append("Where F.Deleted = 0x0 And F.ScheduleItem = 0x0 And F.EngagementId = @engagementId ");
                                sql.Append("And ISNULL(F.Deliverable,'') Like @inputLetters + '%' ");
                                sql.Append("And NOT EXISTS(SELECT top 1 F2.Deleted FROM FixedFeeSchedule F2  WITH (NOLOCK) ");
                                sql.Append("Where F2.EngagementId = @engagementId And F2.ScheduleItem = 0x1 ");
                                sql.Append("And F2.ParentFixedFeeId = F.FixedFeeId AND F2.Deleted = 0x0) ");
                                sql.Append("Order By F.Deliverable, F.BillingDate ");
                            }
                            else
                            {
                                // Same query as above, plus F.FixedFeeId <> @FixedFeeId and an
                                // ESCAPE '|' clause on the LIKE.
                                sql.AppendFormat("Select TOP {0} F.FixedFeeId, F.Deliverable as Name, F.BillingDate From FixedFeeSchedule F  WITH (NOLOCK) ", pageSize.ToString());
                                sql.Append("Where F.Deleted = 0x0 And F.ScheduleItem = 0x0 And F.EngagementId = @engagementId ");
                                sql.Append("And F.FixedFeeId <> @FixedFeeId And ISNULL(F.Deliverable,'') Like @inputLetters + '%' ESCAPE '|' ");
                                sql.Append("And NOT EXISTS(SELECT top 1 F2.Deleted FROM FixedFeeSchedule F2  WITH (NOLOCK) ");
                                sql.Append("Where F2.EngagementId = @engagementId And F2.ScheduleItem = 0x1 And F2.ParentFixedFeeId = F.FixedFeeId AND F2.Deleted = 0x0) ");
                                sql.Append("Order By F.Deliverable, F.BillingDate ");

                            }

                            // Required key that must parse as a GUID. The query's @engagementId
                            // placeholder matches this parameter by name.
                            parameters.Add(new CPDBParameter("@EngagementId", System.Data.DbType.Guid, new Guid(searchParams["EngagementId"])));
                            parameters.Add(new CPDBParameter("@inputLetters", System.Data.DbType.String, searchFilter));

                            if (searchParams["FixedFeeId"] != null)
                            {
                                //Do not search for this ffid if when we are editing
                                parameters.Add(new CPDBParameter("@FixedFeeId", System.Data.DbType.Guid, new Guid(searchParams["FixedFeeId"])));
                            }
                        }
                        break;
                    case SearchType.EngSrvBillingOffice:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // The wildcard is appended here, so the factory receives a prefix
                            // pattern such as "ab%".
                            searchResult = BillingOfficesNameValueList.GetBillingOfficesWithoutAccessCheckByInputLetter(searchFilter + "%");
                        }
                        break;
                    case SearchType.BRBillingRole:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Needs a "BillingOfficeId" GUID; the typed text becomes a prefix
                            // pattern.
                            searchResult = BillingRolesNameValueList.GetBillingRolesProjectTeam(new Guid(searchParams["BillingOfficeId"]), searchFilter + "%");
                        }
                        break;
                    case SearchType.EngagementCustomer:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Uses the "ResourceId" value from the request, not rid, so both must
                            // be present in different cases.
                            searchResult = CustomerNameValueList.GetEngagementCustomersByInputLetter(new Guid(searchParams["ResourceId"]), searchFilter + "%", (short)pageSize);
                        }
                        break;
                    case SearchType.ProjectBudgetCustomer:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            searchResult = ProjectBudgetCustomerNameValueList.GetProjectBudgetCustomersByInputLetter(new Guid(searchParams["ResourceId"]), searchFilter + "%", (short)pageSize);
                        }
                        break;
                    case SearchType.EngagementBillingOffice:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            searchResult = BillingOfficesNameValueList.GetEngBillingOfficesByInputLetter(new Guid(searchParams["ResourceId"]), searchFilter + "%");
                        }
                        break;
                    // Lists employee resources, ResourceType 'E', that have the feature in
                    // "FeatureCode" either directly (ResourceFeature) or through a role
                    // (RoleFeature). They must also pass the customer and billing-office access
                    // checks, and their full name must start with the text.
                    case SearchType.EngagementManager:
                        {
                            ServerSettingsInfo serverSettingsInfo = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            sql.AppendFormat(" SELECT TOP {0} * FROM (SELECT R.ResourceId, ", pageSize.ToString());
                            sql.Append( " r.FullName as  Name ");
                            sql.Append( " FROM Resources R  WITH (NOLOCK) ");
                            sql.Append( " INNER JOIN WorkGroupMember WM  WITH (NOLOCK) ON R.ResourceId = WM.ResourceId AND WM.Historical = 0 ");
                            sql.Append( " INNER JOIN  ResourceFeature RF  WITH (NOLOCK) ON R.ResourceID = RF.ResourceID  ");
                            sql.Append( " INNER JOIN Workgroup W  WITH (NOLOCK) ON WM.WorkgroupId = W.WorkgroupId  ");
                            // CROSS APPLY calls the table function once per resource row. The
                            // f.Accessible test below keeps only customers the resource may
                            // access.
                            sql.Append( " CROSS APPLY FT_AccessCheckResourceToCustomer(R.ResourceId, @customerId) f ");
                            sql.Append( " WHERE R.ResourceType = 'E' AND R.FullName like @Name ESCAPE '|' ");
                            sql.Append( " AND R.Deleted=0x0 AND RF.FeatureCode =@featureCode  ");
                            sql.Append( " AND f.Accessible = 0x1  ");
                            // The third argument is a fixed 0; the result must be 1 for the
                            // billing office in "BillingOfficeId".
                            sql.Append( " AND dbo.F_AccessCheckBillingOffice(R.ResourceId, @boId, 0) = 0x1  ");
                            // UNION removes resources found by both the direct-feature and the
                            // role-feature branch, so each name appears once.
                            sql.Append( " UNION ");
                            sql.Append( " SELECT R.ResourceId, ");
                            sql.Append( " r.FullName AS Name ");
                            sql.Append( " FROM  Resources R  WITH (NOLOCK) ");
                            sql.Append( " INNER JOIN ResourceRole RR  WITH (NOLOCK) ON R.ResourceId = RR.ResourceId ");
                            sql.Append( " INNER JOIN RoleFeature ROF  WITH (NOLOCK) ON RR.RoleId =  ROF.RoleId ");
                            sql.Append( " INNER JOIN WorkgroupMember WM  WITH (NOLOCK) ON R.ResourceId=WM.ResourceId  AND WM.Historical=0 ");
                            sql.Append( " INNER JOIN Workgroup W  WITH (NOLOCK) ON WM.WorkgroupId = W.WorkgroupId  ");
                            sql.Append( " CROSS APPLY FT_AccessCheckResourceToCustomer(R.ResourceId, @customerId) f ");
                            sql.Append( " WHERE ROF.FeatureCode=@featureCode  AND R.ResourceType = 'E' ");
                            sql.Append( " AND R.FullName like @Name ESCAPE '|' ");
                            sql.Append( " AND f.Accessible = 0x1  ");
                            sql.Append( " AND dbo.F_AccessCheckBillingOffice(R.ResourceId, @boId, 0) = 0x1  ");
                            sql.Append(") result ORDER BY Name");
                            // A prefix pattern: "Sm" is sent as "Sm%". The ESCAPE '|' clause in
                            // the query applies to it.
                            parameters.Add(new CPDBParameter("@Name", System.Data.DbType.String, searchFilter + "%"));
                            parameters.Add(new CPDBParameter("@featureCode", DbType.String, searchParams["FeatureCode"]));
                            // "CustomerId" and "BillingOfficeId" must both be GUIDs, or
                            // FormatException is thrown.
                            parameters.Add(new CPDBParameter("@customerId", DbType.Guid, new Guid(searchParams["CustomerId"])));
                            parameters.Add(new CPDBParameter("@boId", DbType.Guid, new Guid(searchParams["BillingOfficeId"])));
                        }
                        break;
                    // Lists non-deleted engagements of one customer that have at least one
                    // non-deleted project. DISTINCT collapses the extra rows produced when an
                    // engagement has several projects.
                    case SearchType.WorkflowEngagements:
                        {
                            ServerSettingsInfo serverSettingsInfo = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            sql.AppendFormat(" SELECT DISTINCT TOP {0} e.EngagementId,e.FullName  ", pageSize.ToString());
                            sql.Append( " FROM Engagement e  WITH (NOLOCK) ");
                            sql.Append( " INNER JOIN project p  WITH (NOLOCK) ON p.EngagementId = e.EngagementId AND p.Deleted = 0 ");
                            sql.Append( " WHERE e.Deleted = 0 AND e.CustomerId=@CustomerId and e.FullName like @Name ESCAPE '|' ");
                            sql.Append( " ORDER BY e.FullName");
                            parameters.Add(new CPDBParameter("@CustomerId", DbType.Guid, new Guid(searchParams["customerId"])));
                            parameters.Add(new CPDBParameter("@Name", System.Data.DbType.String, searchFilter + "%"));
                        }
                        break;
                    // Lists non-deleted projects of one engagement, given by "engagementId", whose
                    // full name starts with the text.
                    case SearchType.WorkflowProjects:
                        {
                            ServerSettingsInfo serverSettingsInfo = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            sql.AppendFormat(" SELECT DISTINCT TOP {0} p.ProjectId, p.FullName  ", pageSize.ToString());
                            sql.Append( " FROM Project p  WITH (NOLOCK) ");
                            sql.Append( " WHERE p.Deleted = 0 AND p.EngagementId=@EngagementId and p.FullName like @Name ESCAPE '|' ");
                            sql.Append( " ORDER BY p.FullName");
                            parameters.Add(new CPDBParameter("@EngagementId", DbType.Guid, new Guid(searchParams["engagementId"])));
                            parameters.Add(new CPDBParameter("@Name", System.Data.DbType.String, searchFilter + "%"));
                        }
                        break;
                    case SearchType.WorkPerformedFor:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            searchResult = CustomerNameValueList.GetEngagementWorkPerformedForByInputLetter(new Guid(searchParams["ResourceId"]), searchFilter + "%", (short)pageSize);
                        }
                        break;
                    case SearchType.AssociatedEngagement:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Needs both "ResourceId" and "EngagementId" as GUIDs.
                            searchResult = EngagementsNameValueList.GetAssociatedEngagementsByInputLetter(new Guid(searchParams["ResourceId"]), new Guid(searchParams["EngagementId"]), searchFilter + "%", (short)pageSize);
                        }
                        break;
                    case SearchType.EngagementCostCenter:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Appends '%', while ProjectCostCenter and OpportunityCostCenter pass
                            // the same factory the raw text.
                            searchResult = CostCenterNameValueList.GetCostCenters(searchFilter + "%");
                        }
                        break;
                    // Lists employee resources with a current workgroup membership and the 'TA'
                    // feature, held through a role or directly, whose full name starts with the
                    // text. It leaves out the engagement's delegated alternate approver when that
                    // delegation flag is set.
                    case SearchType.EngagementTimeApprover:
                        {
                            ServerSettingsInfo serverSettingsInfo = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];
                            columnNames = new string[1];
                            columnNames[0] = "ResourceName";
                            sql.AppendFormat("SELECT TOP {0} r.ResourceId AS ResourceId, ", pageSize.ToString());
                            sql.Append( "       r.FullName AS ResourceName ");
                            // Comma joins with the conditions in WHERE act as inner joins. There
                            // is no DISTINCT, so a resource with several current memberships can
                            // appear more than once.
                            sql.Append( " FROM WorkgroupMember wm WITH (NOLOCK), Resources r WITH (NOLOCK) WHERE wm.Historical = 0 AND ");
                            sql.Append( "wm.ResourceId = r.ResourceId AND r.Deleted = 0x0 AND R.ResourceType = 'E' AND (exists (SELECT top 1 rf.FeatureCode FROM resourceRole rr WITH (NOLOCK), rolefeature rf WITH (NOLOCK) ");
                            sql.Append( "WHERE r.ResourceId=rr.ResourceId and rr.roleId = rf.roleID  AND rf.FeatureCode = 'TA') OR exists (SELECT top 1 FeatureCode FROM ResourceFeature rr WITH (NOLOCK) WHERE r.ResourceId=rr.ResourceId and rr.FeatureCode = 'TA')) ");
                            sql.Append( "AND r.FullName like @searchString ESCAPE '|'   ");
                            // The subquery yields the engagement's DelegateAltTimeApproverId only
                            // when AltTimeApproverDelegated is set, so that person is removed from
                            // the list.
                            sql.Append( "and r.Resourceid not in (select DelegateAltTimeApproverId ");
                            sql.Append( "from Engagement where EngagementID = @EngagementId ");
                            sql.Append( "and AltTimeApproverDelegated = 0x1) ");
                            // Sorted by name and then alternate name rather than by the displayed
                            // ResourceName.
                            sql.Append( "ORDER BY r.Name, r.AlternateName");
                            parameters.Add(new CPDBParameter("@SearchString", System.Data.DbType.String, searchFilter + "%"));
                            parameters.Add(new CPDBParameter("@EngagementId", DbType.Guid, new Guid(searchParams["EngagementId"])));
                        }
                        break;
                    // Same filters as EngagementTimeApprover, but leaves out
                    // DelegateTimeApproverId when TimeApprovalDelegated is set.
                    case SearchType.EngagementAltTimeApprover:
                        {
                            ServerSettingsInfo serverSettingsInfo = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];
                            columnNames = new string[1];
                            columnNames[0] = "ResourceName";
                            sql.AppendFormat("SELECT TOP {0} r.ResourceId AS ResourceId, ", pageSize.ToString());
                            sql.Append( "       r.FullName AS ResourceName ");
                            sql.Append("FROM WorkgroupMember wm WITH (NOLOCK), Resources r WITH (NOLOCK) WHERE wm.Historical = 0 AND ");
                            sql.Append("wm.ResourceId = r.ResourceId AND r.Deleted = 0x0 AND R.ResourceType = 'E' AND (exists (SELECT top 1 rf.FeatureCode FROM resourceRole rr WITH (NOLOCK), rolefeature rf WITH (NOLOCK) ");
                            sql.Append( "WHERE r.ResourceId=rr.ResourceId and rr.roleId = rf.roleID  AND rf.FeatureCode = 'TA') OR exists (SELECT top 1 FeatureCode FROM ResourceFeature rr WITH (NOLOCK) WHERE r.ResourceId=rr.ResourceId and rr.FeatureCode = 'TA')) ");
                            sql.Append( "AND r.FullName like @searchString ESCAPE '|' ");
                            sql.Append( "and r.Resourceid not in (select DelegateTimeApproverId ");
                            sql.Append( "from Engagement where EngagementID = @EngagementId ");
                            sql.Append( "and TimeApprovalDelegated = 0x1) ");
                            sql.Append( "ORDER BY r.Name, r.AlternateName");
                            parameters.Add(new CPDBParameter("@SearchString", System.Data.DbType.String, searchFilter + "%"));
                            parameters.Add(new CPDBParameter("@EngagementId", DbType.Guid, new Guid(searchParams["EngagementId"])));
                        }
                        break;
                    // Same shape as the time approver query, but requires the 'EA' feature and
                    // leaves out DelegateAltExpenseApproverid when ExpenseApprovalDelegated is
                    // set.
                    case SearchType.EngagementExpenseApprover:
                        {
                            ServerSettingsInfo serverSettingsInfo = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];
                            columnNames = new string[1];
                            columnNames[0] = "ResourceName";
                            sql.AppendFormat("SELECT TOP {0} r.ResourceId AS ResourceId, ", pageSize.ToString());
                            sql.Append( "       r.FullName AS ResourceName ");
                            sql.Append("FROM WorkgroupMember wm WITH (NOLOCK), Resources r WITH (NOLOCK) WHERE wm.Historical = 0 AND ");
                            sql.Append("wm.ResourceId = r.ResourceId AND r.Deleted = 0x0 AND R.ResourceType = 'E' AND (exists (SELECT top 1 rf.FeatureCode FROM resourceRole rr WITH (NOLOCK), rolefeature rf WITH (NOLOCK) ");
                            sql.Append( "WHERE r.ResourceId=rr.ResourceId and rr.roleId = rf.roleID  AND rf.FeatureCode = 'EA') OR exists (SELECT top 1 FeatureCode FROM ResourceFeature rr WITH (NOLOCK) WHERE r.ResourceId = rr.ResourceId and rr.FeatureCode = 'EA')) ");
                            sql.Append( "AND r.FullName like @searchString ESCAPE '|' ");
                            sql.Append( "and r.Resourceid not in (select DelegateAltExpenseApproverid ");
                            sql.Append( "from Engagement where EngagementID = @EngagementId ");
                            sql.Append( "and ExpenseApprovalDelegated = 0x1) ");
                            sql.Append(" ORDER BY r.Name, r.AlternateName");
                            parameters.Add(new CPDBParameter("@SearchString", System.Data.DbType.String, searchFilter + "%"));
                            parameters.Add(new CPDBParameter("@EngagementId", DbType.Guid, new Guid(searchParams["EngagementId"])));
                        }
                        break;
                    // Requires 'EA' and leaves out DelegateExpenseApproverid under the same
                    // ExpenseApprovalDelegated flag.
                    case SearchType.EngagementAltExpenseApprover:
                        {
                            ServerSettingsInfo serverSettingsInfo = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];
                            columnNames = new string[1];
                            columnNames[0] = "ResourceName";
                            sql.AppendFormat("SELECT TOP {0} r.ResourceId AS ResourceId, ", pageSize.ToString());
                            sql.Append( "       r.FullName AS ResourceName ");
                            sql.Append( "FROM WorkgroupMember wm WITH (NOLOCK), Resources r WITH (NOLOCK) WHERE wm.Historical = 0 AND ");
                            sql.Append( "wm.ResourceId = r.ResourceId AND r.Deleted = 0x0 AND R.ResourceType = 'E' AND (exists (SELECT top 1 rf.FeatureCode FROM resourceRole rr WITH (NOLOCK), rolefeature rf WITH (NOLOCK) ");
                            sql.Append( "WHERE r.ResourceId=rr.ResourceId and rr.roleId = rf.roleID  AND rf.FeatureCode = 'EA') OR exists (SELECT top 1 FeatureCode FROM ResourceFeature rr WITH (NOLOCK) WHERE r.ResourceId = rr.ResourceId and rr.FeatureCode = 'EA')) ");
                            sql.Append( "AND r.FullName like @searchString ESCAPE '|' ");
                            sql.Append( "and r.Resourceid not in (select DelegateExpenseApproverid ");
                            sql.Append( "from Engagement where EngagementID = @EngagementId ");
                            sql.Append( "and ExpenseApprovalDelegated = 0x1) ");
                            sql.Append( "ORDER BY r.Name, r.AlternateName ");
                            parameters.Add(new CPDBParameter("@SearchString", System.Data.DbType.String, searchFilter + "%"));
                            parameters.Add(new CPDBParameter("@EngagementId", DbType.Guid, new Guid(searchParams["EngagementId"])));
                        }
                        break;
                    // Same two-branch union as EngagementManager: a direct feature or a role
                    // feature, plus the customer and billing-office access checks. Results are
                    // ordered by ResourceName.
                    case SearchType.EngagementSecondLevelApprover:
                        {
                            ServerSettingsInfo serverSettingsInfo = (ServerSettingsInfo)Csla.ApplicationContext.GlobalContext["ServerSettingsInfo"];
                            columnNames = new string[1];
                            columnNames[0] = "ResourceName";
                            sql.AppendFormat(" SELECT TOP {0} * FROM (SELECT r.ResourceId AS ResourceId, ", pageSize.ToString());
                            sql.Append( "       r.FullName ResourceName ");
                            sql.Append( " FROM Resources R  WITH (NOLOCK) ");
                            sql.Append( " INNER JOIN WorkGroupMember WM  WITH (NOLOCK) ON R.ResourceId = WM.ResourceId AND WM.Historical = 0  ");
                            sql.Append( " INNER JOIN ResourceFeature RF  WITH (NOLOCK) ON R.ResourceID = RF.ResourceID ");
                            sql.Append( " INNER JOIN Workgroup W  WITH (NOLOCK) ON WM.WorkgroupId = W.WorkgroupId ");
                            sql.Append( " CROSS APPLY FT_AccessCheckResourceToCustomer(R.ResourceId, @customerId) f ");
                            sql.Append( " WHERE R.ResourceType = 'E' AND R.FullName like @Name ESCAPE '|' ");
                            sql.Append( " AND R.Deleted=0x0  AND RF.FeatureCode = @featureCode  ");
                            sql.Append( " AND f.Accessible = 0x1 AND dbo.F_AccessCheckBillingOffice(R.ResourceId, @boId, 0) = 0x1  ");
                            sql.Append( " UNION ");
                            sql.Append( " SELECT R.ResourceId, ");
                            sql.Append( "        r.FullName AS ResourceName ");
                            sql.Append( " FROM  Resources R  WITH (NOLOCK) ");
                            sql.Append( " INNER JOIN ResourceRole RR  WITH (NOLOCK) ON R.ResourceId = RR.ResourceId ");
                            // In this branch the feature test sits in the join, and the
                            // historical-membership test moves to WHERE; for inner joins both
                            // filter the same way.
                            sql.Append( " INNER JOIN RoleFeature ROF  WITH (NOLOCK) ON RR.RoleId = ROF.RoleId AND ROF.FeatureCode = @featureCode ");
                            sql.Append( " INNER JOIN WorkgroupMember WM  WITH (NOLOCK) ON R.ResourceId=WM.ResourceId   ");
                            sql.Append( " INNER JOIN  Workgroup W  WITH (NOLOCK) ON WM.WorkgroupId = W.WorkgroupId ");
                            sql.Append( " CROSS APPLY FT_AccessCheckResourceToCustomer(R.ResourceId, @customerId) f ");
                            sql.Append( " WHERE   WM.Historical=0 AND R.ResourceType = 'E' ");
                            sql.Append( " AND R.FullName like @Name ESCAPE '|' ");
                            sql.Append( " AND  f.Accessible = 0x1  ");
                            sql.Append( " AND dbo.F_AccessCheckBillingOffice(R.ResourceId, @boId, 0) = 0x1  ");
                            sql.Append( " ) results ORDER BY ResourceName");
                            parameters.Add(new CPDBParameter("@Name", System.Data.DbType.String, searchFilter + "%"));
                            parameters.Add(new CPDBParameter("@featureCode", DbType.String, searchParams["FeatureCode"]));
                            parameters.Add(new CPDBParameter("@customerId", DbType.Guid, new Guid(searchParams["CustomerId"])));
                            parameters.Add(new CPDBParameter("@boId", DbType.Guid, new Guid(searchParams["BillingOfficeId"])));
                        }
                        break;
                    case SearchType.ProductContact:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Passes a fixed 500 instead of pageSize, so "max" has no effect on
                            // this list.
                            searchResult = ResourceNameValueList.GetProductResourcesByInputLetter(searchFilter + "%", 500);
                        }
                        break;
                    case SearchType.BillingOfficeRoles:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            searchResult = RoleNameValueList.GetRoles(searchFilter + "%");
                        }
                        break;
                    case SearchType.RequestOriginatRequest:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // An empty "requestId" sends Guid.Empty. A null value throws
                            // NullReferenceException on .Length.
                            searchResult = ParentRequestsNameValueList.GetParentRequests(rid, searchParams["requestId"].Length == 0 ? Guid.Empty : new Guid(searchParams["requestId"]), searchFilter, (short)pageSize);
                        }
                        break;
                    // Builds a list of initiators with caption rows. A single match is returned
                    // alone. Otherwise a header from "contactCaption" comes first, and extra
                    // header and no-record rows are inserted where InitiatorType changes, as
                    // traced below.
                    case SearchType.RequestInitiator:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            NameValueListBase<Guid, InitiatorNameValueList.InitiatorResult> result = null;
                            List<InitiatorNameValueList.InitiatorResult> data = new List<InitiatorNameValueList.InitiatorResult>();
                            // The type of the item added last. It starts at 0 so that the first
                            // real item always counts as a change.
                            int contactType = 0;

                            // With no customer, the search covers everything the user may see, and
                            // the VPJ feature check decides how far that reaches. With a customer,
                            // only that customer's initiators are searched.
                            if (searchParams["customerId"].Length == 0)
                            {
                                result = InitiatorNameValueList.GetInitiatorsByInputLetter(CPFeatures.CheckFeature(rid.ToString(), "VPJ"), rid, searchFilter + "%", (short)pageSize);
                            }
                            else
                            {
                                result = InitiatorNameValueList.GetInitiatorsByCustomerAndInputLetter(rid, new Guid(searchParams["customerId"]), searchFilter + "%", (short)pageSize);
                            }

                            // Exactly one match is returned without captions. contactType stays 0
                            // here, so the trailing block at the end is skipped.
                            if (result.Count == 1)
                            {
                                data.Add(result[0].Value);
                            }
                            else
                            {
                                // This header row is added even when the list is empty. In that
                                // case it is the only row, because contactType stays 0 and nothing
                                // else is added.
                                data.Add(new InitiatorNameValueList.InitiatorResult("11111111-1111-1111-1111-111111111111", "-----  " + searchParams["contactCaption"] + "  -----", Guid.Empty, -99));

                                foreach (NameValueListBase<Guid, InitiatorNameValueList.InitiatorResult>.NameValuePair item in result)
                                {
                                    // A caption row is only added when the type changes, so a run
                                    // of items with the same type gets no more than one caption
                                    // before it.
                                    if (item.Value.InitiatorType != contactType)
                                    {
                                        // The first -1 item arrives with no -2 items before it. A
                                        // "norecordCaption" row follows the contact header, and a
                                        // "resourceCaption" header comes before the -1 items.
                                        // Trace for types [-1, -1]: contact header, no-record,
                                        // resource header, item, item.
                                        if (item.Value.InitiatorType == -1 & contactType == 0)
                                        {
                                            data.Add(new InitiatorNameValueList.InitiatorResult("00000000-0000-0000-0000-000000000000", searchParams["norecordCaption"], Guid.Empty, -99));
                                            data.Add(new InitiatorNameValueList.InitiatorResult("22222222-2222-2222-2222-222222222222", "-----  " + searchParams["resourceCaption"] + "  -----", Guid.Empty, -99));
                                        }
                                        else if (contactType == -2)
                                        {
                                            // -2 items have been listed and the type now changes,
                                            // so the resource header is placed before the new
                                            // group. Trace for [-2, -1]: contact header, item(-2),
                                            // resource header, item(-1).
                                            data.Add(new InitiatorNameValueList.InitiatorResult("22222222-2222-2222-2222-222222222222", "-----  " + searchParams["resourceCaption"] + "  -----", Guid.Empty, -99));
                                        }
                                        // Any other type, such as the first -2 item, only updates
                                        // contactType without inserting a caption.
                                        contactType = item.Value.InitiatorType;
                                    }
                                    data.Add(item.Value);
                                }
                            }
                            // Only -2 items were listed and no customer was given, so a resource
                            // header and a no-record row are added at the end. Trace for [-2, -2]:
                            // contact header, item, item, resource header, no-record.
                            if (contactType == -2 & string.IsNullOrEmpty(searchParams["customerId"]))
                            {
                                data.Add(new InitiatorNameValueList.InitiatorResult("22222222-2222-2222-2222-222222222222", "-----  " + searchParams["resourceCaption"] + "  -----", Guid.Empty, -99));
                                data.Add(new InitiatorNameValueList.InitiatorResult("33333333-3333-3333-3333-333333333333", searchParams["norecordCaption"], Guid.Empty, -99));
                            }
                            searchResult = data;
                        }
                        break;
                    case SearchType.RequestCustomer:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // "-2" is compared as text. For that initiator type the customer comes
                            // from the initiator's contact, which must be a GUID in "InitiatorId".
                            if (searchParams["InitiatorType"] == "-2")
                            {
                                searchResult = CustomerNameValueList.GetCustomerByContact(new Guid(searchParams["InitiatorId"]));
                            }
                            else if (searchParams["ProjectId"] == string.Empty)
                            {
                                // Reached only when "ProjectId" is exactly an empty string. A null
                                // value is not equal to string.Empty and goes to the else branch,
                                // where new Guid(null) throws.
                                searchResult = CustomerNameValueList.GetCustomersByInputLetter(rid, CPFeatures.CheckFeature(rid.ToString(), "VPJ"), searchFilter + "%", (short)pageSize);
                            }
                            else
                            {
                                // Once a project is chosen, the customer is looked up from it and
                                // the typed text is not used.
                                searchResult = CustomerNameValueList.GetCustomerByProject(new Guid(searchParams["ProjectId"]));
                            }
                        }
                        break;
                    // Wraps the user's engagements for one customer with a caption row before each
                    // run of the same EngagementType.
                    case SearchType.RequestEngagement:
                        {
                            List<EngagementNameValueList.EngagementResult> data = new List<EngagementNameValueList.EngagementResult>();
                            // Starts empty so the first engagement always triggers a caption.
                            string engagementtType = string.Empty;
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            foreach (NameValueListBase<Guid, EngagementNameValueList.EngagementResult>.NameValuePair item in EngagementNameValueList.GetByResource(CPFeatures.CheckFeature(rid.ToString(), "VPJ"), rid, new Guid(searchParams["CustomerId"]), searchFilter, (short)pageSize))
                            {
                                if (engagementtType != item.Value.EngagementType)
                                {
                                    // Type "1" gets the "engagementCaption" caption; every other
                                    // type gets "engagementsCaption". Trace for types ["1", "2",
                                    // "2"]: caption1, e1, caption2, e2, e3.
                                    if (item.Value.EngagementType == "1")
                                    {
                                        // Caption rows carry Guid.Empty as the id and empty type
                                        // and helpdesk values, so callers can tell them apart from
                                        // real engagements.
                                        data.Add(new EngagementNameValueList.EngagementResult(Guid.Empty, "-----  " + searchParams["engagementCaption"] + "  -----", string.Empty, Guid.Empty, Guid.Empty));
                                    }
                                    else
                                    {
                                        data.Add(new EngagementNameValueList.EngagementResult(Guid.Empty, "-----  " + searchParams["engagementsCaption"] + "  -----", string.Empty, Guid.Empty, Guid.Empty));
                                    }
                                    engagementtType = item.Value.EngagementType;
                                }
                                // Each engagement is copied into a new result object with the same
                                // five fields rather than added as the original value.
                                data.Add(new EngagementNameValueList.EngagementResult(item.Value.EngagementId, item.Value.Name, item.Value.EngagementType, item.Value.DefaultHelpdeskId, item.Value.AllowHDOverride));

                            }
                            searchResult = data;
                        }
                        break;

                    // "ui" equal to "G" uses the client-portal project lists. Any other value uses
                    // the internal lists, with the VPJ feature check for rid.
                    case SearchType.RequestProject:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            if (searchParams["ui"] == "G")
                            {
                                // An empty "EngagementId" falls back to the customer. Exactly
                                // string.Empty is required; null would go into the engagement
                                // branch and throw.
                                if (searchParams["EngagementId"] != string.Empty)
                                {
                                    searchResult = RequestClientPortalProjectsNameValueList.GetRequestClientPortalProjects(new Guid(searchParams["EngagementId"]), searchFilter + "%", (short)pageSize);
                                }
                                else
                                {
                                    searchResult = RequestClientPortalProjectsNameValueList.GetRequestClientPortalProjectsbyCustomer(new Guid(searchParams["CustomerId"]), searchFilter + "%", (short)pageSize);
                                }
                            }
                            else
                            {
                                // Priority order: engagement first, then customer, then all
                                // projects the user may see matching the prefix.
                                if (searchParams["EngagementId"] != string.Empty)
                                {
                                    searchResult = ProjectNameValueList.GetProjectsByEngagement(CPFeatures.CheckFeature(rid.ToString(), "VPJ"), rid, new Guid(searchParams["EngagementId"]), searchFilter + "%", (short)pageSize);
                                }
                                else if (searchParams["CustomerId"] != string.Empty)
                                {
                                    searchResult = ProjectNameValueList.GetProjectsByCustomerAndInputLetter(CPFeatures.CheckFeature(rid.ToString(), "VPJ"), rid, new Guid(searchParams["CustomerId"]), searchFilter + "%", (short)pageSize);
                                }
                                else
                                {
                                    searchResult = ProjectNameValueList.GetProjectsByInputLetter(CPFeatures.CheckFeature(rid.ToString(), "VPJ"), rid, searchFilter + "%", (short)pageSize);
                                }
                            }
                        }
                        break;
                    // Lists products with a caption row before each run of the same ProductType.
                    case SearchType.RequestProduct:
                        {
                            List<ProductNameValueList.ProductsResult> data = new List<ProductNameValueList.ProductsResult>();
                            string type = string.Empty;
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Convert.ToBoolean accepts "true" or "false" in any letter case and
                            // turns null into false; any other text throws FormatException.
                            foreach (NameValueListBase<Guid, ProductNameValueList.ProductsResult>.NameValuePair item in ProductNameValueList.GetProducts(Convert.ToBoolean(searchParams["SLArequired"]), Convert.ToBoolean(searchParams["TrackSLA"]), new Guid(searchParams["EngagementId"]), searchParams["RequestType"], searchFilter, (short)pageSize))
                            {
                                if (type != item.Value.ProductType)
                                {
                                    // Type "1" gets "SLAproductCaption" and every other type gets
                                    // "nonSLAproductCaption". Trace for types ["1", "0"]: caption,
                                    // p1, caption, p2.
                                    if ("1" == item.Value.ProductType)
                                    {
                                        data.Add(new ProductNameValueList.ProductsResult(Guid.Empty, "-----  " + searchParams["SLAproductCaption"] + "  -----", string.Empty));
                                    }
                                    else
                                    {
                                        data.Add(new ProductNameValueList.ProductsResult(Guid.Empty, "-----  " + searchParams["nonSLAproductCaption"] + "  -----", string.Empty));
                                    }
                                    type = item.Value.ProductType;
                                }
                                data.Add(new ProductNameValueList.ProductsResult(item.Value.ProductId, item.Value.ProductName, item.Value.ProductType));

                            }
                            searchResult = data;
                        }
                        break;
                    // Loads every priority for the customer, engagement and product, then filters
                    // in memory. A caption row is added whenever NoSla changes.
                    case SearchType.RequestPriority:
                        {
                            NameValueListBase<Guid, PriorityNameValueList.PriorityResult> result = null;
                            List<PriorityNameValueList.PriorityResult> data = new List<PriorityNameValueList.PriorityResult>();
                            // Starts at -1 so the first priority always gets a caption, whatever
                            // its NoSla value.
                            int sla = -1;
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Each Boolean flag is turned into a byte: "true" gives 1 and "false"
                            // gives 0.
                            result = PriorityNameValueList.GetPriority(new Guid(searchParams["CustomerId"]), new Guid(searchParams["EngagementId"]), new Guid(searchParams["ProductId"]), rid, searchParams["RequestType"], Convert.ToByte(Convert.ToBoolean(searchParams["TrackSLA"])), Convert.ToByte(Convert.ToBoolean(searchParams["SLArequired"])));
                            // pageSize - 1 == 0 means "max" was 0. Together with an empty text
                            // this returns every priority unfiltered. For example, max "0" with
                            // empty criteria lists all; max "0" with text "hi" takes the else path
                            // with Take(1).
                            if (pageSize - 1 == 0 && searchFilter.Length == 0)
                            {
                                foreach (NameValueListBase<Guid, PriorityNameValueList.PriorityResult>.NameValuePair item in result)
                                {
                                    if (sla != item.Value.NoSla)
                                    {
                                        if (item.Value.NoSla == 0)
                                        {
                                            // NoSla 0 gets the "SLArequestPriority" caption and
                                            // any other value gets "RequestPriority". Caption rows
                                            // carry Guid.Empty and NoSla 1.
                                            data.Add(new PriorityNameValueList.PriorityResult(Guid.Empty, "-----  " + searchParams["SLArequestPriority"] + "  -----", 1));
                                        }
                                        else
                                        {
                                            data.Add(new PriorityNameValueList.PriorityResult(Guid.Empty, "-----  " + searchParams["RequestPriority"] + "  -----", 1));
                                        }
                                        sla = item.Value.NoSla;
                                    }
                                    data.Add(new PriorityNameValueList.PriorityResult(item.Value.Code, item.Value.Description, item.Value.NoSla));
                                }
                            }
                            else
                            {
                                // Matches case-insensitively by lowering both strings, and keeps
                                // the first pageSize matches before captions are added, so
                                // captions don't count toward the cap. For example, max 5 keeps up
                                // to 6 priorities plus their captions.
                                foreach (NameValueListBase<Guid, PriorityNameValueList.PriorityResult>.NameValuePair item in result.Where(record => record.Value.Description.ToLower().Contains(searchFilter.ToLower())).Take(pageSize))
                                {
                                    if (sla != item.Value.NoSla)
                                    {
                                        if (item.Value.NoSla == 0)
                                        {
                                            data.Add(new PriorityNameValueList.PriorityResult(Guid.Empty, "-----  " + searchParams["SLArequestPriority"] + "  -----", 1));
                                        }
                                        else
                                        {
                                            data.Add(new PriorityNameValueList.PriorityResult(Guid.Empty, "-----  " + searchParams["RequestPriority"] + "  -----", 1));
                                        }
                                        sla = item.Value.NoSla;
                                    }
                                    data.Add(new PriorityNameValueList.PriorityResult(item.Value.Code, item.Value.Description, item.Value.NoSla));
                                }
                            }
                            searchResult = data;
                        }
                        break;
                    // Loads the categories, then filters and caps them in memory the same way as
                    // RequestPriority, without caption rows.
                    case SearchType.RequestCategory:
                        {
                            WorkgroupMemberInfo workgroupMemberInfo = WorkgroupMemberInfo.GetWorkgroupMemberInfo(rid);
                            CategoryNameValueList data;
                            List<NameValueListBase<Guid, string>.NameValuePair> results = new List<NameValueListBase<Guid, string>.NameValuePair>();
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // "PR" in any letter case loads the categories of rid's global and
                            // local workgroups. Other request types load categories by type code.
                            if (string.Compare(searchParams["RequestType"], "PR", true) == 0)
                            {
                                data = CategoryNameValueList.GetCategories(workgroupMemberInfo.GlobalWorkgroupId, workgroupMemberInfo.WorkgroupId);
                            }
                            else
                            {
                                data = CategoryNameValueList.GetCategories(searchParams["RequestType"]);
                            }

                            // max 0 with empty text returns every category; otherwise the
                            // case-insensitive contains filter and Take(pageSize) apply.
                            if (pageSize - 1 == 0 && searchFilter.Length == 0)
                            {
                                foreach (NameValueListBase<Guid, string>.NameValuePair item in data)
                                {
                                    results.Add(item);
                                }
                            }
                            else
                            {
                                foreach (NameValueListBase<Guid, string>.NameValuePair item in data.Where(record => record.Value.ToLower().Contains(searchFilter.ToLower())).Take(pageSize))
                                {
                                    results.Add(item);
                                }

                            }
                            searchResult = results;
                        }
                        break;
                    case SearchType.RequestSubCategory:
                        {
                            SubCategoryNameValueList data;
                            List<NameValueListBase<Guid, string>.NameValuePair> results = new List<NameValueListBase<Guid, string>.NameValuePair>();
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // "CategoryId" must be a GUID. The filtering that follows uses the
                            // same rule as RequestCategory.
                            data = SubCategoryNameValueList.GetSubCategories(new Guid(searchParams["CategoryId"]));
                            if (pageSize - 1 == 0 && searchFilter.Length == 0)
                            {

                                foreach (NameValueListBase<Guid, string>.NameValuePair item in data)
                                {
                                    results.Add(item);
                                }
                            }
                            else
                            {
                                foreach (NameValueListBase<Guid, string>.NameValuePair item in data.Where(record => record.Value.ToLower().Contains(searchFilter.ToLower())).Take(pageSize))
                                {
                                    results.Add(item);
                                }

                            }
                            searchResult = results;
                        }
                        break;
                    case SearchType.RequestSupportDesk:
                        {
                            HelpdeskNameValueList data;
                            List<NameValueListBase<Guid, string>.NameValuePair> results = new List<NameValueListBase<Guid, string>.NameValuePair>();
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Loads rid's helpdesks with an empty filter, then narrows them in
                            // memory using the same max-0 and contains rule.
                            data = HelpdeskNameValueList.GetHelpdesks(rid, string.Empty);

                            if (pageSize - 1 == 0 && searchFilter.Length == 0)
                            {

                                foreach (NameValueListBase<Guid, string>.NameValuePair item in data)
                                {
                                    results.Add(item);
                                }
                            }
                            else
                            {
                                foreach (NameValueListBase<Guid, string>.NameValuePair item in data.Where(record => record.Value.ToLower().Contains(searchFilter.ToLower())).Take(pageSize))
                                {
                                    results.Add(item);
                                }

                            }
                            searchResult = results;
                        }
                        break;

                    // Three search types share one factory call that lists resources matching the
                    // text as a prefix.
                    case SearchType.WFApprovalStepReassign:
                    case SearchType.RequestResponsible:
                    case SearchType.AdvanceResource:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            searchResult = ResourceNameValueList.GetResourcesByInputLetter(searchFilter + "%", (short)pageSize);
                        }
                        break;
                    // Lists assignees for a request with caption rows. No match gives a single
                    // placeholder row, and one match is returned alone. Otherwise a
                    // "resourceCaption" header comes first, followed by queue captions where
                    // ResourceType changes, as traced below.
                    case SearchType.RequestAssignment:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // The resource type passed to the factory comes from the UsersToPlan
                            // member of the ResourceType enumeration.
                            int ttp = (int)CPEnumerations.ResourceType.UsersToPlan;
                            // Holds the type of the item added last. It starts at "0" so the first
                            // real item always counts as a change.
                            string type = "0";
                            NameValueListBase<Guid, AssignmentNameValueList.AssignmentResult> result = null;
                            List<AssignmentNameValueList.AssignmentResult> data = new List<AssignmentNameValueList.AssignmentResult>();
                            // These two lines write back into the caller's dictionary. An empty
                            // RequestId or ProjectId becomes the all-zero GUID string, so callers
                            // see the changed values after this call returns.
                            if (searchParams["RequestId"] == string.Empty)
                            {
                                searchParams["RequestId"] = "00000000-0000-0000-0000-000000000000";
                            }
                            if (searchParams["ProjectId"] == string.Empty)
                            {
                                searchParams["ProjectId"] = "00000000-0000-0000-0000-000000000000";
                            }
                            // "HelpDeskId" is not defaulted the same way and must be a GUID.
                            result = AssignmentNameValueList.GetAssignments(rid, new Guid(searchParams["RequestId"]), new Guid(searchParams["HelpDeskId"]), new Guid(searchParams["ProjectId"]), ttp, searchFilter + "%", (short)pageSize);
                            // With no matches, a single row with an empty name and type "-99" is
                            // returned. type stays "0", so the trailing block adds nothing.
                            if (result.Count == 0)
                            {
                                data.Add(new AssignmentNameValueList.AssignmentResult("00000000-0000-0000-0000-000000000000", "", "-99"));
                            }
                            else if (result.Count == 1)
                            {
                                data.Add(result[0].Value);
                            }
                            else
                            {
                                // Trace for types ["-1", "-2"]: resource header, item(-1), queue
                                // header, item(-2). The first item only sets type, and the second
                                // sees type "-1" and adds the queue header.
                                data.Add(new AssignmentNameValueList.AssignmentResult("11111111-1111-1111-1111-111111111111", "-----  " + searchParams["resourceCaption"] + "  -----", "-99"));
                                foreach (NameValueListBase<Guid, AssignmentNameValueList.AssignmentResult>.NameValuePair item in result)
                                {
                                    if (item.Value.ResourceType != type)
                                    {
                                        // A "-2" item arrives while type is still "0", which means
                                        // no "-1" items came before it. A "norecordCaption" row
                                        // goes under the resource header, followed by the queue
                                        // header. Trace for ["-2"]: resource header, no-record,
                                        // queue header, item.
                                        if (item.Value.ResourceType == "-2" & type == "0")
                                        {
                                            data.Add(new AssignmentNameValueList.AssignmentResult("00000000-0000-0000-0000-000000000000", searchParams["norecordCaption"], "-99"));
                                            data.Add(new AssignmentNameValueList.AssignmentResult("22222222-2222-2222-2222-222222222222", "-----  " + searchParams["queueCaption"] + "  -----", "-99"));
                                        }
                                        else if (type == "-1")
                                        {
                                            data.Add(new AssignmentNameValueList.AssignmentResult("22222222-2222-2222-2222-222222222222", "-----  " + searchParams["queueCaption"] + "  -----", "-99"));
                                        }
                                        type = item.Value.ResourceType;
                                    }
                                    data.Add(item.Value);
                                }
                            }
                            // The list ended on "-1" items, so an empty queue section is added.
                            // This also covers the single-match case when that one item's type is
                            // "-1"? No: type is only changed inside the loop, so after one match
                            // type is still "0" and nothing is added. Trace for ["-1", "-1"]:
                            // resource header, item, item, queue header, no-record.
                            if (type == "-1")
                            {
                                data.Add(new AssignmentNameValueList.AssignmentResult("22222222-2222-2222-2222-222222222222", "-----  " + searchParams["queueCaption"] + "  -----", "-99"));
                                data.Add(new AssignmentNameValueList.AssignmentResult("33333333-3333-3333-3333-333333333333", searchParams["norecordCaption"], "-99"));
                            }
                            searchResult = data;
                        }
                        break;
                    case SearchType.RequestResource:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // An exactly empty "WorkgroupId" searches all planned resources;
                            // otherwise the search is limited to that workgroup, whose id must be
                            // a GUID.
                            if (searchParams["WorkgroupId"] == string.Empty)
                            {
                                searchResult = ResourceNameValueList.GetPlannedResourcesByInputLetter(searchFilter + "%", (short)pageSize);
                            }
                            else
                            {
                                searchResult = ResourceNameValueList.GetPlannedResourcesByWorkGroupAndInputLetter(new Guid(searchParams["WorkgroupId"]), searchFilter + "%", (short)pageSize);
                            }
                        }
                        break;
                    case SearchType.RequestWorkgroup:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            // When IsNullOrEmptyOrEmptyGuid is true, workgroups are searched by
                            // prefix. Otherwise the named resource's workgroup is returned and the
                            // typed text is not used.
                            if (searchParams["ResourceId"].IsNullOrEmptyOrEmptyGuid())
                                searchResult = WorkgroupNameValueList.GetWorkgroupsByInputLetter(searchFilter + "%", (short)pageSize);
                            else
                                searchResult = WorkgroupNameValueList.GetResourceWorkgroup(new Guid(searchParams["ResourceId"]));
                        }
                        break;
                    case SearchType.ProjectFPBillingOffice:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Empty TaskId or ProjectId values send Guid.Empty. "SubProject"
                            // counts as true only when it is exactly "True", so "true" gives
                            // false.
                            searchResult = ProjectFiscalOfficeNameValueList.GetProjectFiscalOffice(searchParams["TaskId"].Length > 0 ? new Guid(searchParams["TaskId"]) : Guid.Empty, searchParams["ProjectId"].Length > 0 ? new Guid(searchParams["ProjectId"]) : Guid.Empty, searchParams["SubProject"] == "True", searchFilter, Guid.Empty);
                        }
                        break;
                    case SearchType.ProjectCostCenter:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Passes the raw text, while EngagementCostCenter appends '%' for the
                            // same factory.
                            searchResult = CostCenterNameValueList.GetCostCenters(searchFilter);
                        }
                        break;

                    // Three search types share the billing offices visible to rid, filtered by the
                    // raw text.
                    case SearchType.CustomerBillingOffice:
                    case SearchType.ProjBillingOffice:
                    case SearchType.ProjectTeamBillingOffice:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            searchResult = BillingOfficesNameValueList.GetBillingOfficesByInputLetter(rid, searchFilter);
                        }
                        break;
                    case SearchType.ProjectTeamBillingRole:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // The billing office comes from "DropDownBillingOffice", which must be
                            // a GUID.
                            searchResult = BillingRolesNameValueList.GetBillingRolesProjectTeam(new Guid(searchParams["DropDownBillingOffice"]), searchFilter);
                        }
                        break;
                    case SearchType.BudgetBillingRole:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Needs "DropDownBillingOffice" and "EngagementId" as GUIDs.
                            searchResult = BillingRolesNameValueList.GetBillingRolesBudget(new Guid(searchParams["DropDownBillingOffice"]), new Guid(searchParams["EngagementId"]), searchFilter);
                        }
                        break;
                    // Shows three columns per row: deliverable name, date and amount. The list is
                    // read for the budget in "BudgetId".
                    case SearchType.BudgetFixedFeeList:
                        {
                            useCSLA = true;
                            columnNames = new string[3];
                            columnNames[0] = "DeliverableName";
                            columnNames[1] = "BudgetFixedFeeDate";
                            columnNames[2] = "DeliverableAmount";
                            searchResult = BudgetFixedFeeNameValueList.GetList(new Guid(searchParams["BudgetId"]), searchFilter + "%");
                        }
                        break;
                    case SearchType.OpportunitySalesRep:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // An empty "CompanyId" or "BillingOfficeId" sends Guid.Empty, so both
                            // keys must exist but may be blank.
                            searchResult = OpportunityRepresentativeNameValueList.GetList(searchParams["CompanyId"].Length > 0 ? new Guid(searchParams["CompanyId"]) : Guid.Empty, searchParams["BillingOfficeId"].Length > 0 ? new Guid(searchParams["BillingOfficeId"]) : Guid.Empty, searchFilter, (short)pageSize);
                        }
                        break;
                    case SearchType.OpportunityContact:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Blank ResourceId or CustomerId values send Guid.Empty; the text
                            // becomes a prefix pattern.
                            searchResult = ContactNameValueList.GetAvailableContactsByInputLetter(searchParams["ResourceId"].Length > 0 ? new Guid(searchParams["ResourceId"]) : Guid.Empty, searchParams["CustomerId"].Length > 0 ? new Guid(searchParams["CustomerId"]) : Guid.Empty, searchFilter + "%", (short)pageSize);
                        }
                        break;
                    case SearchType.OpportunityBillingOffice:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            // "CurrencyId" is passed as raw text, and a blank "SalesRepId" sends
                            // Guid.Empty.
                            searchResult = OpportunityBillingOfficeNameValueList.GetList(rid, searchParams["SalesRepId"].Length > 0 ? new Guid(searchParams["SalesRepId"]) : Guid.Empty, searchParams["CurrencyId"], searchFilter);
                        }
                        break;
                    case SearchType.OpportunityRequestId:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            // Note the argument order here: text, limit, then the resource id,
                            // which is Guid.Empty when blank.
                            searchResult = RequestNumberNameValueList.GetList(searchFilter, (short)pageSize, searchParams["ResourceId"].Length > 0 ? new Guid(searchParams["ResourceId"]) : Guid.Empty);
                        }
                        break;
                    case SearchType.OpportunityFPBillingOffice:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            searchResult = BillingOfficesNameValueList.GetOpportunityFPBillingOffices(searchFilter);
                        }
                        break;
                    case SearchType.OpportunityCostCenter:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            searchResult = CostCenterNameValueList.GetCostCenters(searchFilter);
                        }
                        break;
                    case SearchType.OpportunityServiceBillingOffice:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            searchResult = BillingOfficesNameValueList.GetOpportunityServiceBillingOffices(rid, searchParams["SalesRepId"].Length > 0 ? new Guid(searchParams["SalesRepId"]) : Guid.Empty, searchFilter);
                        }
                        break;
                    case SearchType.OpportunityServiceResource:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Passes the literal "TTP" with the raw text and no row limit.
                            searchResult = ResourcesNameValueList.GetResources("TTP", searchFilter);
                        }
                        break;
                    case SearchType.ResourceRequestRequestedResource:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Passes pageSize as an int without the short cast used by most other
                            // factories.
                            searchResult = ResourceNameValueList.GetRequestedResourcesByInputLetter(searchFilter + "%", pageSize);
                        }
                        break;
                    case SearchType.ResourceRequestInitiator:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            searchResult = ResourceNameValueList.GetEngagementInternalContactsByInputLetter(searchFilter + "%", pageSize);
                        }
                        break;
                    case SearchType.ResourceRequestResourceManager:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Needs "RequestId" as a GUID; the text is matched as a prefix.
                            searchResult = ResourceRequestRMManagerNameValueList.GetList(searchFilter + "%", new Guid(searchParams["RequestId"]));
                        }
                        break;
                    case SearchType.ResourceRequestResourceManagerByWGId:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Same list, but scoped by the workgroup in "WorkgroupId" instead of a
                            // request.
                            searchResult = ResourceRequestRMManagerNameValueList.GetRMManagerByWGId(searchFilter + "%", new Guid(searchParams["WorkgroupId"]));
                        }
                        break;
                    case SearchType.ResourceRequestAssignedResource:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            searchResult = ResourcesNameValueList.GetResources("TTP", searchFilter);
                        }
                        break;
                    case SearchType.ResourceRequestBillingOffice:
                        // A case-insensitive "TSK" request level uses a direct query. Any other
                        // level uses the engagement billing-office factory with the lowercase
                        // "resourceid" key.
                        if ("TSK".Equals(searchParams["requestlevel"], StringComparison.InvariantCultureIgnoreCase))
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Lists billing offices that own at least one active, not-request-only
                            // billing role rated on the engagement, with descriptions starting
                            // with the text. There is no TOP, so every match comes back.
                            sql.Append("SELECT DISTINCT bo.BillingOfficeId, bo.[Description] Name ");
                            sql.Append("FROM BillingOffice bo WITH (NOLOCK) ");
                            sql.Append("WHERE EXISTS(SELECT TOP 1 1 ");
                            sql.Append("             FROM BillingRatesEffectiveDates bred WITH (NOLOCK) ");
                            sql.Append("			 INNER JOIN BillingRole br WITH (NOLOCK) ON bred.BillingRoleId = br.BillingRoleId ");
                            sql.Append("			 WHERE bred.EngagementId = @EngagementId ");
                            sql.Append("				AND bred.Active = 0x01 ");
                            sql.Append("				AND bred.RequestOnly = 0x00 ");
                            sql.Append("				AND br.BillingOfficeId = bo.BillingOfficeId) ");
                            sql.Append("  AND bo.[Description] LIKE @SearchString + '%' ");
                            sql.Append("ORDER BY bo.[Description]; ");

                            // A blank "engagementid" sends Guid.Empty, and the key is read in
                            // lower case here.
                            parameters.Add(new CPDBParameter("@EngagementId", System.Data.DbType.Guid, string.IsNullOrEmpty(searchParams["engagementid"]) ? Guid.Empty : new Guid(searchParams["engagementid"])));
                            parameters.Add(new CPDBParameter("@SearchString", System.Data.DbType.String, searchFilter));
                        }
                        else
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            searchResult = BillingOfficesNameValueList.GetEngBillingOfficesByInputLetter(new Guid(searchParams["resourceid"]), searchFilter + "%");
                        }
                        break;

                    // These four expense cases have no braces; each ends at its own break. A blank
                    // project id sends Guid.Empty.
                    case SearchType.ExpenseWorklocationGroup:
                        useCSLA = true;
                        columnNames = new string[1];
                        columnNames[0] = "Name";
                        searchResult = WorkLocationGroupNameValueList.GetWorkLocationGroupsForExpense(searchParams["ProjectId"].Length > 0 ? new Guid(searchParams["ProjectId"]) : Guid.Empty, searchFilter);
                        break;
                    case SearchType.ExpenseWorklocation:
                        useCSLA = true;
                        columnNames = new string[1];
                        columnNames[0] = "Name";
                        // Both the project and the default work location group may be blank, and
                        // each blank value becomes Guid.Empty.
                        searchResult = WorkLocationNameValueList.GetWorkLocationForExpense(searchParams["ProjectId"].Length > 0 ? new Guid(searchParams["ProjectId"]) : Guid.Empty, searchParams["defWorklocationGroupId"].Length > 0 ? new Guid(searchParams["defWorklocationGroupId"]) : Guid.Empty, searchFilter);
                        break;
                    case SearchType.ExpenseWorkCodeCategory:
                        useCSLA = true;
                        columnNames = new string[1];
                        columnNames[0] = "Name";
                        searchResult = WorkCodeCategoriesNameValueList.GetWorkCodeCategoriesForExpense(searchParams["ProjectId"].Length > 0 ? new Guid(searchParams["ProjectId"]) : Guid.Empty, searchFilter);
                        break;
                    case SearchType.ExpenseWorkCode:
                        useCSLA = true;
                        columnNames = new string[1];
                        columnNames[0] = "Name";
                        // Both the project and the default work code category may be blank, and
                        // each blank value becomes Guid.Empty.
                        searchResult = WorkCodesNameValueList.GetWorkCodesForExpense(searchParams["ProjectId"].Length > 0 ? new Guid(searchParams["ProjectId"]) : Guid.Empty, searchParams["defWorkCodeCategoryID"].Length > 0 ? new Guid(searchParams["defWorkCodeCategoryID"]) : Guid.Empty, searchFilter);
                        break;

                    case SearchType.ExpenseCategory:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Without the "AllCategories" key the flag is true. With the key it is
                            // true only for the exact text "true", so "True" gives false.
                            searchResult = ExpenseCategoryNameValueList.GetList(searchFilter, (short)pageSize, searchParams.ContainsKey("AllCategories") ? searchParams["AllCategories"] == "true" : true);
                        }
                        break;
                    case SearchType.ExpenseType:
                        {
                            useCSLA = true;
                            // Two columns are shown: ExpTypeName and Name.
                            columnNames = new string[2];
                            columnNames[0] = "ExpTypeName";
                            columnNames[1] = "Name";
                            searchResult = ExpenseTypeNameValueList.GetExpenseTypeForExpense(searchParams["CategoryId"].Length > 0 ? new Guid(searchParams["CategoryId"]) : Guid.Empty, searchFilter, (short)pageSize);
                        }
                        break;
                    case SearchType.ExpenseTypeFilter:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Searches expense types with Guid.Empty as the category instead of
                            // reading "CategoryId".
                            searchResult = ExpenseTypeNameValueList.GetExpenseTypeForExpense(Guid.Empty, searchFilter, (short)pageSize);
                        }
                        break;
                    case SearchType.ExpenseTypeList:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "ExpTypeName";
                            // Shows only ExpTypeName; a blank "CategoryId" sends Guid.Empty.
                            searchResult = ExpenseTypeNameValueList.GetExpenseTypeByExpenseCategoryId(searchParams["CategoryId"].Length > 0 ? new Guid(searchParams["CategoryId"]) : Guid.Empty, searchFilter, (short)pageSize);
                        }
                        break;
                    case SearchType.ExpenseCustomer:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // "rbyId" may be blank, which sends Guid.Empty. The last flag is true
                            // only for the exact text "true" in "newexp".
                            searchResult = CustomerNameValueList.GetExpenseCustomerByResource(searchParams["rbyId"].Length > 0 ? new Guid(searchParams["rbyId"]) : Guid.Empty, searchFilter, (short)pageSize, searchParams["newexp"] == "true");
                        }
                        break;
                    case SearchType.ExpenseEngagement:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Needs "rbyId", "sId" and "newexp"; blank ids become Guid.Empty.
                            searchResult = EngagementNameValueList.GetExpenseEngagement(searchParams["rbyId"].Length > 0 ? new Guid(searchParams["rbyId"]) : Guid.Empty, searchParams["sId"].Length > 0 ? new Guid(searchParams["sId"]) : Guid.Empty, searchFilter, (short)pageSize, searchParams["newexp"] == "true");
                        }
                        break;
                    case SearchType.ExpenseProject:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Takes the same keys as ExpenseEngagement, but passes "sId" before
                            // "rbyId".
                            searchResult = ProjectNameForExpenseNameValueList.GetExpenseProject(searchParams["sId"].Length > 0 ? new Guid(searchParams["sId"]) : Guid.Empty, searchParams["rbyId"].Length > 0 ? new Guid(searchParams["rbyId"]) : Guid.Empty, searchFilter, (short)pageSize, searchParams["newexp"] == "true");
                        }
                        break;
                    case SearchType.ExpenseAssociatedTaskId:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Passes "rbyId" and "sId", each defaulting to Guid.Empty when blank,
                            // plus the raw text and the limit.
                            searchResult = ExpenseAssociatedTaskNameValueList.GetList(searchParams["rbyId"].Length > 0 ? new Guid(searchParams["rbyId"]) : Guid.Empty, searchParams["sId"].Length > 0 ? new Guid(searchParams["sId"]) : Guid.Empty, searchFilter, (short)pageSize);
                        }
                        break;
                    case SearchType.ExpenseFixedFee:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // A blank "EngagementID" sends Guid.Empty; note the capital "ID" in
                            // the key.
                            searchResult = ExpenseFixedFeeNameValueList.GetList(searchParams["EngagementID"].Length > 0 ? new Guid(searchParams["EngagementID"]) : Guid.Empty, searchFilter, (short)pageSize);
                        }
                        break;
                    // Lists engagements that have editable expenses of rid not yet on an expense
                    // report, with names containing the text.
                    case SearchType.ExpenseCreateReportEngagement:
                        columnNames = new string[1];
                        columnNames[0] = "Name";

                        sql.AppendFormat("SELECT DISTINCT top {0} ", pageSize.ToString());
                        sql.Append( "		en.EngagementId ");
                        sql.Append( "		, en.Name ");
                        sql.Append( "FROM 	Expense e WITH (NOLOCK) ");
                        sql.Append( "		INNER JOIN Engagement en WITH (NOLOCK) ON e.EngagementId = en.EngagementId ");
                        sql.Append( "		INNER JOIN Customer c WITH (NOLOCK) ON e.CustomerId = C.CustomerId ");
                        // CROSS JOIN pairs every row with each ServerSettings row. DISTINCT then
                        // collapses any repeats before TOP is applied.
                        sql.Append( "		CROSS JOIN ServerSettings ss WITH (NOLOCK)");
                        sql.Append( "WHERE 	e.Editable = 0x1 ");
                        sql.Append( "		AND e.ExpenseReportId IS NULL ");
                        sql.Append( "		AND e.ResourceId = @ResourceId ");
                        // The ESCAPE '|' clause lets a typed '|' make the next wildcard character
                        // literal.
                        sql.Append( "        AND en.Name LIKE '%' + @SearchString + '%' ESCAPE '|'");
                        sql.Append( "ORDER BY en.Name ");

                        parameters.Add(new CPDBParameter("@ResourceId", System.Data.DbType.Guid, rid));
                        parameters.Add(new CPDBParameter("@SearchString", System.Data.DbType.String, searchFilter));

                        break;
                    case SearchType.ResourceTimeApp:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // A non-empty "sApproverId" returns just that resource and the text is
                            // not used. Otherwise approvers are searched for the resource in
                            // "sResourceId".
                            if (searchParams["sApproverId"].Length > 0)
                            {
                                searchResult = ResourceNameValueList.GetResourceByResourceId(new Guid(searchParams["sApproverId"]));
                            }
                            else
                            {
                                searchResult = ResourceNameValueList.GetTimeApproversForUserSetup(searchFilter + "%", new Guid(searchParams["sResourceId"]), (short)pageSize);
                            }
                        }
                        break;
                    case SearchType.ResourceExpApp:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Same choice as ResourceTimeApp, but for expense approvers.
                            if (searchParams["sApproverId"].Length > 0)
                            {
                                searchResult = ResourceNameValueList.GetResourceByResourceId(new Guid(searchParams["sApproverId"]));
                            }
                            else
                            {
                                searchResult = ResourceNameValueList.GetExpenseApproversForUserSetup(searchFilter + "%", new Guid(searchParams["sResourceId"]), (short)pageSize);
                            }
                        }
                        break;
                    case SearchType.ResourceGlobalWorkgroup:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Passes the raw text and rid, with no row limit.
                            searchResult = GlobalWorkgroupNameValueList.GetGlobalWorkgroupsForUserSetup(searchFilter, rid);
                        }
                        break;
                    case SearchType.ResourceReportsTo:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // The same factory as ProductContact, but limited by pageSize instead
                            // of a fixed 500.
                            searchResult = ResourceNameValueList.GetProductResourcesByInputLetter(searchFilter + "%", (short)pageSize);
                        }
                        break;
                    case SearchType.ResourcesExemptResRequest:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            searchResult = ResourceNameValueList.GetResourcesWithExemptResourceRequests(rid, searchFilter + "%", (short)pageSize);
                        }
                        break;
                    // Lists customers whose full name starts with the text, limited to rows where
                    // AccessCheck_Customer marks rid as having access.
                    case SearchType.GetClients:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            sql.AppendFormat(" SELECT TOP {0} C.CustomerId, C.FullName as Name ", pageSize.ToString());
                            sql.Append(" FROM	Customer C WITH (NOLOCK) ");
                            // Access rows are joined in the ON clause, so customers without an
                            // accessible row for @ResourceId drop out.
                            sql.Append("        INNER JOIN [dbo].[AccessCheck_Customer] ac ON ac.CustomerId = c.CustomerId AND ac.ResourceId = @ResourceId AND ac.Accessible = 0x1 ");
                            sql.Append(" WHERE	C.FullName LIKE @SearchStr + '%' ");
                            sql.Append(" ORDER BY Name ");

                            parameters.Add(new CPDBParameter("@ResourceId", DbType.Guid, rid));
                            parameters.Add(new CPDBParameter("@SearchStr", System.Data.DbType.String, searchFilter));
                            break;
                        }
                    // Same access rule as GetClients, but matches and orders on
                    // UserDefinedCustomerId.
                    case SearchType.GetClientIds:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            sql.AppendFormat(" SELECT TOP {0} C.CustomerId, C.UserDefinedCustomerId  ", pageSize.ToString());
                            sql.Append(" FROM	Customer C WITH (NOLOCK) ");
                            sql.Append("        INNER JOIN [dbo].[AccessCheck_Customer] ac ON ac.CustomerId = c.CustomerId AND ac.ResourceId = @ResourceId AND ac.Accessible = 0x1 ");
                            sql.Append(" WHERE	C.UserDefinedCustomerId LIKE @SearchStr + '%' ");
                            sql.Append(" ORDER BY C.UserDefinedCustomerId ");

                            parameters.Add(new CPDBParameter("@ResourceId", DbType.Guid, rid));
                            parameters.Add(new CPDBParameter("@SearchStr", System.Data.DbType.String, searchFilter));
                            break;
                        }
                    case SearchType.InvoiceCustomer:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            searchResult = CustomerNameValueList.GetInvoiceCustomerByResource(rid, searchFilter + "%", (short)pageSize);
                        }
                        break;
                    case SearchType.BudgetEngagement:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // "SourceEngagementId" is passed as raw text; "ResourceId" and
                            // "CustomerId" must be GUIDs.
                            searchResult = EngagementsNameValueList.GetEngagementsForBudget(new Guid(searchParams["ResourceId"]), new Guid(searchParams["CustomerId"]), searchParams["SourceEngagementId"], searchFilter + "%", (short)pageSize);
                        }
                        break;
                    case SearchType.BudgetProject:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // "SourceProjectId" is passed as raw text together with the VPJ
                            // feature check for rid.
                            searchResult = ProjectNameValueList.GetBudgetProject(CPFeatures.CheckFeature(rid.ToString(), "VPJ"), rid, new Guid(searchParams["EngagementId"]), searchParams["SourceProjectId"], searchFilter + "%", (short)pageSize);
                        }
                        break;
                    case SearchType.MaterialCustomer:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            searchResult = CustomerNameValueList.GetMaterialCustomersByInputLetter(new Guid(searchParams["ResourceId"]), searchFilter + "%", (short)pageSize);
                        }
                        break;
                    case SearchType.MaterialEngagement:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            searchResult = EngagementNameValueList.GetMaterialEngagement(new Guid(searchParams["ResourceId"]), new Guid(searchParams["CustomerId"]), searchFilter + "%", (short)pageSize);
                        }
                        break;
                    case SearchType.MaterialProject:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            searchResult = ProjectNameValueList.GetMaterialProject(new Guid(searchParams["ResourceId"]), new Guid(searchParams["EngagementId"]), searchFilter + "%", (short)pageSize);
                        }
                        break;
                    // Lists engagement products for an engagement and project with caption rows.
                    // No match gives a single "noitems" row; otherwise ProductType "1" and "2"
                    // each get their own caption.
                    case SearchType.MaterialEngagementProduct:
                        {
                            NameValueListBase<Guid, ProductNameValueList.ProductsResult> productData = null;
                            List<ProductNameValueList.ProductsResult> data = new List<ProductNameValueList.ProductsResult>();
                            // Starts at "0" so the first product of type "1" or "2" always gets a
                            // caption.
                            string productType = "0";
                            useCSLA = true;
                            columnNames = new string[3];
                            columnNames[0] = "Name";
                            columnNames[1] = "ProductDate";
                            columnNames[2] = "Description";
                            productData = ProductNameValueList.GetMaterialEngProductByInputLetter(new Guid(searchParams["engId"]), new Guid(searchParams["projectId"]), searchFilter + "%");
                            // The single placeholder row uses Guid.Empty ids, the minimum date and
                            // zero amounts.
                            if (productData.Count == 0)
                            {
                                data.Add(new ProductNameValueList.ProductsResult(Guid.Empty, Guid.Empty, searchParams["noitems"], DateTime.MinValue.Date, "", "", false, decimal.Zero, Guid.Empty, ""));
                            }
                            else
                            {
                                foreach (NameValueListBase<Guid, ProductNameValueList.ProductsResult>.NameValuePair item in productData)
                                {
                                    if (item.Value.ProductType != productType)
                                    {
                                        // Type "1" gets the "withprj" caption and type "2" gets
                                        // "noproject". Any other type only updates productType.
                                        // Trace for ["1", "2"]: caption1, p1, caption2, p2.
                                        if (item.Value.ProductType == "1")
                                        {
                                            data.Add(new ProductNameValueList.ProductsResult(new Guid("11111111-1111-1111-1111-111111111111"), Guid.Empty, searchParams["withprj"], DateTime.MinValue.Date, "", "", false, decimal.Zero, Guid.Empty, ""));
                                        }
                                        else if (item.Value.ProductType == "2")
                                        {
                                            data.Add(new ProductNameValueList.ProductsResult(new Guid("22222222-2222-2222-2222-222222222222"), Guid.Empty, searchParams["noproject"], DateTime.MinValue.Date, "", "", false, decimal.Zero, Guid.Empty, ""));
                                        }
                                        productType = item.Value.ProductType;
                                    }
                                    data.Add(item.Value);
                                }
                            }
                            searchResult = data;
                        }
                        break;
                    case SearchType.MaterialBudgetProduct:
                        {
                            useCSLA = true;
                            // Shows three columns: ProductName, ProductDate and Description.
                            columnNames = new string[3];
                            columnNames[0] = "ProductName";
                            columnNames[1] = "ProductDate";
                            columnNames[2] = "Description";
                            searchResult = ProductNameValueList.GetMaterialBudgetProductByInputLetter(new Guid(searchParams["projectId"]), searchFilter + "%");
                        }
                        break;
                    case SearchType.Resources:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            searchResult = ResourceNameValueList.GetResourcesByInputLetter(searchFilter + "%", (short)pageSize);
                        }
                        break;
                    // Returns one row built on the server: a new GUID and the text 'X-' followed
                    // by another new GUID's text. The search text does not change the result.
                    case SearchType.GenericUDFCode:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            sql.AppendFormat(" SELECT NEWID(), 'X-' + CAST(NEWID() AS VARCHAR(38)) ");

                            parameters.Add(new CPDBParameter("@ResourceId", DbType.Guid, rid));
                            parameters.Add(new CPDBParameter("@SearchStr", System.Data.DbType.String, searchFilter));
                            break;
                        }
                    // Lists requests for a project, or for an engagement when no project is given.
                    // Filters for status, request-number prefix, creation date range and
                    // F_AccessCheckRequest are added only when their inputs are non-empty. There
                    // is no TOP, so every match comes back.
                    case SearchType.BudgetRequest:
                        {
                            string startDate = searchParams["StartDate"];
                            string endDate = searchParams["EndDate"];
                            string status = searchParams["Status"];
                            string prjId = searchParams["ProjectId"];
                            string engId = searchParams["EngagementId"];
                            string sid = string.Empty;

                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            // An exactly empty "ProjectId" selects requests directly by
                            // EngagementID. Otherwise requests are reached through RequestEntity
                            // rows of type 'P' and action 'R' for that project.
                            if (prjId == "")
                            {
                                sql.Append("Select R.RequestId, ISNULL(R.RequestNum,'') + '(' + SubString(ISNULL(R.Description,''),1,25) + ')' As Description ");
                                sql.Append("From Request R  WITH (NOLOCK) ");
                                sql.Append("Where R.EngagementID = @sid ");
                                sid = engId;
                            }
                            else
                            {
                                sql.Append("Select R.RequestId, ISNULL(R.RequestNum,'') + '(' + SubString(ISNULL(R.Description,''),1,25) + ')' As Description ");
                                sql.Append("From Request R  WITH (NOLOCK) ");
                                sql.Append("Inner Join RequestEntity RE  WITH (NOLOCK) ");
                                sql.Append("ON R.RequestID = RE.RequestID And RE.RequestEntityType = 'P' AND RE.Action = 'R' ");
                                sid = prjId;
                                sql.Append("Where RE.EntityId = @sid ");
                            }
                            // Any value other than "All" is read as a comma list of status codes.
                            // For example, "'OPN', 'CLS'" becomes @Status0 = OPN and @Status1 =
                            // CLS, giving "in (@Status0,@Status1)".
                            if (status != "All")
                            {
                                // A null status becomes an empty string, which Split turns into
                                // one empty element, so the query asks for RequestStatus equal to
                                // ''.
                                string[] statusValues = (status ?? string.Empty).Split(',');
                                List<string> statusNames = new List<string>();
                                for (int index = 0; index < statusValues.Length; index++)
                                {
                                    statusNames.Add("@Status" + index);
                                    // Trims spaces first and then single quotes. Quoted and
                                    // unquoted codes therefore bind the same value, and each value
                                    // is a parameter rather than SQL text.
                                    parameters.Add(new CPDBParameter("@Status" + index, System.Data.DbType.String, statusValues[index].Trim().Trim('\'')));
                                }
                                sql.Append(" And R.RequestStatus in (" + string.Join(",", statusNames) + ") ");
                            }
                            else
                            {
                                // "All" still leaves out the three fixed codes REJ, CAN and PEN.
                                sql.Append(" And R.RequestStatus Not in ('REJ','CAN','PEN') ");
                            }
                            if (searchFilter != "")
                            {
                                // The prefix wildcard is added only here, so an empty filter adds
                                // no RequestNum condition at all.
                                searchFilter = searchFilter + "%";
                                sql.Append(" And R.RequestNum like @SearchStr");
                            }
                            if (startDate != "")
                            {
                                // datediff/dateadd from day zero drop the time part, so the start
                                // date counts from midnight of that day.
                                sql.Append(" And R.CreatedOn >= dateadd(d, datediff(day, 0, @startDate), 0)  ");
                            }
                            if (endDate != "")
                            {
                                // Adding 1 day to the truncated end date and using < makes the
                                // whole end date inclusive, up to midnight of the next day.
                                sql.Append(" And R.CreatedOn < dateadd(d, datediff(day, 0, @endDate), 1) ");
                            }

                            sql.Append(" And dbo.F_AccessCheckRequest(@ResourceId,R.RequestId,0) = 1 " +
                                        " Order By R.RequestNum ");

                            // The id must be a GUID. With an empty "ProjectId", "EngagementId"
                            // must hold one, or FormatException is thrown.
                            parameters.Add(new CPDBParameter("@sid", System.Data.DbType.Guid, new Guid(sid)));
                            if (searchFilter != "")
                            {
                                parameters.Add(new CPDBParameter("@SearchStr", System.Data.DbType.String, searchFilter));
                            }
                            if (startDate != "")
                            {
                                // Convert.ToDateTime parses with the server thread's current
                                // culture, so the same text can be read differently under other
                                // cultures.
                                parameters.Add(new CPDBParameter("@startDate", System.Data.DbType.DateTime, Convert.ToDateTime(startDate)));
                            }
                            if (endDate != "")
                            {
                                parameters.Add(new CPDBParameter("@endDate", System.Data.DbType.DateTime, Convert.ToDateTime(endDate)));
                            }
                            parameters.Add(new CPDBParameter("@ResourceId", System.Data.DbType.Guid, rid));
                            break;
                        }
                    case SearchType.PrefferedResources:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Passes three true flags and "TTP" together with rid; their meaning
                            // lies in the factory.
                            searchResult = PrefferedResourcesNameValueList.GetResourcesByResourceIdAndInputLetter(rid, true, true, true, "TTP", searchFilter + "%", (short)pageSize);
                        }
                        break;
                    case SearchType.TblFilterField:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // "Entity" must name an AlbezoEntity member. The text is wrapped as
                            // "%text%", and the ITD flag is true only for CompanyProfile "ITD".
                            searchResult = TblColumnDefinitionNameValueList.GetListForFilter((AlbezoEntity)Enum.Parse(typeof(AlbezoEntity), searchParams["Entity"]), "%" + searchFilter + "%", globalization.LangId, globalization.CompanyProfile == "ITD", searchParams["PNDUnit"]);
                        }
                        break;
                    case SearchType.Currency:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            searchResult = CurrencyNameValueList.GetCurrenciesByInputLetter(searchFilter + "%", (short)pageSize);
                        }
                        break;
                    case SearchType.Task:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            searchResult = TaskNameValueList.GetTasks(searchFilter + "%", (short)pageSize);
                        }
                        break;
                    case SearchType.BudgetFixedFee:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            searchResult = BudgetFixedFeeNameValueList.GetBudgetFixedFee(searchFilter + "%", (short)pageSize);
                        }
                        break;
                    case SearchType.UDFCode:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            searchResult = TblFilterUdfCodeNameValueList.GetList(searchParams["Entity"], searchParams["EntityField"], searchFilter, (short)pageSize, rid);
                        }
                        break;

                    case SearchType.TaskEngagementProduct:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // An exactly empty "TaskId" sends Guid.Empty, while "EngagementId"
                            // must always be a GUID.
                            Guid taskId = searchParams["TaskId"] == "" ? Guid.Empty : new Guid(searchParams["TaskId"]);
                            Guid engagementId = new Guid(searchParams["EngagementId"]);
                            // pageSize is passed as an int here.
                            searchResult = EngagementProductsNameValueList.SearchEngagementProductsByInputLetter(taskId, engagementId, searchFilter, pageSize);
                        }
                        break;

                    case SearchType.Functions:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            searchResult = FunctionNameValueList.GetFunctionsByInputLetter(searchFilter, (short)pageSize);
                        }
                        break;

                    case SearchType.BudgetItemType:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            searchResult = BudgetItemTypeNameValueList.GetBudgetItemTypByInputLetter(searchFilter, (short)pageSize);
                        }
                        break;
                    case SearchType.InvoiceEmailContact:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            searchResult = ContactNameValueList.GetInvoiceEmailContactsByInputLetter(new Guid(searchParams["ResourceId"]), new Guid(searchParams["CustomerId"]), searchFilter + "%", (short)pageSize);
                        }
                        break;
                    case SearchType.SupportSearchRequestType:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            searchResult = RequestTypesNameValueList.GetSupportSearchRequestTypes(searchFilter + "%", searchParams.ContainsKey("guest"), (short)pageSize);
                        }
                        break;
                    case SearchType.SupportSearchProduct:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            searchResult = ProductNameValueList.GetProductsByInputLetter(false, false, Guid.Empty, string.Empty, searchFilter + "%", (short)pageSize);
                        }
                        break;
                    case SearchType.EngagementWorkLocationGroups:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            searchResult = WorkLocationGroupNameValueList.GetEngagementWorkLocationGroupsByInputLetter(new Guid(searchParams["EngagementId"]), searchFilter + "%", (short)pageSize);
                        }
                        break;
                    case SearchType.EngagementWorkLocations:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            searchResult = WorkLocationNameValueList.GetEngagementWorkLocationsByInputLetter(new Guid(searchParams["EngagementId"]), new Guid(searchParams["WorkLocationGroupId"]), searchFilter + "%", (short)pageSize);
                        }
                        break;
                    // Lists non-deleted export names that need a batch, with names starting with
                    // the text, capped at pageSize.
                    case SearchType.ExportBatchNumNames:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            sql.AppendFormat(" SELECT TOP {0} I.IENameId AS Code, I.Name AS Name  ", pageSize.ToString());
                            sql.Append(" FROM	IEName I WITH (NOLOCK) ");
                            sql.Append("        LEFT OUTER JOIN CurrentBatchNumber C  WITH (NOLOCK) ");
                            // A LEFT JOIN keeps names that have no current batch number; it only
                            // pairs rows whose type is not 'REV'.
                            sql.Append("            ON I.IECategoryId = C.IECategoryId AND I.IENameId = C.IENameId AND C.CurrentBatchNumberType <> 'REV' ");
                            sql.Append(" WHERE I.BatchRequired = 1 And I.Deleted = 0 AND I.Name LIKE @SearchStr + '%' ");
                            sql.Append(" ORDER BY I.Name");

                            parameters.Add(new CPDBParameter("@SearchStr", DbType.String, searchFilter));
                            break;
                        }
                    // Lists export definitions that have at least one completed run. DISTINCT
                    // collapses one row per completed run into one row per definition.
                    case SearchType.ExportPubToResendNames:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            sql.AppendFormat(" SELECT DISTINCT TOP {0} ed.ExpPubDetailsId AS Code, ed.name AS Name ", pageSize.ToString());
                            sql.Append(" FROM ExpPubDetails ed WITH (NOLOCK) ");
                            sql.Append("       INNER JOIN ExpPubCompleted ec WITH (NOLOCK) ");
                            sql.Append("            ON ed.ExpPubDetailsId = ec.ExpPubDetailsId ");
                            sql.Append(" WHERE ed.name LIKE @SearchStr + '%' ");
                            sql.Append(" ORDER BY ed.name");

                            parameters.Add(new CPDBParameter("@SearchStr", DbType.String, searchFilter));
                            break;
                        }
                    case SearchType.ExportPubToResendNumbers:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            // Name is built as export number, then '(' creation time ')', then
                            // file number, all cast to text.
                            sql.AppendFormat(" SELECT DISTINCT TOP {0} ExpPubCompletedID, CAST(ExportNumber AS VARCHAR) +  '(' +  CAST(createdonutc AS VARCHAR) +  ')' + CAST(FileNumber AS VARCHAR) AS Name, ExpPubScheduleID,ExpPubDetailsID, CreatedOnUTC, ExportNumber, FileNumber"
                                            , pageSize.ToString());
                            sql.Append(" FROM	ExpPubcompleted WITH (NOLOCK) ");
                            // Runs for the definition in "exportPubToResendId", which must be a
                            // GUID.
                            sql.Append(" WHERE ExpPubDetailsId = @ExportPubToResendId ");
                            sql.Append("    AND ParentId = '00000000-0000-0000-0000-000000000000' ");
                            // The search text may match anywhere in the same composed Name text.
                            sql.Append(" AND CAST(ExportNumber AS VARCHAR) + '(' + CAST(createdonutc AS VARCHAR) + ')' + CAST(FileNumber AS VARCHAR) LIKE '%' + @SearchStr + '%' ");
                            // Ordered by schedule, definition, newest creation time first, then
                            // export and file number.
                            sql.Append(" ORDER BY ExpPubScheduleId, ExpPubDetailsId, CreatedOnUTC DESC,ExportNumber,FileNumber");

                            parameters.Add(new CPDBParameter("@ExportPubToResendId", System.Data.DbType.Guid, new Guid(searchParams["exportPubToResendId"])));
                            parameters.Add(new CPDBParameter("@SearchStr", DbType.String, searchFilter));
                            break;
                        }
                    case SearchType.ExportCategoryNames:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            // Lists non-deleted export categories (Import = 0). A null name shows
                            // as a single space through ISNULL.
                            sql.AppendFormat(" SELECT TOP {0} IEC.IECategoryId CategoryId, ISNULL(IEC.Name, ' ') AS Name ", pageSize.ToString());
                            sql.Append(" FROM IECategory IEC WITH (NOLOCK) ");
                            sql.Append(" WHERE IEC.Import = 0 And IEC.Deleted = 0 and IEC.Name LIKE @SearchStr + '%' ");
                            sql.Append(" ORDER BY IEC.Name");

                            parameters.Add(new CPDBParameter("@SearchStr", DbType.String, searchFilter));
                            break;
                        }
                    case SearchType.ExportNames:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            // Lists non-deleted export names in the category given by
                            // "exportCategoryId"; the BatchRequired column comes back with each
                            // row.
                            sql.AppendFormat(" SELECT TOP {0} IEN.IENameId NameId, ISNULL(IEN.Name, ' ') AS Name, IEN.BatchRequired ", pageSize.ToString());
                            sql.Append(" FROM IEName IEN WITH (NOLOCK) ");
                            sql.Append(" WHERE IEN.Deleted = 0 AND IEN.IECategoryId = @ExportCategoryId and IEN.Name LIKE @SearchStr + '%' ");
                            sql.Append(" ORDER BY IEN.Name");

                            parameters.Add(new CPDBParameter("@ExportCategoryId", System.Data.DbType.Guid, new Guid(searchParams["exportCategoryId"])));
                            parameters.Add(new CPDBParameter("@SearchStr", DbType.String, searchFilter));
                            break;
                        }
                    case SearchType.ExportFileDefinitionNames:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            // Lists file definitions under the export name in "exportNameId" whose
                            // names start with the text.
                            sql.AppendFormat(" SELECT TOP {0} IEF.IEFileDefinitionId FileDefinitionId, ISNULL(IEF.Name, ' ') AS Name  ", pageSize.ToString());
                            sql.Append(" FROM IEFileDefinitions IEF WITH (NOLOCK) ");
                            sql.Append(" WHERE IEF.IENameId = @ExportNameId and IEF.Name LIKE @SearchStr + '%' ");
                            sql.Append(" ORDER BY IEF.Name");

                            parameters.Add(new CPDBParameter("@ExportNameId", System.Data.DbType.Guid, new Guid(searchParams["exportNameId"])));
                            parameters.Add(new CPDBParameter("@SearchStr", DbType.String, searchFilter));
                            break;
                        }
                    case SearchType.ExportGroupNames:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            // Lists file groups under the file definition in
                            // "exportFileDefinitionId".
                            sql.AppendFormat(" SELECT TOP {0} IEG.IEFileGroupId GroupId, ISNULL(IEG.Name, ' ') AS Name  ", pageSize.ToString());
                            sql.Append(" FROM IEFileGroups IEG WITH (NOLOCK) ");
                            sql.Append(" WHERE IEG.IEFileDefinitionId = @ExportFileDefinitionId and IEG.Name LIKE @SearchStr + '%' ");
                            sql.Append(" ORDER BY IEG.Name");

                            parameters.Add(new CPDBParameter("@ExportFileDefinitionId", System.Data.DbType.Guid, new Guid(searchParams["exportFileDefinitionId"])));
                            parameters.Add(new CPDBParameter("@SearchStr", DbType.String, searchFilter));
                            break;
                        }
                    case SearchType.ExportLineNames:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            // Lists line definitions under the file group in "exportGroupId".
                            sql.AppendFormat(" SELECT TOP {0} IEL.IELineDefinitionId LineId, ISNULL(IEL.Name, ' ') AS Name  ", pageSize.ToString());
                            sql.Append(" FROM IELineDefinition IEL  WITH (NOLOCK) ");
                            sql.Append(" WHERE IEL.IEFileGroupId = @GroupId and IEL.Name LIKE @SearchStr + '%' ");
                            sql.Append(" ORDER BY IEL.Name");

                            parameters.Add(new CPDBParameter("@GroupId", System.Data.DbType.Guid, new Guid(searchParams["exportGroupId"])));
                            parameters.Add(new CPDBParameter("@SearchStr", DbType.String, searchFilter));
                            break;
                        }
                    case SearchType.ExportColumnNames:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            // Lists columns of the database view tied to an export view or file
                            // group, read from syscolumns. xtype, the column's type code, comes
                            // back with each row.
                            sql.AppendFormat(" SELECT TOP {0} id, ISNULL(name, ' ') AS Name, xtype  ", pageSize.ToString());
                            sql.Append(" FROM syscolumns  WITH (NOLOCK) ");
                            // This "Name =" is completed by the view-name subquery that one of the
                            // branches below appends, and the closing brackets come with it.
                            sql.Append(" WHERE id IN (SELECT id FROM sysobjects WITH (NOLOCK) WHERE Name =  ");

                            if (searchParams.ContainsKey("exportViewId"))
                            {
                                // need to check exportViewId first, in case both exportViewId and exportGroupId are defined
                                sql.Append(" (SELECT ISNULL(ViewName, ' ') AS ViewName FROM IEView  WITH (NOLOCK) WHERE IEViewId = @ViewId )) ");
                            }
                            else if (searchParams.ContainsKey("exportGroupId"))
                            {
                                // Finds the view through the file group's IEViewId and then the
                                // view's ViewName.
                                sql.Append(" (SELECT ISNULL(IEV.ViewName, ' ') AS ViewName FROM IEFileGroups IEG  WITH (NOLOCK) ");
                                sql.Append("  INNER JOIN IEView IEV  WITH (NOLOCK) ON IEG.IEViewId = IEV.IEViewId ");
                                sql.Append(" WHERE IEG.IEFileGroupId = @GroupId )) ");
                            }

                            // The text is matched as a prefix of the column name.
                            sql.Append("and Name LIKE @SearchStr + '%'");
                            sql.Append(" ORDER BY Name");

                            if (searchParams.ContainsKey("exportViewId"))
                            {
                                // need to check exportViewId first, in case both exportViewId and exportGroupId are defined
                                parameters.Add(new CPDBParameter("@ViewId", System.Data.DbType.Guid, Utility.GetGUID(searchParams["exportViewId"])));
                            }
                            else if (searchParams.ContainsKey("exportGroupId"))
                            {
                                // Bound under @GroupId to match the placeholder written by the
                                // file-group branch above.
                                parameters.Add(new CPDBParameter("@GroupId", System.Data.DbType.Guid, Utility.GetGUID(searchParams["exportGroupId"])));
                            }

                            parameters.Add(new CPDBParameter("@SearchStr", DbType.String, searchFilter));
                            break;
                        }
                    case SearchType.ExportViewNames:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            // Lists non-deleted export views whose names start with the text.
                            sql.AppendFormat(" SELECT TOP {0} IEViewId, ISNULL(name, ' ') AS Name  ", pageSize.ToString());
                            sql.Append(" FROM IEView  WITH (NOLOCK) ");
                            sql.Append(" WHERE  Deleted = 0x0 and Name LIKE @SearchStr + '%' ");
                            sql.Append(" ORDER BY Name");

                            parameters.Add(new CPDBParameter("@SearchStr", DbType.String, searchFilter));
                            break;
                        }

                    case SearchType.tblFilterProduct:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Passes the raw text and the limit to the filter-product factory.
                            searchResult = ProductNameValueList.GetTblFilterProductsByInputLetter(searchFilter, (short)pageSize);
                        }
                        break;
                    case SearchType.ExportGroupByNames:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            // Lists the columns of the one view named by "exportViewId", for
                            // choosing a grouping field.
                            sql.AppendFormat(" SELECT TOP {0} id, ISNULL(name, ' ') AS Name  ", pageSize.ToString());
                            sql.Append(" FROM syscolumns  WITH (NOLOCK) ");
                            sql.Append(" WHERE id IN (SELECT id FROM sysobjects WHERE Name = (SELECT ISNULL(ViewName, ' ') AS ViewName FROM IEView  WITH (NOLOCK) WHERE IEViewId = @IEViewId )) ");
                            sql.Append("       AND Name LIKE @SearchStr + '%' ");
                            sql.Append(" ORDER BY Name");

                            // The view id is read through Utility.GetGUID rather than the Guid
                            // constructor used elsewhere.
                            parameters.Add(new CPDBParameter("@IEViewId", System.Data.DbType.Guid, Utility.GetGUID(searchParams["exportViewId"])));
                            parameters.Add(new CPDBParameter("@SearchStr", DbType.String, searchFilter));
                            break;
                        }

                    case SearchType.BillingRoleByEngagement:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Needs "EngagementId" as a GUID; the text becomes a prefix pattern.
                            searchResult = BillingRolesNameValueList.SearchBillingRolesByEngagement(new Guid(searchParams["EngagementId"]), searchFilter + "%");
                        }
                        break;
                    // Runs the PM_DDBillingRole procedure for the project, optionally for one
                    // assignee, with the text and pageSize as the record cap.
                    case SearchType.BillingRoleByEngagementForTask:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            commandType = CommandType.StoredProcedure;
                            sql.Append("PM_DDBillingRole");
                            parameters.Add(new CPDBParameter("@ProjectId", System.Data.DbType.Guid, new Guid(searchParams["ProjectId"])));

                            // An absent or empty "AssignResourceId" sends DBNull. A present value
                            // must be a GUID.
                            if (searchParams.ContainsKey("AssignResourceId") && !string.IsNullOrEmpty(searchParams["AssignResourceId"]))
                            {
                                parameters.Add(new CPDBParameter("@AssignResourceId", System.Data.DbType.Guid, new Guid(searchParams["AssignResourceId"])));
                            }
                            else
                            {
                                parameters.Add(new CPDBParameter("@AssignResourceId", System.Data.DbType.Guid, DBNull.Value));
                            }

                            parameters.Add(new CPDBParameter("@StrSearch", DbType.String, searchFilter));
                            parameters.Add(new CPDBParameter("@MaxRecordCount", DbType.Int32, pageSize));

                            break;
                        }
                    // Lists members of the team folder in "TeamFolderId" whose names start with
                    // the text. There is no TOP, so every match comes back.
                    case SearchType.TeamMembers:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            sql.AppendFormat("SELECT W.ResourceId, ISNULL(R.Name, ' ') AS Name ");
                            sql.Append(" FROM TeamMembers W  WITH (NOLOCK) ");
                            sql.Append(" INNER JOIN Resources R  WITH (NOLOCK) ON W.ResourceId = R.ResourceId ");
                            sql.Append(" WHERE W.TeamFolderId = @TeamFolderId ");
                            sql.Append(" AND R.Name LIKE @SearchStr + '%' ");
                            sql.Append(" ORDER BY R.Name ");

                            parameters.Add(new CPDBParameter("@TeamFolderId", DbType.Guid, new Guid(searchParams["TeamFolderId"])));
                            parameters.Add(new CPDBParameter("@SearchStr", DbType.String, searchFilter));

                            break;
                        }
                    case SearchType.RequestTypes:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            // Lists non-deleted request types except code 'PR', with descriptions
                            // starting with the text and no row limit.
                            sql.Append("SELECT	RequestTypeId, Description AS Name ");
                            sql.Append("FROM RequestType WITH (NOLOCK) ");
                            sql.Append("WHERE Deleted = 0 AND Code <> 'PR' ");
                            sql.Append("        AND Description LIKE @SearchStr + '%' ");
                            sql.Append("ORDER BY Description");

                            parameters.Add(new CPDBParameter("@SearchStr", DbType.String, searchFilter));
                            break;
                        }
                    // Collects the field and operand settings for an email-notification condition
                    // and passes them to the factory. "entity", "field", "operand", "format" and
                    // "type" are required; "value", "codeId" and "codeValue" are optional.
                    case SearchType.EmailNotificationsConditionValues:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            string entityName = searchParams["entity"];
                            string fieldName = searchParams["field"];
                            string val = string.Empty;
                            Guid codeId = Guid.Empty;
                            string codeValue = string.Empty;
                            if (searchParams.ContainsKey("value"))
                            {
                                val = searchParams["value"];
                            }
                            if (searchParams.ContainsKey("codeId"))
                            {
                                // Present only when a code is chosen; the value must then be a
                                // GUID.
                                codeId = new Guid(searchParams["codeId"]);
                            }
                            if (searchParams.ContainsKey("codeValue"))
                            {
                                codeValue = searchParams["codeValue"];
                            }
                            string notificationOperand = searchParams["operand"];
                            // Int16.Parse throws FormatException for non-numeric text and
                            // OverflowException outside -32768..32767.
                            short fieldFormat = Int16.Parse(searchParams["format"]);
                            // The type flag is true only when "type" is exactly "2".
                            searchResult =
                                EmailNotificationFieldValueNameValueList.GetFieldValueList(
                                    searchFilter,
                                    val,
                                    entityName,
                                    fieldName,
                                    fieldFormat,
                                    notificationOperand,
                                    searchParams["type"] == "2",
                                    codeId, codeValue);
                        }
                        break;

                    // Same inputs as EmailNotificationsConditionValues, sent to the workflow-state
                    // condition factory.
                    case SearchType.WorkflowStateConfigurationConditionValues:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            string entityName = searchParams["entity"];
                            string fieldName = searchParams["field"];
                            string val = string.Empty;
                            Guid codeId = Guid.Empty;
                            string codeValue = string.Empty;
                            if (searchParams.ContainsKey("value"))
                            {
                                val = searchParams["value"];
                            }
                            if (searchParams.ContainsKey("codeId"))
                            {
                                codeId = new Guid(searchParams["codeId"]);
                            }
                            if (searchParams.ContainsKey("codeValue"))
                            {
                                codeValue = searchParams["codeValue"];
                            }
                            string notificationOperand = searchParams["operand"];
                            short fieldFormat = Int16.Parse(searchParams["format"]);
                            searchResult =
                                WorkflowStateConfigurationConditionFieldValueNameValueList.GetFieldValueList(
                                    searchFilter,
                                    val,
                                    entityName,
                                    fieldName,
                                    fieldFormat,
                                    notificationOperand,
                                    searchParams["type"] == "2",
                                    codeId, codeValue);
                        }
                        break;
                    case SearchType.FiscalYears:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Needs "billingOfficeId" as a GUID; the typed text is not used.
                            searchResult = FiscalYearNameValueList.GetFiscalYears(new Guid(searchParams["billingOfficeId"]));
                        }
                        break;
                    case SearchType.ResourceQualificationCategories:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            // Lists non-deleted skill categories whose names start with the text,
                            // with no row limit.
                            sql.Append("SELECT	Code, Name ");
                            sql.Append("FROM SkillCategory WITH (NOLOCK) ");
                            sql.Append("WHERE Deleted = 0 ");
                            sql.Append("        AND Name LIKE @SearchStr + '%' ");
                            sql.Append("ORDER BY Name");

                            parameters.Add(new CPDBParameter("@SearchStr", DbType.String, searchFilter));
                            break;
                        }
                    case SearchType.WorkflowProcesses:
                        {
                            useCSLA = true;
                            // The columns are StateName, ProcessName and Active, in that display
                            // order.
                            columnNames = new string[] { "StateName", "ProcessName", "Active" };
                            // The processes are read for the entity text in "entity", filtered by
                            // the raw text.
                            searchResult = WorkflowProcessNameValueList.GetWorkflowProcessList(searchParams["entity"], searchFilter);
                        }
                        break;

                    // "CriteriaType" picks one lookup table. Each query returns Code, Description
                    // and a text Deleted flag, which is always 'false' because every query keeps
                    // only Deleted = 0 rows.
                    case SearchType.RequestQueueCriteriaValues:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Description";
                            string criteriaType = searchParams["CriteriaType"];
                            // An empty "CriteriaType" adds neither SQL nor parameters. A value
                            // that matches no inner case adds only the parameter, leaving sql
                            // empty.
                            if (criteriaType.Length > 0)
                            {
                                switch (criteriaType)
                                {
                                    case "INT":
                                        // Lists resources with a current workgroup membership; a
                                        // resource with several memberships can appear more than
                                        // once.
                                        sql.AppendFormat("SELECT TOP {0}  wm.ResourceId AS Code, r.Name AS Description, ", pageSize.ToString());
                                        sql.Append("    CASE r.Deleted WHEN 1 THEN 'true' ELSE 'false' END AS Deleted ");
                                        sql.Append(" FROM WorkgroupMember wm WITH (NOLOCK) ");
                                        sql.Append(" INNER JOIN Resources r WITH (NOLOCK) ON wm.ResourceId = r.ResourceId ");
                                        sql.Append(" WHERE wm.Historical = 0 AND r.Deleted = 0x0 ");
                                        sql.Append("    AND r.Name LIKE N'%' + @SearchStr + '%' ");
                                        sql.Append(" ORDER BY r.Name");
                                        break;
                                    case "PRO":
                                        sql.AppendFormat("SELECT TOP {0} ProductId AS Code, ProductName AS Description, ", pageSize.ToString());
                                        sql.Append("    CASE Deleted WHEN 1 THEN 'true' ELSE 'false' END AS Deleted ");
                                        sql.Append(" FROM Product WITH (NOLOCK) ");
                                        sql.Append(" WHERE Deleted = 0x0 ");
                                        sql.Append(" AND ProductName LIKE N'%' + @SearchStr + '%' ");
                                        sql.Append(" ORDER BY ProductName");
                                        break;
                                    case "CAT":
                                        sql.AppendFormat("SELECT TOP {0}  Code AS Code, Description AS Description, ", pageSize.ToString());
                                        sql.Append("    CASE Deleted WHEN 1 THEN 'true' ELSE 'false' END AS Deleted ");
                                        sql.Append(" FROM RequestCategory WITH (NOLOCK) ");
                                        sql.Append(" WHERE Deleted = 0x0 ");
                                        sql.Append(" AND Description LIKE N'%' + @SearchStr + '%' ");
                                        sql.Append(" ORDER BY Description");
                                        break;
                                    case "REP":
                                        sql.AppendFormat("SELECT TOP {0}  Code AS Code, Description AS Description, ", pageSize.ToString());
                                        sql.Append("    CASE Deleted WHEN 1 THEN 'true' ELSE 'false' END AS Deleted ");
                                        sql.Append(" FROM RequestPriority WITH (NOLOCK) ");
                                        sql.Append(" WHERE Deleted = 0x0 ");
                                        sql.Append(" AND Description LIKE N'%' + @SearchStr + '%' ");
                                        sql.Append(" ORDER BY Description");
                                        break;
                                    case "PRC":
                                        sql.AppendFormat("SELECT TOP {0}  ProductCategoryId AS Code, ProductCategoryName AS Description, ", pageSize.ToString());
                                        sql.Append("    CASE Deleted WHEN 1 THEN 'true' ELSE 'false' END AS Deleted ");
                                        sql.Append(" FROM ProductCategory WITH (NOLOCK) ");
                                        sql.Append(" WHERE Deleted = 0x0 ");
                                        sql.Append(" AND ProductCategoryName LIKE N'%' + @SearchStr + '%' ");
                                        sql.Append(" ORDER BY ProductCategoryName");
                                        break;
                                    case "HD":
                                        sql.AppendFormat("SELECT TOP {0}  HelpDeskId AS Code, Description AS Description, ", pageSize.ToString());
                                        sql.Append("    CASE Deleted WHEN 1 THEN 'true' ELSE 'false' END AS Deleted ");
                                        sql.Append(" FROM HelpDesk WITH (NOLOCK) ");
                                        sql.Append(" WHERE Deleted = 0x0 ");
                                        sql.Append(" AND Description LIKE N'%' + @SearchStr + '%' ");
                                        sql.Append(" ORDER BY Description");
                                        break;

                                }
                                // Every query above uses only @SearchStr, so one shared parameter
                                // is enough.
                                parameters.Add(new CPDBParameter("@SearchStr", DbType.String, searchFilter));
                            }
                            break;
                        }

                    case SearchType.ExportPublishingSetupViews:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            // Lists non-deleted export names starting with the text; "isbatchreq"
                            // equal to "1" adds the batch-required filter.
                            sql.Append("SELECT	IENameid, name ");
                            sql.Append("FROM ieName WITH (NOLOCK) ");
                            sql.Append("WHERE Deleted = 0 ");
                            if (searchParams["isbatchreq"] == "1")
                            {
                                sql.Append("    AND batchrequired=1 ");
                            }
                            sql.Append("        AND Name LIKE @SearchStr + '%' ");
                            sql.Append("ORDER BY Name");

                            parameters.Add(new CPDBParameter("@SearchStr", DbType.String, searchFilter));
                            break;
                        }
                    // Two search types share the workgroup prefix search.
                    case SearchType.ExpenseWorkgroup:
                    case SearchType.WorkgroupsForTask:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            searchResult = WorkgroupNameValueList.GetWorkgroupsByInputLetter(searchFilter + "%", (short)pageSize);
                        }
                        break;
                    case SearchType.CustomCodeSettingsDefaultValue:
                        //Call the stored proc CP2009UDF_SearchUdfCodes
                        columnNames = new string[1];
                        columnNames[0] = "Description";

                        sql.Append("CP2009UDF_SearchUdfCodes");
                        commandType = CommandType.StoredProcedure;

                        // Parses "rid" again instead of using rid; the value is the same, so it
                        // passes the same id.
                        parameters.Add(new CPDBParameter("@ResourceId", DbType.Guid, new Guid(searchParams["rid"])));
                        // "fieldItem", "associateEntity" and "formula" are required keys and are
                        // passed as raw text.
                        parameters.Add(new CPDBParameter("@CodeTypes", DbType.String, searchParams["fieldItem"]));
                        parameters.Add(new CPDBParameter("@SearchStr", DbType.String, searchFilter));
                        // The procedure receives the incremented pageSize as its record cap.
                        parameters.Add(new CPDBParameter("@MaxRecords", DbType.Int32, pageSize));
                        parameters.Add(new CPDBParameter("@AssocEntity", DbType.String, searchParams["associateEntity"]));
                        parameters.Add(new CPDBParameter("@AssocFormula", DbType.String, searchParams["formula"]));

                        break;
                    // Lists reports flagged as Cognos reports whose type code is one of the five
                    // listed, with names containing the text.
                    case SearchType.CognosWorkspace:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            sql.AppendFormat(" SELECT	TOP {0} ", pageSize.ToString());
                            sql.Append(" 		rdd.ReportIdentifier ");
                            sql.Append(" 		, rdd.Name ");
                            sql.Append(" FROM	ReportDefinitionDescription rdd WITH (NOLOCK) ");
                            sql.Append(" WHERE	rdd.CognosReport = 0x1 ");
                            sql.Append(" 		AND rdd.CognosReportType IN ('r','ir','rv','e','d') ");
                            sql.Append(" 		AND rdd.Name LIKE N'%' + @SearchStr + '%' ");
                            sql.Append(" ORDER BY rdd.Name ");

                            parameters.Add(new CPDBParameter("@SearchStr", DbType.String, searchFilter));
                            break;
                        }
                    case SearchType.WorkflowTransition:
                        {
                            useCSLA = true;
                            // The columns are TransitionName, FromState and ToState, read for the
                            // state definition in "StateDefinitionId".
                            columnNames = new string[] { "TransitionName", "FromState", "ToState" };
                            searchResult = WorkflowStateTransitionNameValueList.GetList(new Guid(searchParams["StateDefinitionId"]), searchFilter);
                        }
                        break;
                    // Lists condition formulas. Without a billing office, the list is filtered by
                    // entity, or by the Request/Opportunity rule below. With a billing office,
                    // only that office's formulas are listed.
                    case SearchType.ConditionalFormulas:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            string boID = searchParams["BillingOfficeId"];
                            string entity = searchParams["Entity"];
                            string category = searchParams["Category"];
                            bool todo = false;

                            if (string.Compare(category, "Request", true) == 0
                                && string.Compare(entity, "Opportunity", true) == 0)
                            {
                                todo = true;
                            }

                            if (boID.Length == 0)
                            {
                                sql.Append("SELECT  ConditionFormulaId, FormulaName ");
                                sql.Append("FROM    UDFConditionFormula  WITH (NOLOCK) ");
                                if (todo)
                                {
                                    sql.Append("Where Entity in ('Opportunity','Request') And AvailToPR = 0x1 ");
                                }
                                else
                                {
                                    sql.Append("WHERE Entity = @Entity and FormulaName <> '' ");
                                }
                                sql.Append(" AND FormulaName LIKE N'%' + @SearchStr + '%' ");
                                sql.Append("ORDER BY FormulaName");
                            }
                            else
                            {
                                // Also returns the formula text, its display form and a constant
                                // ValidFormula of 1.
                                sql.Append("SELECT ConditionFormulaId, FormulaName, DispFormula, Formula, AvailToPR, 1 As ValidFormula ");
                                sql.Append("FROM UDFConditionFormula  WITH (NOLOCK) ");
                                sql.Append("WHERE BillingOfficeId=@BillingOfficeId and FormulaName <>'' ");
                                sql.Append(" AND FormulaName LIKE N'%' + @SearchStr + '%' ");
                                sql.Append("ORDER BY FormulaName");

                                // "BillingOfficeId" must be a GUID when it is non-empty.
                                parameters.Add(new CPDBParameter("@BillingOfficeId", DbType.Guid, new Guid(boID)));
                            }

                            // @Entity is added on every path.
                            parameters.Add(new CPDBParameter("@Entity", DbType.String, entity));
                            parameters.Add(new CPDBParameter("@SearchStr", DbType.String, searchFilter));
                        }
                        break;
                    case SearchType.ConfigConditionFilterFieldValues:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            string lookupId = searchParams["lookupid"];
                            string lookupObject = searchParams["lookupobject"];
                            string lookupType = searchParams["lookuptype"];
                            string levelType = searchParams["leveltype"];
                            string levelId = searchParams["levelid"];
                            string entity = searchParams["entity"];
                            // Only the exact text "1" gives true.
                            bool planningRequest = (searchParams["bplanningrequest"] == "1" ? true : false);
                            string billingOfficeId = searchParams["billingofficeid"];

                            // All lookup values are passed as raw strings; the factory receives
                            // the raw text.
                            searchResult = ConfigConditionFilterFieldValueNameValueList.GetFieldValueList(searchFilter,
                                            lookupId, lookupObject, lookupType, levelType, levelId, entity, planningRequest, billingOfficeId);
                        }
                        break;
                    // Returns a first row from ALLID's string value with a looked-up caption.
                    // Below it come up to pageSize - 1 non-deleted expense categories containing
                    // the text.
                    case SearchType.RecoverableTaxExpenseCategory:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            // ALLID is written into the SQL as a quoted literal, and the flag
                            // passed to F_GetStringLookup is 1 when CompanyProfile is "ITD",
                            // otherwise 0.
                            sql.AppendFormat("SELECT '{0}' AS Id, dbo.F_GetStringLookup(@LangId,40483, {1}) AS Name ", ALLID.ToString(), globalization.CompanyProfile == "ITD" ? 1 : 0);
                            sql.Append(" UNION ALL ");
                            sql.Append(" SELECT Id, Name FROM ");
                            // Worked numbers: max 20 gives pageSize 21, so TOP 20 here plus the
                            // first row returns at most 21 rows.
                            sql.AppendFormat(" (SELECT DISTINCT top {0} ", pageSize - 1);
                            sql.Append("		ec.Id ");
                            sql.Append("		, ec.Name ");
                            sql.Append("FROM 	ExpenseCategory ec WITH (NOLOCK) ");
                            sql.Append("WHERE 	ec.Deleted = 0x0 ");
                            sql.Append("        AND ec.Name LIKE '%' + @SearchString + '%' ESCAPE '|'");
                            // ORDER BY inside the derived table is allowed because of TOP; it
                            // decides which rows TOP keeps. The outer UNION ALL does not promise
                            // that order.
                            sql.Append("ORDER BY Name ");
                            sql.Append(" ) AS T ");

                            parameters.Add(new CPDBParameter("@LangId", DbType.String, globalization.LangId));
                            parameters.Add(new CPDBParameter("@SearchString", DbType.String, searchFilter));
                            break;
                        }
                    case SearchType.RecoverableTaxExpenseType:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            string expenseCategoryId = searchParams["expenseCategoryId"];

                            // Same first row as above, followed by the expense types of the
                            // category in "expenseCategoryId".
                            sql.AppendFormat("SELECT '{0}' AS Id, dbo.F_GetStringLookup(@LangId,40483, {1}) AS Name ", ALLID.ToString(), globalization.CompanyProfile == "ITD" ? 1 : 0);
                            sql.Append(" UNION ALL ");
                            sql.Append(" SELECT Id, Name FROM ");
                            sql.AppendFormat(" (SELECT DISTINCT top {0} ", pageSize - 1);
                            sql.Append("		et.ExpenseTypeId AS Id ");
                            sql.Append("		, et.Description AS Name ");
                            sql.Append("FROM 	ExpenseType et WITH (NOLOCK) ");
                            sql.Append("INNER JOIN 	ExpenseCategory ec WITH (NOLOCK) ");
                            sql.Append("        ON et.CategoryId = ec.Id ");
                            sql.Append("WHERE 	et.Deleted = 0x0 ");
                            sql.Append("        AND	ec.Deleted = 0x0 ");
                            sql.Append("        AND ec.Id = @CategoryId ");
                            sql.Append("        AND et.Description LIKE '%' + @SearchString + '%' ESCAPE '|'");
                            sql.Append("ORDER BY Name ");
                            sql.Append(" ) AS T ");

                            parameters.Add(new CPDBParameter("@LangId", DbType.String, globalization.LangId));
                            // "expenseCategoryId" must be a GUID.
                            parameters.Add(new CPDBParameter("@CategoryId", DbType.Guid, new Guid(expenseCategoryId)));
                            parameters.Add(new CPDBParameter("@SearchString", DbType.String, searchFilter));
                            break;
                        }
                    case SearchType.RecoverableTaxWorklocationGroup:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            // Same first row, followed by up to pageSize - 1 work location groups
                            // containing the text.
                            sql.AppendFormat("SELECT '{0}' AS Id, dbo.F_GetStringLookup(@LangId,40483, {1}) AS Name ", ALLID.ToString(), globalization.CompanyProfile == "ITD" ? 1 : 0);
                            sql.Append(" UNION ALL ");
                            sql.Append(" SELECT Id, Name FROM ");
                            sql.AppendFormat(" (SELECT DISTINCT top {0} ", pageSize - 1);
                            sql.Append("		wlg.WorkLocationGroupId AS Id ");
                            sql.Append("		, wlg.Name AS Name ");
                            sql.Append("FROM 	WorkLocationGroups wlg WITH (NOLOCK) ");
                            sql.Append("WHERE 	wlg.Deleted = 0x0 ");
                            sql.Append("        AND wlg.Name LIKE '%' + @SearchString + '%' ESCAPE '|'");
                            sql.Append("ORDER BY Name ");
                            sql.Append(" ) AS T ");

                            parameters.Add(new CPDBParameter("@LangId", DbType.String, globalization.LangId));
                            parameters.Add(new CPDBParameter("@SearchString", DbType.String, searchFilter));
                            break;
                        }
                    case SearchType.RecoverableTaxWorklocation:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            string workLocationGroupId = searchParams["workLocationGroupId"];

                            // Same first row, followed by work locations of the group in
                            // "workLocationGroupId", which must be a GUID.
                            sql.AppendFormat("SELECT '{0}' AS Id, dbo.F_GetStringLookup(@LangId,40483, {1}) AS Name ", ALLID.ToString(), globalization.CompanyProfile == "ITD" ? 1 : 0);
                            sql.Append(" UNION ALL ");
                            sql.Append(" SELECT Id, Name FROM ");
                            sql.AppendFormat(" (SELECT DISTINCT top {0} ", pageSize - 1);
                            sql.Append("		wl.WorkLocationId AS Id ");
                            sql.Append("		, wl.Name AS Name ");
                            sql.Append("FROM 	WorkLocations wl WITH (NOLOCK) ");
                            sql.Append("INNER JOIN 	WorkLocationGroups wlg WITH (NOLOCK) ");
                            sql.Append("        ON wlg.WorkLocationGroupId = wl.WorkLocationGroupId ");
                            sql.Append("WHERE 	wlg.Deleted = 0x0 ");
                            sql.Append("        AND	wl.Deleted = 0x0 ");
                            sql.Append("        AND wlg.WorkLocationGroupId = @WorkLocationGroupId ");
                            sql.Append("        AND wl.Name LIKE '%' + @SearchString + '%' ESCAPE '|'");
                            sql.Append("ORDER BY Name ");
                            sql.Append(" ) AS T ");

                            parameters.Add(new CPDBParameter("@LangId", DbType.String, globalization.LangId));
                            parameters.Add(new CPDBParameter("@WorkLocationGroupId", DbType.Guid, new Guid(workLocationGroupId)));
                            parameters.Add(new CPDBParameter("@SearchString", DbType.String, searchFilter));
                            break;
                        }
                    // Lists active, non-deleted tax schedules containing the text that have at
                    // least one tax code effective on or before "effDate". Each row shows the
                    // earliest such effective date.
                    case SearchType.TaxSchedule:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            // Uses pageSize - 1, so max 20 gives TOP 20.
                            sql.AppendFormat(" SELECT DISTINCT TOP {0} ", pageSize - 1);
                            sql.Append("             ts.TaxScheduleId, ");
                            sql.Append("             ts.Name, ");
                            sql.Append("             Min(tstt.EffectiveDate) AS EffectiveDate ");
                            sql.Append(" FROM     TaxSchedule ts WITH (NOLOCK) ");
                            sql.Append(" INNER JOIN TaxSchedToTaxCode tstt WITH (NOLOCK) ");
                            sql.Append("            ON ts.TaxScheduleId = tstt.TaxScheduleId ");
                            sql.Append(" WHERE    ts.Deleted = 0x0 ");
                            sql.Append("          AND ts.[Status] = 0x1 ");
                            sql.Append("          AND ts.Name LIKE '%' + @SearchString + '%' ESCAPE '|'");
                            // DATEDIFF(dd, EffectiveDate, @effDate) >= 0 keeps codes whose
                            // effective day is the same as or earlier than @effDate.
                            sql.Append("          AND DATEDIFF(dd, tstt.EffectiveDate, @effDate) >= 0  ");
                            sql.Append(" GROUP BY ts.TaxScheduleId, ");
                            sql.Append("          ts.Name ");
                            sql.Append(" ORDER BY ts.Name ");

                            string effDate = searchParams["effDate"];
                            if (effDate == "") // In case invoice date is empty, use 1900-01-01 because system wont compare
                            {
                                effDate = "1900-01-01";
                            }

                            // Parsed with the server's current culture; non-date text throws
                            // FormatException.
                            parameters.Add(new CPDBParameter("@effDate", DbType.DateTime, Convert.ToDateTime(effDate)));
                            parameters.Add(new CPDBParameter("@SearchString", DbType.String, searchFilter));
                            break;
                        }
                    case SearchType.TaxWorkLocationGroups:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // These tax lookups pass pageSize as an int and the raw text.
                            searchResult = WorkLocationGroupNameValueList.GetWorkLocationGroupsByInputLetter(searchFilter, pageSize);
                        }
                        break;
                    case SearchType.TaxWorkLocations:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Needs "worklocationgroupid" as a GUID.
                            searchResult = WorkLocationNameValueList.GetWorkLocationByInputLetter(new Guid(searchParams["worklocationgroupid"]), searchFilter, pageSize);
                        }
                        break;
                    case SearchType.TaxWorkCodeCategories:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            searchResult = WorkCodeCategoriesNameValueList.GetWorkCodeCategoriesByInputLetter(searchFilter, pageSize);
                        }
                        break;
                    case SearchType.TaxWorkCodes:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Needs "workcodecategoryid" as a GUID.
                            searchResult = WorkCodesNameValueList.GetWorkCodesByInputLetter(new Guid(searchParams["workcodecategoryid"]), searchFilter, pageSize);
                        }
                        break;
                    case SearchType.ProductCategories:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            searchResult = ProductCategoryNameValueList.GetProductCategoriesByInputLetter(searchFilter, pageSize);
                        }
                        break;
                    case SearchType.ProductCategoriesNotEmpty:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            searchResult = ProductCategoryNameValueList.GetProductCategoriesNotEmptyByInputLetter(searchFilter, pageSize);
                        }
                        break;
                    // Same first row plus pageSize - 1 shape as the recoverable tax lists, for
                    // products in the category given by "productcategoryid".
                    case SearchType.Products:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            string productCategoryId = searchParams["productcategoryid"];

                            sql.AppendFormat("SELECT '{0}' AS Id, dbo.F_GetStringLookup(@LangId,40483, {1}) AS Name ", ALLID.ToString(), globalization.CompanyProfile == "ITD" ? 1 : 0);
                            sql.Append(" UNION ALL ");
                            sql.Append(" SELECT Id, Name AS Name FROM ");
                            sql.AppendFormat(" (SELECT DISTINCT top {0} ", pageSize - 1);
                            sql.Append("		p.ProductId AS Id ");
                            sql.Append("		, p.ProductName AS Name ");
                            sql.Append("FROM 	Product p WITH (NOLOCK) ");
                            sql.Append("INNER JOIN 	ProductCategory pc WITH (NOLOCK) ");
                            sql.Append("        ON pc.ProductCategoryId = p.ProductCategoryId ");
                            sql.Append("WHERE 	pc.Deleted = 0x0 ");
                            sql.Append("        AND	p.Deleted = 0x0 ");
                            sql.Append("        AND pc.ProductCategoryId = @ProductCategoryId ");
                            sql.Append("        AND p.ProductName LIKE '%' + @SearchString + '%' ESCAPE '|'");
                            sql.Append("ORDER BY ProductName ");
                            sql.Append(" ) AS T ");

                            parameters.Add(new CPDBParameter("@LangId", DbType.String, globalization.LangId));
                            // "productcategoryid" must be a GUID.
                            parameters.Add(new CPDBParameter("@ProductCategoryId", DbType.Guid, new Guid(productCategoryId)));
                            parameters.Add(new CPDBParameter("@SearchString", DbType.String, searchFilter));
                            break;
                        }
                    case SearchType.ProjectPhase:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            searchResult = PhaseNameValueList.GetTaskPhasesByInputLetter(searchFilter, pageSize);
                        }
                        break;
                    case SearchType.FixedFeesForTask:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Needs "EngagementId" as a GUID; the text becomes a prefix pattern.
                            searchResult = EngagementFixedFeeNameValueList.GetFixedFeesForTask(new Guid(searchParams["EngagementId"]), searchFilter + "%", pageSize);
                        }
                        break;
                    // Four search types share the PM_DDWorkLocCode procedure and differ only in
                    // @ListType: "WC" by default, "W", "LG" or "L".
                    case SearchType.WorkCodeCategoryForTask:
                    case SearchType.WorkCodeForTask:
                    case SearchType.WorkGroupLocationForTask:
                    case SearchType.WorkLocationForTask:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            commandType = CommandType.StoredProcedure;
                            string location = "WC";
                            // Convert.ToBoolean takes "true" or "false" in any letter case and
                            // turns null into false; any other text throws.
                            bool fromFilter = Convert.ToBoolean(searchParams["FromFilter"]);
                            if (searchType == SearchType.WorkCodeForTask)
                            {
                                location = "W";
                            }
                            else if (searchType == SearchType.WorkGroupLocationForTask)
                            {
                                location = "LG";
                            }
                            else if (searchType == SearchType.WorkLocationForTask)
                            {
                                location = "L";
                            }

                            sql.Append("PM_DDWorkLocCode");
                            parameters.Add(new CPDBParameter("@ProjectId", DbType.Guid, new Guid(searchParams["ProjectId"])));
                            parameters.Add(new CPDBParameter("@ResourceId", DbType.Guid, new Guid(searchParams["rid"])));
                            parameters.Add(new CPDBParameter("@ListType", DbType.String, location));

                            // Filter mode always sends entity type "TSK" with null task and parent
                            // ids, and does not read "TaskId".
                            if (fromFilter)
                            {
                                parameters.Add(new CPDBParameter("@EntityType", DbType.String, "TSK"));
                                parameters.Add(new CPDBParameter("@TaskId", DbType.Guid, System.DBNull.Value));
                                parameters.Add(new CPDBParameter("@ParentId", DbType.Guid, System.DBNull.Value));
                            }
                            else
                            {
                                parameters.Add(new CPDBParameter("@EntityType", DbType.String, searchParams["EntityType"]));
                                parameters.Add(new CPDBParameter("@TaskId", DbType.Guid, new Guid(searchParams["TaskId"])));

                                // The parent id is sent only for the W and L lists, whose items
                                // sit under a parent, and only when a non-empty value is present;
                                // otherwise DBNull is sent.
                                if ((location == "W" | location == "L") && searchParams.ContainsKey("ParentId") && !string.IsNullOrEmpty(searchParams["ParentId"]))
                                {
                                    parameters.Add(new CPDBParameter("@ParentId", DbType.Guid, new Guid(searchParams["ParentId"])));
                                }
                                else
                                {
                                    parameters.Add(new CPDBParameter("@ParentId", DbType.Guid, System.DBNull.Value));
                                }
                            }

                            parameters.Add(new CPDBParameter("@StrSearch", DbType.String, searchFilter));
                            // Sends the incremented pageSize as the record cap.
                            parameters.Add(new CPDBParameter("@MaxRecordCount", DbType.Int32, pageSize));
                            parameters.Add(new CPDBParameter("@FromPMFilter", DbType.Boolean, fromFilter));
                            break;
                        }
                    case SearchType.RequestForTask:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            commandType = CommandType.StoredProcedure;

                            // Runs PM_DDOrgRequest for the "rid" user with the text and the record
                            // cap.
                            sql.Append("PM_DDOrgRequest");
                            parameters.Add(new CPDBParameter("@ResourceId", DbType.Guid, new Guid(searchParams["rid"])));
                            parameters.Add(new CPDBParameter("@StrSearch", DbType.String, searchFilter));
                            parameters.Add(new CPDBParameter("@MaxRecordCount", DbType.Int32, pageSize));
                            break;
                        }
                    case SearchType.ResourcesForTask:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            commandType = CommandType.StoredProcedure;

                            sql.Append("PM_DDResource");
                            parameters.Add(new CPDBParameter("@ProjectId", DbType.Guid, new Guid(searchParams["ProjectId"])));
                            parameters.Add(new CPDBParameter("@ResourceId", DbType.Guid, new Guid(searchParams["rid"])));
                            // @IncludeGroup is always false here.
                            parameters.Add(new CPDBParameter("@IncludeGroup", DbType.Boolean, false));
                            parameters.Add(new CPDBParameter("@StrSearch", DbType.String, searchFilter));
                            parameters.Add(new CPDBParameter("@MaxRecordCount", DbType.Int32, pageSize));
                            break;
                        }
                    case SearchType.GlobalWorkgroupsForTask:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            searchResult = GlobalWorkgroupNameValueList.GetWorkgroupsByInputLetter(searchFilter + "%", (short)pageSize);
                        }
                        break;
                    case SearchType.RequestedResourceForTask:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            commandType = CommandType.StoredProcedure;

                            // Runs PM_DDResRequest with only the text and the cap.
                            sql.Append("PM_DDResRequest");
                            parameters.Add(new CPDBParameter("@StrSearch", DbType.String, searchFilter));
                            parameters.Add(new CPDBParameter("@MaxRecordCount", DbType.Int32, pageSize));
                            break;
                        }
                    case SearchType.ProductsForTask:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            searchResult = ProductNameValueList.GetProductsForTaskByInputLetter(searchFilter, (short)pageSize);
                        }
                        break;
                    case SearchType.RSWEditEntityByType:
                        columnNames = new string[1];
                        columnNames[0] = "Name";
                        commandType = CommandType.StoredProcedure;

                        // Runs RSW_SearchEntityForEdit for the entity type in "EntityType" and the
                        // "rid" user.
                        sql.Append("RSW_SearchEntityForEdit");
                        parameters.Add(new CPDBParameter("@EntityType", DbType.String, searchParams["EntityType"]));
                        parameters.Add(new CPDBParameter("@UserId", DbType.Guid, new Guid(searchParams["rid"])));
                        parameters.Add(new CPDBParameter("@SearchFor", DbType.String, searchFilter));
                        parameters.Add(new CPDBParameter("@MaxRecordCount", DbType.Int32, pageSize));
                        break;

                    case SearchType.ResourceRequestCustomer:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Scoped to rid; the text becomes a prefix pattern.
                            searchResult = CustomerNameValueList.GetResourceRequestCustomers(rid, searchFilter + "%", (short)pageSize);
                        }
                        break;

                    case SearchType.ResourceRequestEngagement:
                        {
                            List<EngagementNameValueList.EngagementResult> data = new List<EngagementNameValueList.EngagementResult>();
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Copies each engagement into a new result using the list key as the
                            // id, keeping the customer, billing-office and staffing-workgroup
                            // fields.
                            foreach (NameValueListBase<Guid, EngagementNameValueList.EngagementResult>.NameValuePair item in EngagementNameValueList.GetResourceRequestEngagements(rid, new Guid(searchParams["CustomerId"]), searchFilter + "%", (short)pageSize))
                            {
                                data.Add(new EngagementNameValueList.EngagementResult(item.Key, item.Value.Name, item.Value.CustId, item.Value.CustName, item.Value.BillingOfficeId, item.Value.BillingOfficeDescription, item.Value.StaffingWg, item.Value.StaffingWorkgroupName, item.Value.ResourceRequestLevel));

                            }
                            searchResult = data;
                            break;
                        }

                    case SearchType.ResourceRequestProject:
                        {
                            List<ProjectsNameValueList.ProjectResult> data = new List<ProjectsNameValueList.ProjectResult>();
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Copies each project into a new result using the key as the id,
                            // keeping customer, engagement, billing-office and staffing fields.
                            foreach (NameValueListBase<Guid, ProjectsNameValueList.ProjectResult>.NameValuePair item in ProjectsNameValueList.GetResourceRequestProjects(rid, new Guid(searchParams["CustomerId"]), new Guid(searchParams["EngagementId"]), searchFilter + "%", (short)pageSize))
                            {
                                data.Add(new ProjectsNameValueList.ProjectResult(item.Key, item.Value.Name, item.Value.CustomerId, item.Value.CustomerName, item.Value.EngagementId, item.Value.EngagementName, item.Value.BillingOfficeId, item.Value.BillingOfficeDescription, item.Value.StaffingWorkgroupId, item.Value.StaffingWorkgroupName, item.Value.ResourceRequestLevel));

                            }
                            searchResult = data;
                            break;
                        }

                    case SearchType.ResourceRequestTask:
                        {
                            useCSLA = true;
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Needs "ProjectId" as a GUID; the tasks are scoped to rid.
                            searchResult = TaskNameValueList.GetProjectRelatedTasksForResourceRequest(rid, new Guid(searchParams["ProjectId"]), searchFilter + "%", (short)pageSize);
                            break;
                        }
                    // Lists accessible, non-deleted customers whose names start with the text and
                    // that have a qualifying project task. The project must have the service
                    // scheduler enabled and be active. The task must be a live leaf that is not
                    // open, completed, draft or milestone. rid must manage the project in one of
                    // four ways.
                    case SearchType.ServiceSchedulerCustomer:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";

                            sql.AppendFormat(" SELECT TOP {0} c.CustomerId, c.FullName as Name ", pageSize.ToString());
                            sql.Append(" FROM	Customer c WITH (NOLOCK) ");
                            sql.Append(" INNER JOIN [dbo].[AccessCheck_Customer] ac ON ac.CustomerId = c.CustomerId AND ac.ResourceId = @ResourceId AND ac.Accessible = 0x1 ");
                            sql.Append(" WHERE	c.Deleted=0x0 AND c.FullName LIKE @SearchStr + '%'  AND EXISTS(SELECT TOP 1 1 FROM  Project p  WITH (NOLOCK) ");
                            sql.Append(" INNER JOIN Tasks t WITH (NOLOCK) ON  p.CustomerId= c.CustomerId AND p.ProjectId= t.ProjectId AND p.Deleted=0x0 AND t.Deleted=0x0 ");
                            sql.Append(" AND p.ServiceSchedulerEnabled = 0x1 ");
                            sql.Append(" AND p.ProjectStatus = 'A' AND t.OpenTask = 0x0 AND t.Completed = 0x0 AND t.Draft = 0x0 AND t.Milestone =0x0 ");
                            // The four EXISTS tests accept a direct manager, a co-manager through
                            // a current workgroup membership, a billing-office co-manager, or a
                            // member of a billing-office co-manage workgroup.
                            sql.Append(" AND ( EXISTS( ");
                            sql.Append(" SELECT TOP 1 m.ProjectId  ");
                            sql.Append(" FROM ManageMember m WITH (NOLOCK)  ");
                            sql.Append(" WHERE m.ProjectId = p.ProjectId ");
                            sql.Append("    AND m.ResourceId = @ResourceId ) ");
                            sql.Append(" OR EXISTS(  ");
                            sql.Append(" SELECT TOP 1 com.ProjectId ");
                            sql.Append(" FROM ProjectComanageMember com WITH (NOLOCK)  ");
                            sql.Append(" INNER JOIN WorkgroupMember wm WITH (NOLOCK) ON wm.WorkgroupId = com.WorkgroupId  ");
                            sql.Append("    AND com.ResourceId = @ResourceId  ");
                            sql.Append("    AND wm.ResourceId = @ResourceId  ");
                            sql.Append("    AND wm.Historical = 0x00 ");
                            sql.Append("    AND com.ProjectId = p.ProjectId ) ");
                            sql.Append(" OR EXISTS(  ");
                            sql.Append(" SELECT TOP 1 pr.ProjectId ");
                            sql.Append(" FROM Project pr WITH (NOLOCK)  ");
                            sql.Append(" INNER JOIN Engagement e WITH (NOLOCK) ON e.EngagementId = pr.EngagementId ");
                            sql.Append(" INNER JOIN BOCoManageRes bo WITH (NOLOCK) ON bo.BillingOfficeId = e.BillingOfficeId ");
                            sql.Append(" INNER JOIN WorkgroupMember wm WITH (NOLOCK) ON wm.ResourceId = bo.ResourceId  ");
                            sql.Append("    AND wm.ResourceId = @ResourceId  ");
                            sql.Append("    AND wm.Historical = 0x00 ");
                            sql.Append("    AND pr.ProjectId = p.ProjectId ) ");
                            sql.Append(" OR EXISTS(  ");
                            sql.Append(" SELECT TOP 1 pr.ProjectId ");
                            sql.Append(" FROM Project pr WITH (NOLOCK)  ");
                            sql.Append(" INNER JOIN Engagement e WITH (NOLOCK) ON e.EngagementId = pr.EngagementId ");
                            sql.Append(" INNER JOIN BOCoManageWkgrp bow WITH (NOLOCK) ON bow.BillingOfficeId = e.BillingOfficeId ");
                            sql.Append(" INNER JOIN WorkgroupMember wm WITH (NOLOCK) ON wm.WorkgroupId = bow.WorkgroupId  ");
                            sql.Append("    AND wm.ResourceId = @ResourceId  ");
                            sql.Append("    AND wm.Historical = 0x00 ");
                            sql.Append("    AND pr.ProjectId = p.ProjectId ) ");
                            sql.Append(" ) ");
                            sql.Append(" AND NOT EXISTS(SELECT TOP 1 1 FROM Tasks st WITH (NOLOCK) ");
                            sql.Append(" WHERE st.ProjectId = t.ProjectId ");
                            sql.Append(" AND st.Deleted = 0x0 ");
                            // Leaf test: for t.WBS "2", a task with WBS "2.1" begins with "2.", so
                            // t is excluded. A task with WBS "21" does not begin with "2." and
                            // does not block it.
                            sql.Append(" AND t.WBS + N'.' = LEFT(st.WBS, LEN(t.WBS) + 1) ) ");
                            sql.Append(" ) ");
                            sql.Append(" ORDER BY c.FullName ");
                            parameters.Add(new CPDBParameter("@ResourceId", DbType.Guid, rid));
                            parameters.Add(new CPDBParameter("@SearchStr", DbType.String, searchFilter));
                        }
                        break;
                    case SearchType.ResourceLocation:
                        {
                            columnNames = new string[1];
                            columnNames[0] = "Name";
                            // Lists non-deleted resource locations whose descriptions start with
                            // the text, with no row limit.
                            sql.Append("SELECT ResourceLocationId, Description FROM ResourceLocation WITH (NOLOCK) WHERE Deleted = 0x0 AND Description LIKE @SearchStr + '%' ORDER BY Description");
                            parameters.Add(new CPDBParameter("@SearchStr", DbType.String, searchFilter));
                        }
                        break;

                }

                // Every result flows through these assignments, including defaults when no case
                // matched, so consumers always get a filled criteria object.
                searchCriteria.UseCSLA = useCSLA;
                searchCriteria.SearchType = searchType;
                searchCriteria.NameValueList = searchResult;
                searchCriteria.ColumnNames = columnNames;
                // The StringBuilder itself is stored, not a string copy, so the criteria holds the
                // same builder that the switch filled.
                searchCriteria.Sql = sql;
                searchCriteria.CommandType = commandType;
                searchCriteria.DbParams = parameters;
            }
            catch
            {
                // A bare throw keeps the original exception type and stack trace.
                throw;
            }

            return searchCriteria;
        }

    }
}
