/*
 * Loads read-only lists of fixed fee schedule rows from SQL Server. Each entry is keyed by the
 * row's fixedfeeid and holds a Result object as its value. Each public factory wraps its arguments
 * in its own nested criteria type and passes that to the CSLA data portal, which calls the
 * DataPortal_Fetch overload whose parameter type matches. Every fetch first turns off list-change
 * events and the read-only flag. It then builds a SQL string, binds parameters, reads rows through
 * CPSafeDataReader into one of the Result constructors, and restores both flags. The five queries
 * differ in filter, joins and the constructor they fill, so most Result properties are populated
 * only by some factories.
 */
using System;
using System.Text;
using System.Data;
using System.Data.Common;

using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

using Csla;
using Csla.Data;

using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Represents a read-only list of NVP
    /// items of fixed fee schedule entries keyed by fixed fee id
    /// </summary>
    [Serializable()]
    public partial class EngagementsFixedFeeNameValueList : CPNameValueListBase<System.Guid, EngagementsFixedFeeNameValueList.Result>
    {
        #region Factory Methods

        /// <summary>
        /// Returns undeleted rows from every engagement that pass the fixed parent-id filter. A
        /// maxRecords above zero caps the count, while zero or a negative number returns all of
        /// them.
        /// </summary>
        public static EngagementsFixedFeeNameValueList GetFixedFeeList(int maxRecords)
        {
            // DataPortal.Fetch creates the list and calls the overload taking
            // CriteriaGetFixedFeeList. A SQL failure reaches the caller as the data portal's
            // exception.
            return Csla.DataPortal.Fetch<EngagementsFixedFeeNameValueList>(new CriteriaGetFixedFeeList(maxRecords));
        }

        /// <summary>
        /// Type picks the query shape. "ffi" in any letter case computes HasUsed and matches only
        /// ScheduleItem '1' rows. Any other non-null string matches the row whatever its
        /// ScheduleItem flag and leaves HasUsed null. A null Type makes the fetch throw.
        /// </summary>
        public static EngagementsFixedFeeNameValueList GetFixedFeeById(System.Guid FixedFeeId, string Type)
        {
            // This is the only factory whose Result objects carry alt names, creator and updater
            // names, and GLACode.
            return Csla.DataPortal.Fetch<EngagementsFixedFeeNameValueList>(new CriteriaGetFixedFeeById(FixedFeeId, Type));
        }

        /// <summary>
        /// Returns the engagement's undeleted ScheduleItem '0' rows, ordered by billing date. Each
        /// row carries its parent row's deliverable and billing date, and a flag saying whether
        /// live ScheduleItem '1' rows point back at it.
        /// </summary>
        public static EngagementsFixedFeeNameValueList GetFixedFeeByEngagementId(System.Guid EngagementId)
        {
            return Csla.DataPortal.Fetch<EngagementsFixedFeeNameValueList>(new CriteriaGetFixedFeeByEngagementId(EngagementId));
        }

        /// <summary>
        /// Returns the engagement's undeleted ScheduleItem '1' rows, grouped by parent and then
        /// ordered by billing date. Each row carries HasUsed and its parent's billing amount.
        /// </summary>
        public static EngagementsFixedFeeNameValueList GetFixedFeeItemByEngagementId(System.Guid EngagementId)
        {
            return Csla.DataPortal.Fetch<EngagementsFixedFeeNameValueList>(new CriteriaGetFixedFeeItemByEngagementId(EngagementId));
        }

        /// <summary>
        /// Returns the undeleted ScheduleItem '1' rows whose parentfixedfeeid equals the given id,
        /// ordered by billing date. The results carry ids only, with no joined names.
        /// </summary>
        public static EngagementsFixedFeeNameValueList GetByParentFixedFeeId(System.Guid FixedFeeId)
        {
            return Csla.DataPortal.Fetch<EngagementsFixedFeeNameValueList>(new CriteriaGetByParentFixedFeeId(FixedFeeId));
        }

        #endregion

        #region Data Access

        #region Fetch

        /// <summary>
        /// Load the list data. 
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetFixedFeeList criteria)
        {
            // Suppresses a ListChanged notification for every added row while loading. Events are
            // turned back on after the loop.
            this.RaiseListChangedEvents = false;
            // A CSLA name/value list refuses Add while IsReadOnly is true, so the flag is lowered
            // for the load and raised again once every row is in.
            this.IsReadOnly = false;

            // CPUtilities supplies the database object, and the command and reader below are built
            // from it.
            SqlDatabase _db = CPUtilities.CreateDatabase();

            // The number only sets the starting buffer size. The builder grows if the text is
            // longer.
            StringBuilder sqlText = new StringBuilder(650); //650
            // The TOP clause and the @MaxRecords parameter are added under the same test, because
            // SQL Server rejects text that references an undeclared variable. Example: 50 yields
            // "top (@MaxRecords)" bound to 50, while 0 or -5 yields no TOP and no parameter.
            if (criteria.MaxRecords > 0)
            {
                sqlText.Append("SELECT   top (@MaxRecords) f.engagementid, ");
            }
            else
            {
                sqlText.Append("SELECT   f.engagementid, ");
            }
            sqlText.Append("               e.name AS engagementname, ");
            sqlText.Append("               f.customerid, ");
            sqlText.Append("               c.name AS customername, ");
            sqlText.Append("               f.fixedfeeid, ");
            sqlText.Append("               f.billingdate, ");
            // ISNULL turns a missing amount into 0, so BillingAmount is not null for rows from
            // this query.
            sqlText.Append("               Isnull(f.billingamount, 0) billingamount, ");
            sqlText.Append("               f.deliverable, ");
            sqlText.Append("               f.billed ");
            sqlText.Append("FROM     fixedfeeschedule f WITH (NOLOCK) ");
            // The outer joins keep a schedule row even when its engagement or customer row is
            // absent. The name columns are then NULL for that row.
            sqlText.Append("         LEFT OUTER JOIN engagement e WITH (NOLOCK) ");
            sqlText.Append("           ON e.engagementid = f.engagementid ");
            sqlText.Append("         LEFT OUTER JOIN customer c WITH (NOLOCK) ");
            sqlText.Append("           ON c.customerid = f.customerid ");
            sqlText.Append("WHERE    f.deleted = CAST(0 AS BIT) ");
            // The parent id is compared with a literal, so any row carrying a different parent id
            // is left out of this list.
            sqlText.Append("         AND f.parentfixedfeeid = '{00000000-0000-0000-0000-000000000000}' ");
            // Sorting uses the engagementname alias. Rows with no joined engagement have a NULL
            // name, which SQL Server puts first in ascending order.
            sqlText.Append("ORDER BY engagementname");

            // The using blocks dispose the command and the reader even if reading throws part way.
            using (DbCommand cm = CPUtilities.GetSqlStringCommand(_db, sqlText.ToString()))
            {
                // This mirrors the test that chose the SELECT prefix. If the two drift apart, the
                // text and the parameter list stop agreeing.
                if (criteria.MaxRecords > 0)
                {
                    _db.AddInParameter(cm, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
                }

                // Columns are read by alias name, so renaming an alias in the SQL text needs the
                // same change in the matching Get call.
                using (CPSafeDataReader dr = new CPSafeDataReader(_db.ExecuteReader(cm)))
                {
                    while (dr.Read())
                    {
                        // fixedfeeid is used twice, as the pair's key and as Result.FixedFeeId.
                        // These nine arguments match the Result constructor that also sets
                        // CustomerName and EngagementName. Several neighbouring parameters share
                        // the Guid or string type, so a swapped argument compiles without warning.
                        this.Add(new NameValuePair(dr.GetGuid("fixedfeeid"),
                                    new Result(dr.GetGuid("fixedfeeid"),
                                                dr.GetGuid("customerid"),
                                                dr.GetString("customername"),
                                                dr.GetGuid("engagementid"),
                                                dr.GetString("engagementname"),
                                                dr.GetSmartDate("billingdate"),
                                                dr.GetNullableDecimal("billingamount"),
                                                dr.GetString("deliverable"),
                                                dr.GetBoolean("billed"))));
                    }
                }
            }

            // Raised only after the last row is added, so callers receive a list they cannot
            // modify.
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Loads rows with the given fixedfeeid, joined to the engagement, its customer, two GL
        /// codes, the revenue method, the work tables, the creating and updating resources and the
        /// invoice GL code. It is the only fetch that fills the alt-name, resource-name and GLACode
        /// fields.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetFixedFeeById criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            SqlDatabase _db = CPUtilities.CreateDatabase();

            StringBuilder sqlText = new StringBuilder(2050);
            sqlText.Append("SELECT f.customerid, ");
            sqlText.Append("       f.engagementid, ");
            sqlText.Append("       f.fixedfeeid, ");
            sqlText.Append("       f.billingdate, ");
            sqlText.Append("       f.billingamount, ");
            sqlText.Append("       f.deliverable, ");
            sqlText.Append("       f.billed, ");
            sqlText.Append("       f.createdon, ");
            sqlText.Append("       f.createdby, ");
            sqlText.Append("       f.updatedon, ");
            sqlText.Append("       f.updatedby, ");
            // ISNULL gives 0 for a missing revenue method, so Convert.ToInt16 below always
            // receives a number. A stored value outside the Int16 range would throw
            // OverflowException there.
            sqlText.Append("       Isnull(f.revenuemethod, 0) revenuemethod, ");
            sqlText.Append("       f.ppc, ");
            sqlText.Append("       f.revtent, ");
            sqlText.Append("       f.revrec, ");
            sqlText.Append("       f.drgl, ");
            sqlText.Append("       f.crgl, ");
            sqlText.Append("       f.revadj, ");
            sqlText.Append("       f.rrupdate, ");
            sqlText.Append("       f.userdefinedfixedfeeid, ");
            sqlText.Append("       f.prepaid, ");
            sqlText.Append("       f.parentfixedfeeid, ");
            // Each description falls back to an empty string when its GL code or revenue method
            // row is absent.
            sqlText.Append("       Isnull(g1.DESCRIPTION, '') drgldescription, ");
            sqlText.Append("       Isnull(g2.DESCRIPTION, '') crgldescription, ");
            sqlText.Append("       Isnull(r.DESCRIPTION, '') revenuemethoddescription, ");
            sqlText.Append("       f.worklocationgroupid, ");
            sqlText.Append("       wlg.name worklocationgroup, ");
            sqlText.Append("       f.worklocationid, ");
            sqlText.Append("       wl.name worklocation, ");
            sqlText.Append("       f.workcodecategoryid, ");
            sqlText.Append("       wcc.name workcodecategory, ");
            sqlText.Append("       f.workcodeid, ");
            sqlText.Append("       wc.name workcode, ");
            // These constant columns exist so the reader finds parentdeliverable,
            // parentbillingdate and hasscheduleitems. Every row gets an empty ParentDeliverable
            // and NULL for the other two.
            sqlText.Append("       '' parentdeliverable, NULL parentbillingdate, NULL hasscheduleitems, ");
            // ISNULL swaps a NULL invoice GL id for a fixed GUID literal, so InvoiceGLAId is not
            // null from this query.
            sqlText.Append("       isnull(f.invoiceglaid,'00000000-0000-0000-0000-000000000000') invoiceglaid,  ");
            sqlText.Append("        f.invoicewhentaskcompleted, ");
            sqlText.Append("        f.donotinvoice, ");
            sqlText.Append("        f.allowtasklink, ");
            // Lowering the case lets both "FFI" and "ffi" match. This test and the one after the
            // WHERE clause must stay in step, since together they define the "ffi" shape.
            if (criteria.Type.ToString().ToLower() == "ffi")
            {
                // HasUsed is 1 when an undeleted Tasks row or an undeleted EngRequestBillingRule
                // row references this fixed fee, when Billed is 1, or when RevRec holds any value.
                // Otherwise it is 0. The WHEN branches are tried in order and the first true one
                // wins.
                sqlText.Append("HasUsed = CASE WHEN EXISTS(SELECT 1 FROM Tasks  WITH (NOLOCK) WHERE Tasks.FixedFeeId=F.FixedFeeId AND Deleted = CAST(0 AS BIT)) THEN CAST(1 AS BIT) ");
                sqlText.Append("                   WHEN EXISTS(SELECT 1 FROM EngRequestBillingRule  WITH (NOLOCK) WHERE EngRequestBillingRule.FixedFeeId=F.FixedFeeId AND Deleted = CAST(0 AS BIT)) THEN CAST(1 AS BIT) ");
                sqlText.Append("                   WHEN Billed=1 THEN CAST(1 AS BIT) ");
                sqlText.Append("                   WHEN f.RevRec IS NOT NULL THEN CAST(1 AS BIT) ");
                sqlText.Append("                   ELSE CAST(0 AS BIT) END, ");
            }
            else
            {
                // For other types HasUsed is a NULL column, so the Result receives null instead of
                // false. The trailing comma keeps the column list valid before engagementname.
                sqlText.Append(" NULL HasUsed,  ");
            }
            sqlText.Append("        en.name engagementname, ");
            sqlText.Append("        en.alternatename engagementaltname, ");
            sqlText.Append("        cus.name customername, ");
            sqlText.Append("        cus.alternatename customeraltname, ");
            sqlText.Append("        isnull(r1.name, '') createdbyname, ");
            sqlText.Append("        isnull(r1.alternatename, '') createdbyaltname, ");
            sqlText.Append("        isnull(r2.name, '') updatedbyname, ");
            sqlText.Append("        isnull(r2.alternatename, '') updatedbyaltname, ");
            sqlText.Append("        isnull(g.description, '') GLACode ");
            sqlText.Append("FROM   fixedfeeschedule f WITH (NOLOCK) ");
            // Inner joins drop the row entirely if its engagement, or that engagement's customer,
            // is missing, which leaves the list empty. The customer here is reached through the
            // engagement, not through f.customerid.
            sqlText.Append("       INNER JOIN engagement en WITH (NOLOCK) ");
            sqlText.Append("         ON f.engagementid = en.engagementid ");
            sqlText.Append("       INNER JOIN customer cus WITH (NOLOCK) ");
            sqlText.Append("         ON cus.customerid = en.customerid ");
            sqlText.Append("       LEFT OUTER JOIN glacodes g1 WITH (NOLOCK) ");
            sqlText.Append("         ON f.drgl = g1.id ");
            sqlText.Append("       LEFT OUTER JOIN glacodes g2 WITH (NOLOCK) ");
            sqlText.Append("         ON f.crgl = g2.id ");
            sqlText.Append("       LEFT OUTER JOIN revenuemethod r WITH (NOLOCK) ");
            sqlText.Append("         ON f.revenuemethod = r.revenuemethod ");
            sqlText.Append("       LEFT OUTER JOIN worklocationgroups wlg WITH (NOLOCK) ");
            sqlText.Append("         ON f.worklocationgroupid = wlg.worklocationgroupid ");
            sqlText.Append("       LEFT OUTER JOIN worklocations wl WITH (NOLOCK) ");
            sqlText.Append("         ON f.worklocationid = wl.worklocationid ");
            sqlText.Append("       LEFT OUTER JOIN workcodecategories wcc WITH (NOLOCK) ");
            sqlText.Append("         ON f.workcodecategoryid = wcc.workcodecategoryid ");
            sqlText.Append("       LEFT OUTER JOIN workcodes wc WITH (NOLOCK) ");
            sqlText.Append("         ON f.workcodeid = wc.workcodeid ");
            // Resources is joined twice, for the creator and for the updater. ISNULL above turns
            // each name into an empty string when no resource matches.
            sqlText.Append("       LEFT OUTER JOIN Resources r1 WITH (NOLOCK) ");
            sqlText.Append("         ON r1.resourceid = f.createdby ");
            sqlText.Append("       LEFT OUTER JOIN Resources r2 WITH (NOLOCK) ");
            sqlText.Append("         ON r2.resourceid = f.updatedby ");
            // GLACode is the description text of the invoice GL code, not its id.
            sqlText.Append("       LEFT OUTER JOIN GLACodes g WITH (NOLOCK) ");
            sqlText.Append("         ON g.ID = f.invoiceglaid ");
            // The id is bound as a Guid parameter below, so its value never enters the SQL text.
            sqlText.Append("WHERE  f.fixedfeeid = @FixedFeeId ");
            sqlText.Append("       AND f.deleted = CAST(0 AS BIT) ");
            // In the "ffi" shape only ScheduleItem '1' rows match, so asking for a '0' row with
            // Type "ffi" returns an empty list.
            if (criteria.Type.ToString().ToLower() == "ffi")
            {
                sqlText.Append("  AND F.ScheduleItem = '1' ");
            }

            using (DbCommand cm = CPUtilities.GetSqlStringCommand(_db, sqlText.ToString()))
            {
                _db.AddInParameter(cm, "@FixedFeeId", System.Data.DbType.Guid, criteria.FixedFeeId);

                using (CPSafeDataReader dr = new CPSafeDataReader(_db.ExecuteReader(cm)))
                {
                    while (dr.Read())
                    {
                        // Uses the 50-argument Result constructor, the only one that sets the nine
                        // name fields. revenuemethod is read as a raw value and converted to
                        // Int16.
                        this.Add(new NameValuePair(dr.GetGuid("fixedfeeid"),
                                    new Result(dr.GetGuid("fixedfeeid"),
                                                dr.GetGuid("customerid"),
                                                dr.GetGuid("engagementid"),
                                                dr.GetSmartDate("billingdate"),
                                                dr.GetNullableDecimal("billingamount"),
                                                dr.GetString("deliverable"),
                                                dr.GetBoolean("billed"),
                                                dr.GetSmartDate("createdon"),
                                                dr.GetNullableGuid("createdby"),
                                                dr.GetSmartDate("updatedon"),
                                                dr.GetNullableGuid("updatedby"),
                                                Convert.ToInt16(dr.GetValue("revenuemethod")),
                                                dr.GetNullableDecimal("ppc"),
                                                dr.GetNullableDecimal("revtent"),
                                                dr.GetNullableDecimal("revrec"),
                                                dr.GetGuid("drgl"),
                                                dr.GetGuid("crgl"),
                                                dr.GetNullableDecimal("revadj"),
                                                dr.GetBoolean("rrupdate"),
                                                dr.GetString("userdefinedfixedfeeid"),
                                                dr.GetBoolean("prepaid"),
                                                dr.GetGuid("parentfixedfeeid"),
                                                dr.GetString("drgldescription"),
                                                dr.GetString("crgldescription"),
                                                dr.GetString("revenuemethoddescription"),
                                                dr.GetGuid("worklocationgroupid"),
                                                dr.GetString("worklocationgroup"),
                                                dr.GetGuid("worklocationid"),
                                                dr.GetString("worklocation"),
                                                dr.GetGuid("workcodecategoryid"),
                                                dr.GetString("workcodecategory"),
                                                dr.GetGuid("workcodeid"),
                                                dr.GetString("workcode"),
                                                dr.GetString("parentdeliverable"),
                                                dr.GetSmartDate("parentbillingdate"),
                                                dr.GetNullableBoolean("hasscheduleitems"),
                                                dr.GetNullableGuid("invoiceglaid"),
                                                dr.GetBoolean("invoicewhentaskcompleted"),
                                                dr.GetNullableBoolean("HasUsed"),
                                                dr.GetBoolean("donotinvoice"),
                                                dr.GetBoolean("allowtasklink"),
                                                dr.GetString("engagementname"),
                                                dr.GetString("engagementaltname"),
                                                dr.GetString("customername"),
                                                dr.GetString("customeraltname"),
                                                dr.GetString("createdbyname"),
                                                dr.GetString("createdbyaltname"),
                                                dr.GetString("updatedbyname"),
                                                dr.GetString("updatedbyaltname"),
                                                dr.GetString("GLACode"))
                                            )
                                );
                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Loads the engagement's ScheduleItem '0' rows. Each row carries its parent row's
        /// deliverable and billing date, and whether live ScheduleItem '1' rows point back at it.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetFixedFeeByEngagementId criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            SqlDatabase _db = CPUtilities.CreateDatabase();

            // No starting capacity is given, so the builder starts small and grows as text is
            // appended.
            StringBuilder sqlText = new StringBuilder();
            sqlText.Append("SELECT   f.customerid, ");
            sqlText.Append("         f.engagementid, ");
            sqlText.Append("         f.fixedfeeid, ");
            sqlText.Append("         f.billingdate, ");
            // Here the amounts and the creator and updater ids are wrapped in ISNULL.
            // BillingAmount, PPC, RevTent, RevRec and RevAdj therefore arrive as 0 instead of
            // NULL, and the two ids as the GUID literal.
            sqlText.Append("         Isnull(f.billingamount,0) billingamount, ");
            sqlText.Append("         f.deliverable, ");
            sqlText.Append("         f.billed, ");
            sqlText.Append("         f.createdon, ");
            sqlText.Append("         Isnull(f.createdby, '00000000-0000-0000-0000-000000000000') createdby, ");
            sqlText.Append("         f.updatedon, ");
            sqlText.Append("         Isnull(f.updatedby, '00000000-0000-0000-0000-000000000000') updatedby, ");
            sqlText.Append("         Isnull(f.revenuemethod, 0) revenuemethod, ");
            sqlText.Append("         Isnull(f.ppc, 0) ppc, ");
            sqlText.Append("         Isnull(f.revtent, 0) revtent, ");
            sqlText.Append("         Isnull(f.revrec, 0) revrec, ");
            sqlText.Append("         f.drgl, ");
            sqlText.Append("         f.crgl, ");
            sqlText.Append("         Isnull(f.revadj, 0) revadj, ");
            sqlText.Append("         f.rrupdate, ");
            sqlText.Append("         f.userdefinedfixedfeeid, ");
            sqlText.Append("         f.prepaid, ");
            sqlText.Append("         f.parentfixedfeeid, ");
            sqlText.Append("         f.worklocationid, ");
            sqlText.Append("         f.workcodeid, ");
            sqlText.Append("         f.workcodecategoryid, ");
            sqlText.Append("         f.worklocationgroupid, ");
            sqlText.Append("         f.deleted, ");
            sqlText.Append("         Isnull(g1.DESCRIPTION, '') drgldescription, ");
            sqlText.Append("         Isnull(g2.DESCRIPTION, '') crgldescription, ");
            sqlText.Append("         Isnull(r.DESCRIPTION, '') revenuemethoddescription, ");
            sqlText.Append("         wlg.name AS worklocationgroup, ");
            sqlText.Append("         wl.name AS worklocation, ");
            sqlText.Append("         wcc.name AS workcodecategory, ");
            sqlText.Append("         wc.name AS workcode, ");
            // f1 is this table joined to itself on the parent id. A row with no matching parent
            // gets an empty ParentDeliverable and a NULL ParentBillingDate.
            sqlText.Append("         Isnull(f1.deliverable, '') parentdeliverable, ");
            sqlText.Append("         f1.billingdate AS parentbillingdate, ");
            // The CASE always yields 0 or 1, never NULL. It is 1 when at least one undeleted row
            // with ScheduleItem '1' names this row as its parent. Example: a row with two live
            // children and one deleted child gets 1, and a row with only deleted children gets 0.
            sqlText.Append("         hasscheduleitems = CASE  ");
            sqlText.Append("                              WHEN EXISTS (SELECT TOP 1 1 ");
            sqlText.Append("                                           FROM   fixedfeeschedule f2 WITH (NOLOCK) ");
            sqlText.Append("                                           WHERE  f2.scheduleitem = '1' ");
            sqlText.Append("                                                  AND f2.parentfixedfeeid = f.fixedfeeid ");
            sqlText.Append("                                                  AND f2.deleted = CAST(0 AS BIT)) ");
            sqlText.Append("                              THEN CAST(1 AS BIT) ");
            sqlText.Append("                              ELSE CAST(0 AS BIT) ");
            sqlText.Append("                            END,  ");
            sqlText.Append("        isnull(f.invoiceglaid,'00000000-0000-0000-0000-000000000000') invoiceglaid, ");
            sqlText.Append("        f.invoicewhentaskcompleted, ");
            sqlText.Append("        f.donotinvoice, ");
            sqlText.Append("        f.allowtasklink, ");
            // Every row of this query gets a NULL HasUsed. The usage test that the other queries
            // run is not computed here.
            sqlText.Append("         NULL HasUsed  ");
            sqlText.Append("FROM     fixedfeeschedule f WITH (NOLOCK) ");
            sqlText.Append("         LEFT OUTER JOIN glacodes g1 WITH (NOLOCK) ");
            sqlText.Append("           ON f.drgl = g1.id ");
            sqlText.Append("         LEFT OUTER JOIN glacodes g2 WITH (NOLOCK) ");
            sqlText.Append("           ON f.crgl = g2.id ");
            sqlText.Append("         LEFT OUTER JOIN revenuemethod r WITH (NOLOCK) ");
            sqlText.Append("           ON f.revenuemethod = r.revenuemethod ");
            sqlText.Append("         LEFT OUTER JOIN worklocationgroups wlg WITH (NOLOCK) ");
            sqlText.Append("           ON f.worklocationgroupid = wlg.worklocationgroupid ");
            sqlText.Append("         LEFT OUTER JOIN worklocations wl WITH (NOLOCK) ");
            sqlText.Append("           ON f.worklocationid = wl.worklocationid ");
            sqlText.Append("         LEFT OUTER JOIN workcodecategories wcc WITH (NOLOCK) ");
            sqlText.Append("           ON f.workcodecategoryid = wcc.workcodecategoryid ");
            sqlText.Append("         LEFT OUTER JOIN workcodes wc WITH (NOLOCK) ");
            sqlText.Append("           ON f.workcodeid = wc.workcodeid ");
            sqlText.Append("         LEFT OUTER JOIN fixedfeeschedule f1 WITH (NOLOCK) ");
            sqlText.Append("           ON f.parentfixedfeeid = f1.fixedfeeid ");
            sqlText.Append("WHERE    f.engagementid = @EngagementId ");
            sqlText.Append("         AND f.deleted = CAST(0 AS BIT) ");
            // Only '0' rows are returned. The engagement's '1' rows come from
            // GetFixedFeeItemByEngagementId instead.
            sqlText.Append("         AND F.ScheduleItem = '0' ");
            // Rows are added in the order read, so the list keeps this billing-date order.
            sqlText.Append("ORDER BY f.billingdate");

            using (DbCommand cm = CPUtilities.GetSqlStringCommand(_db, sqlText.ToString()))
            {
                _db.AddInParameter(cm, "@EngagementId", System.Data.DbType.Guid, criteria.EngagementId);

                using (CPSafeDataReader dr = new CPSafeDataReader(_db.ExecuteReader(cm)))
                {
                    while (dr.Read())
                    {
                        // Uses the 41-argument constructor, which leaves the alt-name,
                        // resource-name and GLACode fields unset. hasscheduleitems can be read
                        // with GetBoolean because the CASE above never yields NULL.
                        this.Add(new NameValuePair(dr.GetGuid("fixedfeeid"),
                                    new Result(dr.GetGuid("fixedfeeid"),
                                                dr.GetGuid("customerid"),
                                                dr.GetGuid("engagementid"),
                                                dr.GetSmartDate("billingdate"),
                                                dr.GetNullableDecimal("billingamount"),
                                                dr.GetString("deliverable"),
                                                dr.GetBoolean("billed"),
                                                dr.GetSmartDate("createdon"),
                                                dr.GetNullableGuid("createdby"),
                                                dr.GetSmartDate("updatedon"),
                                                dr.GetNullableGuid("updatedby"),
                                                Convert.ToInt16(dr.GetValue("revenuemethod")),
                                                dr.GetNullableDecimal("ppc"),
                                                dr.GetNullableDecimal("revtent"),
                                                dr.GetNullableDecimal("revrec"),
                                                dr.GetGuid("drgl"),
                                                dr.GetGuid("crgl"),
                                                dr.GetNullableDecimal("revadj"),
                                                dr.GetBoolean("rrupdate"),
                                                dr.GetString("userdefinedfixedfeeid"),
                                                dr.GetBoolean("prepaid"),
                                                dr.GetGuid("parentfixedfeeid"),
                                                dr.GetString("drgldescription"),
                                                dr.GetString("crgldescription"),
                                                dr.GetString("revenuemethoddescription"),
                                                dr.GetGuid("worklocationgroupid"),
                                                dr.GetString("worklocationgroup"),
                                                dr.GetGuid("worklocationid"),
                                                dr.GetString("worklocation"),
                                                dr.GetGuid("workcodecategoryid"),
                                                dr.GetString("workcodecategory"),
                                                dr.GetGuid("workcodeid"),
                                                dr.GetString("workcode"),
                                                dr.GetString("parentdeliverable"),
                                                dr.GetSmartDate("parentbillingdate"),
                                                dr.GetBoolean("hasscheduleitems"),
                                                dr.GetNullableGuid("invoiceglaid"),
                                                dr.GetBoolean("invoicewhentaskcompleted"),
                                                dr.GetNullableBoolean("HasUsed"),
                                                dr.GetBoolean("donotinvoice"),
                                                dr.GetBoolean("allowtasklink")
                        )));
                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Loads the engagement's ScheduleItem '1' rows. Each row carries the usage test result and
        /// the billing amount of its parent row.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetFixedFeeItemByEngagementId criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            SqlDatabase _db = CPUtilities.CreateDatabase();

            StringBuilder sqlText = new StringBuilder();
            sqlText.Append("SELECT   f.fixedfeeid, ");
            sqlText.Append("         f.engagementid, ");
            sqlText.Append("         f.parentfixedfeeid, ");
            sqlText.Append("         f.billed, ");
            // billingamount and revrec are wrapped in ISNULL for output, and the creator and
            // updater ids fall back to the GUID literal.
            sqlText.Append("         Isnull(f.billingamount, 0) billingamount, ");
            sqlText.Append("         f.billingdate, ");
            sqlText.Append("         f.deliverable, ");
            sqlText.Append("         f.prepaid, ");
            sqlText.Append("         Isnull(f.revrec, 0) revrec, ");
            sqlText.Append("         f.userdefinedfixedfeeid, ");
            sqlText.Append("         f.worklocationgroupid, ");
            sqlText.Append("         wlg.name AS worklocationgroup, ");
            sqlText.Append("         f.worklocationid, ");
            sqlText.Append("         wl.name AS worklocation, ");
            sqlText.Append("         f.workcodecategoryid, ");
            sqlText.Append("         wcc.name AS workcodecategory, ");
            sqlText.Append("         f.workcodeid, ");
            sqlText.Append("         wc.name AS workcode, ");
            sqlText.Append("         Isnull(f.createdby, '00000000-0000-0000-0000-000000000000') createdby, ");
            sqlText.Append("         f.createdon, ");
            sqlText.Append("         Isnull(f.updatedby, '00000000-0000-0000-0000-000000000000') updatedby, ");
            sqlText.Append("         f.updatedon, ");
            // Same usage rules as the "ffi" shape of GetFixedFeeById. This CASE tests the raw
            // f.revrec column, not the ISNULL'd output. A row whose revrec is NULL therefore
            // returns revrec 0 yet does not count as used on that ground.
            sqlText.Append("         hasused = CASE  ");
            sqlText.Append("                     WHEN EXISTS (SELECT 1 ");
            sqlText.Append("                                  FROM   tasks WITH (NOLOCK) ");
            sqlText.Append("                                  WHERE  tasks.fixedfeeid = f.fixedfeeid ");
            sqlText.Append("                                         AND deleted = CAST(0 AS BIT)) ");
            sqlText.Append("                     THEN CAST(1 AS BIT) ");
            sqlText.Append("                     WHEN EXISTS (SELECT 1 ");
            sqlText.Append("                                  FROM   engrequestbillingrule WITH (NOLOCK) ");
            sqlText.Append("                                  WHERE  engrequestbillingrule.fixedfeeid = f.fixedfeeid ");
            sqlText.Append("                                         AND deleted = CAST(0 AS BIT)) ");
            sqlText.Append("                     THEN CAST(1 AS BIT) ");
            sqlText.Append("                     WHEN f.billed = 1 ");
            sqlText.Append("                     THEN CAST(1 AS BIT) ");
            sqlText.Append("                     WHEN f.revrec IS NOT NULL ");
            sqlText.Append("                     THEN CAST(1 AS BIT) ");
            sqlText.Append("                     ELSE CAST(0 AS BIT) ");
            sqlText.Append("                   END, ");
            // NULL whenever no parent row qualifies under the join below.
            sqlText.Append("         f1.billingamount parentbillingamount, ");
            sqlText.Append("         isnull(f.invoiceglaid,'00000000-0000-0000-0000-000000000000') invoiceglaid, ");
            sqlText.Append("         f.invoicewhentaskcompleted, ");
            sqlText.Append("         f.donotinvoice, ");
            sqlText.Append("         f.allowtasklink ");
            sqlText.Append("FROM     fixedfeeschedule f WITH (NOLOCK) ");
            sqlText.Append("         LEFT OUTER JOIN worklocationgroups wlg WITH (NOLOCK) ");
            sqlText.Append("           ON f.worklocationgroupid = wlg.worklocationgroupid ");
            sqlText.Append("         LEFT OUTER JOIN worklocations wl WITH (NOLOCK) ");
            sqlText.Append("           ON f.worklocationid = wl.worklocationid ");
            sqlText.Append("         LEFT OUTER JOIN workcodecategories wcc WITH (NOLOCK) ");
            sqlText.Append("           ON f.workcodecategoryid = wcc.workcodecategoryid ");
            sqlText.Append("         LEFT OUTER JOIN workcodes wc WITH (NOLOCK) ");
            sqlText.Append("           ON f.workcodeid = wc.workcodeid ");
            // The parent conditions sit in the ON clause, not in WHERE. A child whose parent is
            // deleted, missing or not a '0' row is still returned, with a NULL
            // parentbillingamount. In WHERE they would drop such children.
            sqlText.Append("         LEFT OUTER JOIN fixedfeeschedule f1 WITH (NOLOCK) ");
            sqlText.Append("           ON f1.deleted = CAST(0 AS BIT) ");
            sqlText.Append("              AND f1.fixedfeeid = f.parentfixedfeeid ");
            sqlText.Append("              AND f1.scheduleitem = '0' ");
            sqlText.Append("WHERE    f.engagementid = @EngagementId ");
            sqlText.Append("         AND f.scheduleitem = '1' ");
            sqlText.Append("         AND f.deleted = CAST(0 AS BIT) ");
            // Sorting by parentfixedfeeid first keeps each parent's items adjacent, then billing
            // date orders them within the group.
            sqlText.Append("ORDER BY f.parentfixedfeeid, ");
            sqlText.Append("         f.billingdate");

            using (DbCommand cm = CPUtilities.GetSqlStringCommand(_db, sqlText.ToString()))
            {
                _db.AddInParameter(cm, "@EngagementId", System.Data.DbType.Guid, criteria.EngagementId);

                using (CPSafeDataReader dr = new CPSafeDataReader(_db.ExecuteReader(cm)))
                {
                    while (dr.Read())
                    {
                        // Uses the 28-argument constructor, so CustomerId, the revenue and GL
                        // fields and all name fields other than the four work names stay unset.
                        this.Add(new NameValuePair(dr.GetGuid("fixedfeeid"),
                            new Result(dr.GetGuid("fixedfeeid"),
                                    dr.GetGuid("engagementid"),
                                    dr.GetSmartDate("billingdate"),
                                    dr.GetNullableDecimal("billingamount"),
                                    dr.GetString("deliverable"),
                                    dr.GetBoolean("billed"),
                                    dr.GetSmartDate("createdon"),
                                    dr.GetNullableGuid("createdby"),
                                    dr.GetSmartDate("updatedon"),
                                    dr.GetNullableGuid("updatedby"),
                                    dr.GetNullableDecimal("revrec"),
                                    dr.GetString("userdefinedfixedfeeid"),
                                    dr.GetBoolean("prepaid"),
                                    dr.GetGuid("parentfixedfeeid"),
                                    dr.GetGuid("worklocationgroupid"),
                                    dr.GetString("worklocationgroup"),
                                    dr.GetGuid("worklocationid"),
                                    dr.GetString("worklocation"),
                                    dr.GetGuid("workcodecategoryid"),
                                    dr.GetString("workcodecategory"),
                                    dr.GetGuid("workcodeid"),
                                    dr.GetString("workcode"),
                                    dr.GetNullableDecimal("parentbillingamount"),
                                    dr.GetNullableBoolean("HasUsed"),
                                    dr.GetNullableGuid("invoiceglaid"),
                                    dr.GetBoolean("invoicewhentaskcompleted"),
                                    dr.GetBoolean("donotinvoice"),
                                    dr.GetBoolean("allowtasklink")
                        )));
                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// Loads the undeleted ScheduleItem '1' rows under one parent id from the schedule table
        /// alone, with no joins.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetByParentFixedFeeId criteria)
        {
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            SqlDatabase _db = CPUtilities.CreateDatabase();

            StringBuilder sqlText = new StringBuilder(380);
            sqlText.Append("SELECT   fixedfeeid, ");
            sqlText.Append("         billingdate, ");
            // Unlike the engagement queries, this one does not wrap billingamount in ISNULL.
            sqlText.Append("         billingamount, ");
            sqlText.Append("         deliverable, ");
            sqlText.Append("         billed, ");
            sqlText.Append("         userdefinedfixedfeeid, ");
            sqlText.Append("         worklocationgroupid, ");
            sqlText.Append("         worklocationid, ");
            sqlText.Append("         workcodecategoryid, ");
            sqlText.Append("         workcodeid, ");
            sqlText.Append("         prepaid, ");
            // ISNULL keeps InvoiceGLAId non-null here too, as in the other three filtered queries.
            sqlText.Append("         isnull(invoiceglaid,'00000000-0000-0000-0000-000000000000') invoiceglaid, ");
            sqlText.Append("         invoicewhentaskcompleted, ");
            sqlText.Append("         donotinvoice, ");
            sqlText.Append("         allowtasklink ");
            sqlText.Append("FROM     fixedfeeschedule WITH (NOLOCK) ");
            // When no row matches, the reader loop never runs and the list comes back empty but
            // still read-only.
            sqlText.Append("WHERE    parentfixedfeeid = @FixedFeeId ");
            sqlText.Append("         AND scheduleitem = '1' ");
            sqlText.Append("         AND deleted = CAST(0 AS BIT) ");
            sqlText.Append("ORDER BY billingdate");

            using (DbCommand cm = CPUtilities.GetSqlStringCommand(_db, sqlText.ToString()))
            {
                _db.AddInParameter(cm, "@FixedFeeId", System.Data.DbType.Guid, criteria.FixedFeeId);

                using (CPSafeDataReader dr = new CPSafeDataReader(_db.ExecuteReader(cm)))
                {
                    while (dr.Read())
                    {
                        // The 15-argument constructor sets the four work ids but not their names.
                        // It also leaves EngagementId, CustomerId and ParentFixedFeeId unset.
                        this.Add(new NameValuePair(dr.GetGuid("fixedfeeid"),
                                    new Result(dr.GetGuid("fixedfeeid"),
                                                dr.GetSmartDate("billingdate"),
                                                dr.GetNullableDecimal("billingamount"),
                                                dr.GetString("deliverable"),
                                                dr.GetBoolean("billed"),
                                                dr.GetString("userdefinedfixedfeeid"),
                                                dr.GetBoolean("prepaid"),
                                                dr.GetGuid("worklocationgroupid"),
                                                dr.GetGuid("worklocationid"),
                                                dr.GetGuid("workcodecategoryid"),
                                                dr.GetGuid("workcodeid"),
                                                dr.GetNullableGuid("invoiceglaid"),
                                                dr.GetBoolean("invoicewhentaskcompleted"),
                                                dr.GetBoolean("donotinvoice"),
                                                dr.GetBoolean("allowtasklink"))));
                    }
                }
            }

            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        #endregion

        #endregion
    }
}
