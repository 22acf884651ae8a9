/*
 * Loads a resource's non-deleted expense reports into a read-only name/value list. Each entry is
 * keyed by the report's id string, and its value is a Result holding report, customer and
 * engagement details plus access flags. Both GetList overloads wrap their arguments in a criteria
 * object and call CSLA's DataPortal.Fetch, which runs DataPortal_Fetch. Whether a status was given
 * decides which SQL is built and whether @ReportStatus is bound. The fetch unlocks the list and
 * suspends change events while adding rows, then relocks it and restores events.
 */
using System;
using System.Linq;
using System.Text;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Csla;
using System.Data.Common;
using System.Data;
using Csla.Rules;
using Microsoft.Practices.EnterpriseLibrary.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Keys are report ids as strings and values are Result objects. The attribute lets CSLA
    /// serialize the list when the data portal moves it between tiers.
    /// </summary>
    [Serializable]
    public class ExpenseReportStatusNameValueList : CPNameValueListBase<String, ExpenseReportStatusNameValueList.Result>
    {

        /// <summary>
        /// Returns only reports whose ExpenseReportStatusID equals expenseReportStatus. A null or
        /// empty status gives the same rows as the single-argument overload, because
        /// DataPortal_Fetch tests the status with IsNullOrEmpty.
        /// </summary>
        public static ExpenseReportStatusNameValueList GetList(Guid resourceId, String expenseReportStatus)
        {

            return DataPortal.Fetch<ExpenseReportStatusNameValueList>(
                new CriteriaGetExpenseReportStatus(resourceId, expenseReportStatus)
                );

        }

        /// <summary>
        /// Returns every non-deleted report of the resource except those with status 'R'.
        /// </summary>
        public static ExpenseReportStatusNameValueList GetList(Guid resourceId)
        {
            return DataPortal.Fetch<ExpenseReportStatusNameValueList>(
                new CriteriaGetExpenseReportStatus(resourceId));
        }


        /// <summary>
        /// Reached through DataPortal.Fetch, which picks this overload by the criteria type, so the
        /// parameter type must stay CriteriaGetExpenseReportStatus.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetExpenseReportStatus criteria)
        {
            // An empty string counts as not provided, so GetList(id, "") runs the query that
            // excludes 'R' rather than one matching an empty status.
            bool isReportStatusProvided = string.IsNullOrEmpty(criteria.ReportStatus) ? false : true;
            // Change events are off during the bulk Add calls, and IsReadOnly is cleared because
            // the list rejects Add while it is read-only; both are restored after loading.
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;

            var db = CPUtilities.CreateDatabase();
            // The capacity argument only presizes the buffer and has no effect on the SQL text.
            System.Text.StringBuilder sql = new System.Text.StringBuilder(1562);

            // The two branches build the same SELECT, joins and ordering and differ only in the
            // status condition on the report.
            if (isReportStatusProvided)
            {
                sql.Append("SELECT   exrpt.ExpenseReportID ");
                sql.Append("         , exrpt.ExpenseReportNumber ");
                sql.Append("         , exrpt.CreatedOn ");
                sql.Append("         , exrpt.Comments ");
                sql.Append("         , Isnull(exrpt.TotalExpenses, 0 ) 'Total' ");
                sql.Append("         , Isnull(exrpt.Currency, '' ) 'Currency' ");
                sql.Append("         , cust.CustomerId ");
                // The left join yields NULL when there is no AccessCheck_Customer row for this
                // resource and customer, so a missing row reads as false.
                sql.Append("         , cast( IsNull(ac_Customer.Accessible, 0) as bit) 'IsCustomerAvailable' ");
                sql.Append("         , cust.FullName 'CustomerName' ");
                sql.Append("         , enga.EngagementId ");
                // The engagement counts as available only if the customer does. For example, a
                // customer flag of 0 with an engagement flag of 1 gives 0, and 1 with 1 gives 1.
                sql.Append("         , CASE ");
                sql.Append("             WHEN Cast(IsNull(ac_Customer.Accessible, 0) as bit) = 0x1 ");
                sql.Append("             THEN cast(IsNull(ac_Eng.Accessible, 0) as bit) ");
                sql.Append("             ELSE cast(0 as bit) ");
                sql.Append("           END 'IsEngagementAvailable' ");
                sql.Append("         , enga.FullName 'EngagementName' ");
                sql.Append("         , ExpenseReportStatusID 'expenseReportStatus' ");
                sql.Append("FROM     ExpenseReport exrpt WITH (NOLOCK) ");
                // The inner joins drop any report whose engagement, or whose engagement's
                // customer, has no matching row.
                sql.Append("         INNER JOIN Engagement enga WITH (NOLOCK) ON enga.Engagementid = exrpt.Engagementid ");
                sql.Append("         INNER JOIN Customer cust WITH (NOLOCK) ON cust.Customerid = enga.Customerid ");
                // The access joins use the same @ResourceId that filters report ownership, so both
                // flags describe that resource's own access.
                sql.Append("         LEFT OUTER JOIN AccessCheck_Customer ac_Customer ON ac_Customer.ResourceId = @ResourceId and ac_Customer.CustomerId = cust.CustomerId ");
                sql.Append("         LEFT OUTER JOIN AccessCheck_Engagement ac_Eng ON ac_Eng.ResourceId = @ResourceId and ac_Eng.EngagementId = enga.EngagementId ");
                sql.Append("         CROSS JOIN ServerSettings ss WITH (NOLOCK) ");
                sql.Append("WHERE    exrpt.ResourceId = @ResourceId ");
                sql.Append("         AND exrpt.Deleted = 0x0 ");
                // @ReportStatus is bound only when this branch is taken; see the matching check
                // before AddInParameter.
                sql.Append("         AND exrpt.ExpenseReportStatusID = @ReportStatus ");
                // Newest reports come first, and reports created at the same moment are ordered by
                // number, highest first. Add keeps this order in the list.
                sql.Append("ORDER BY exrpt.CreatedOn desc, exrpt.ExpenseReportNumber desc ");
            }
            else
            {
                sql.Append("SELECT   exrpt.ExpenseReportID ");
                sql.Append("         , exrpt.ExpenseReportNumber ");
                sql.Append("         , exrpt.CreatedOn ");
                sql.Append("         , exrpt.Comments ");
                sql.Append("         , Isnull(exrpt.TotalExpenses, 0 ) 'Total' ");
                sql.Append("         , Isnull(exrpt.Currency, '' ) 'Currency' ");
                sql.Append("         , cust.CustomerId ");
                sql.Append("         , cast( IsNull(ac_Customer.Accessible, 0) as bit) 'IsCustomerAvailable' ");
                sql.Append("         , cust.FullName 'CustomerName' ");
                sql.Append("         , enga.EngagementId ");
                sql.Append("         , CASE ");
                sql.Append("             WHEN Cast(IsNull(ac_Customer.Accessible, 0) as bit) = 0x1 ");
                sql.Append("             THEN cast( IsNull(ac_Eng.Accessible, 0) as bit) ");
                sql.Append("             ELSE cast(0 as bit) ");
                sql.Append("           END 'IsEngagementAvailable' ");
                sql.Append("         , enga.FullName 'EngagementName' ");
                sql.Append("         , ExpenseReportStatusID 'expenseReportStatus' ");
                sql.Append("FROM     ExpenseReport exrpt WITH (NOLOCK) ");
                sql.Append("         INNER JOIN Engagement enga WITH (NOLOCK) ON enga.Engagementid = exrpt.Engagementid ");
                sql.Append("         INNER JOIN Customer cust WITH (NOLOCK) ON cust.Customerid = enga.Customerid ");
                sql.Append("         LEFT OUTER JOIN AccessCheck_Customer ac_Customer ON ac_Customer.ResourceId = @ResourceId and ac_Customer.CustomerId = cust.CustomerId ");
                sql.Append("         LEFT OUTER JOIN AccessCheck_Engagement ac_Eng ON ac_Eng.ResourceId = @ResourceId and ac_Eng.EngagementId = enga.EngagementId ");
                sql.Append("         CROSS JOIN ServerSettings ss WITH (NOLOCK) ");
                sql.Append("WHERE    exrpt.ResourceId = @ResourceId ");
                sql.Append("         AND exrpt.Deleted = 0x0 ");
                // Under SQL's three-valued logic, a report whose status is NULL also fails this
                // test and is left out, along with status 'R'.
                sql.Append("         AND exrpt.ExpenseReportStatusID != 'R' ");
                sql.Append("ORDER BY exrpt.CreatedOn desc, exrpt.ExpenseReportNumber desc");
            }

            using (var cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                // One parameter serves the ownership filter and both access-check joins.
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, criteria.ResourceId);
                // This test must stay aligned with the SQL branch above, because the status query
                // references @ReportStatus and cannot run if that parameter is not bound.
                if (isReportStatusProvided)
                {
                    db.AddInParameter(cmd, "@ReportStatus", DbType.String, criteria.ReportStatus);
                }
                // The reader is disposed when the loop ends, before the command itself is
                // disposed.
                using (var dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (dr.Read())
                    {

                        // ExpenseReportID is read twice, once as the string key and once inside
                        // the value. ExpenseReportNumber is read as an integer and stored as text,
                        // so 1042 becomes "1042". The Result arguments are positional and must
                        // follow the constructor's parameter order.
                        this.Add(
                            new NameValuePair(
                                    dr.GetGuid("ExpenseReportID").ToString(),
                                    new Result(dr.GetGuid("ExpenseReportID"),
                                                    dr.GetInt32("ExpenseReportNumber").ToString(),
                                                    dr.GetDateTime("CreatedOn"),
                                                    dr.GetString("Comments"),
                                                    dr.GetDecimal("Total"),
                                                    dr.GetString("Currency"),
                                                    dr.GetGuid("CustomerId"),
                                                    dr.GetBoolean("IsCustomerAvailable"),
                                                    dr.GetString("CustomerName"),
                                                    dr.GetGuid("EngagementId"),
                                                    dr.GetBoolean("IsEngagementAvailable"),
                                                    dr.GetString("EngagementName"),
                                                    dr.GetString("expenseReportStatus")
                                        )
                                    )
                                );
                    }
                }
            }


            // Relocking after the load makes the returned list read-only to callers, and events
            // are restored only once all rows are in.
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;

        }

        /// <summary>
        /// Carries the resource id and the optional status through the data portal. The values are
        /// registered properties so the CSLA serializer can transfer them.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetExpenseReportStatus : CPCriteriaBase<CriteriaGetExpenseReportStatus>
        {
            internal CriteriaGetExpenseReportStatus()
            {
                /* Required by MobileFormatter */
            }

            internal CriteriaGetExpenseReportStatus(System.Guid resourceId, string expenseReportStatus)
            {
                ResourceId = resourceId;
                ReportStatus = expenseReportStatus;
            }

            /// <summary>
            /// ReportStatus is never loaded here, so DataPortal_Fetch treats it as not provided and
            /// builds the query that excludes 'R'.
            /// </summary>
            internal CriteriaGetExpenseReportStatus(System.Guid resourceId)
            {
                ResourceId = resourceId;
            }

            /// <summary>
            /// Maintains metadata about <see cref="ResourceId"/>.
            /// </summary>
            public static readonly PropertyInfo<Guid> ResourceIdProperty = RegisterProperty<Guid>(c => c.ResourceId);

            /// <summary>
            /// ReadProperty and LoadProperty bypass CSLA authorization and business rules, which
            /// suits a plain criteria carrier.
            /// </summary>
            internal System.Guid ResourceId
            {
                get { return ReadProperty(ResourceIdProperty); }
                set { LoadProperty(ResourceIdProperty, value); }
            }


            /// <summary>
            /// Maintains metadata about <see cref="ReportStatus"/>.
            /// </summary>
            public static readonly PropertyInfo<String> ReportStatusProperty = RegisterProperty<String>(c => c.ReportStatus);

            internal string ReportStatus
            {
                get
                {
                    return ReadProperty(ReportStatusProperty);
                }
                set { LoadProperty(ReportStatusProperty, value); }
            }


        }
        /// <summary>
        /// One immutable row of the list. Its properties are loaded once by the constructor, and
        /// their public setters call LoadProperty directly.
        /// </summary>
        [Serializable]
        public class Result : CPReadOnlyBase<Result>
        {

            /// <summary>
            /// Maintains metadata about <see cref="ExpenseReportID"/>.
            /// </summary>
            public static readonly PropertyInfo<Guid> ExpenseReportIDProperty = RegisterProperty<Guid>(c => c.ExpenseReportID);
            public Guid ExpenseReportID
            {
                // GetProperty, unlike the ReadProperty calls in the other getters, goes through
                // CSLA's read-authorization check for this property.
                get { return GetProperty(ExpenseReportIDProperty); }
                set { LoadProperty(ExpenseReportIDProperty, value); }
            }


            /// <summary>
            /// Maintains metadata about <see cref="ExpenseReportNumber"/>.
            /// </summary>
            public static readonly PropertyInfo<String> ExpenseReportNumberProperty = RegisterProperty<String>(c => c.ExpenseReportNumber);
            /// <summary>
            /// Stored as text, so string comparisons put "1000" before "999". The list's order
            /// comes from the SQL ORDER BY, not from this value.
            /// </summary>
            public String ExpenseReportNumber
            {
                get { return ReadProperty(ExpenseReportNumberProperty); }
                set { LoadProperty(ExpenseReportNumberProperty, value); }
            }


            /// <summary>
            /// Maintains metadata about <see cref="ExpenseReportStatusID"/>.
            /// </summary>
            public static readonly PropertyInfo<String> ExpenseReportStatusIDProperty = RegisterProperty<String>(c => c.ExpenseReportStatusID);
            /// <summary>
            /// Holds the status column from the query, whichever of the two queries produced the
            /// row.
            /// </summary>
            public string ExpenseReportStatusID
            {
                get { return ReadProperty(ExpenseReportStatusIDProperty); }
                set { LoadProperty(ExpenseReportStatusIDProperty, value); }
            }


            /// <summary>
            /// Maintains metadata about <see cref="CreatedOn"/>.
            /// </summary>
            public static readonly PropertyInfo<DateTime> CreatedOnProperty = RegisterProperty<DateTime>(c => c.CreatedOn);
            public DateTime CreatedOn
            {
                get { return ReadProperty(CreatedOnProperty); }
                set { LoadProperty(CreatedOnProperty, value); }
            }


            /// <summary>
            /// Maintains metadata about <see cref="Comments"/>.
            /// </summary>
            public static readonly PropertyInfo<String> CommentsProperty = RegisterProperty<String>(c => c.Comments);
            public String Comments
            {
                get { return ReadProperty(CommentsProperty); }
                set { LoadProperty(CommentsProperty, value); }
            }


            /// <summary>
            /// Maintains metadata about <see cref="Total"/>.
            /// </summary>
            public static readonly PropertyInfo<Decimal> TotalProperty = RegisterProperty<Decimal>(c => c.Total);
            /// <summary>
            /// The query replaces a NULL TotalExpenses with 0, so an empty total shows as 0 rather
            /// than failing the decimal read.
            /// </summary>
            public Decimal Total
            {
                get { return ReadProperty(TotalProperty); }
                set { LoadProperty(TotalProperty, value); }
            }


            /// <summary>
            /// Maintains metadata about <see cref="Currency"/>.
            /// </summary>
            public static readonly PropertyInfo<String> CurrencyProperty = RegisterProperty<String>(c => c.Currency);
            /// <summary>
            /// The query replaces a NULL currency with an empty string.
            /// </summary>
            public String Currency
            {
                get { return ReadProperty(CurrencyProperty); }
                set { LoadProperty(CurrencyProperty, value); }
            }


            /// <summary>
            /// Maintains metadata about <see cref="CustomerId"/>.
            /// </summary>
            public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);
            public Guid CustomerId
            {
                get { return ReadProperty(CustomerIdProperty); }
                set { LoadProperty(CustomerIdProperty, value); }
            }


            /// <summary>
            /// Maintains metadata about <see cref="IsCustomerAvailable"/>.
            /// </summary>
            public static readonly PropertyInfo<Boolean> IsCustomerAvailableProperty = RegisterProperty<Boolean>(c => c.IsCustomerAvailable);
            /// <summary>
            /// False when the resource has no access-check row for the customer, as well as when
            /// the row says not accessible.
            /// </summary>
            public Boolean IsCustomerAvailable
            {
                get { return ReadProperty(IsCustomerAvailableProperty); }
                set { LoadProperty(IsCustomerAvailableProperty, value); }
            }


            /// <summary>
            /// Maintains metadata about <see cref="CustomerName"/>.
            /// </summary>
            public static readonly PropertyInfo<String> CustomerNameProperty = RegisterProperty<String>(c => c.CustomerName);
            public String CustomerName
            {
                get { return ReadProperty(CustomerNameProperty); }
                set { LoadProperty(CustomerNameProperty, value); }
            }


            /// <summary>
            /// Maintains metadata about <see cref="EngagementId"/>.
            /// </summary>
            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            public Guid EngagementId
            {
                get { return ReadProperty(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }


            /// <summary>
            /// Maintains metadata about <see cref="IsEngagementAvailable"/>.
            /// </summary>
            public static readonly PropertyInfo<Boolean> IsEngagementAvailableProperty = RegisterProperty<Boolean>(c => c.IsEngagementAvailable);
            /// <summary>
            /// Already combined with the customer flag in SQL, so it is true only when both flags
            /// are true.
            /// </summary>
            public Boolean IsEngagementAvailable
            {
                get { return ReadProperty(IsEngagementAvailableProperty); }
                set { LoadProperty(IsEngagementAvailableProperty, value); }
            }


            /// <summary>
            /// Maintains metadata about <see cref="EngagementName"/>.
            /// </summary>
            public static readonly PropertyInfo<String> EngagementNameProperty = RegisterProperty<String>(c => c.EngagementName);
            public String EngagementName
            {
                get { return ReadProperty(EngagementNameProperty); }
                set { LoadProperty(EngagementNameProperty, value); }
            }

            public Result()
            { /* Required by MobileFormatter */ }

            /// <summary>
            /// Several adjacent parameters are strings, so swapping arguments at a call site still
            /// compiles. The final expenseReportStatus parameter fills ExpenseReportStatusID, which
            /// is declared before CreatedOn.
            /// </summary>
            public Result(Guid expenseReportId, string expenseReportNumber, DateTime createdOn, string comments, decimal total, string currency, Guid customerId, bool isCustomerAvailable, string customerName, Guid engagementId, bool isEngagementAvailable, string engagementName, string expenseReportStatus)
            {
                ExpenseReportID = expenseReportId;
                ExpenseReportNumber = expenseReportNumber;
                CreatedOn = createdOn;
                Comments = comments;
                Total = total;
                Currency = currency;
                CustomerId = customerId;
                IsCustomerAvailable = isCustomerAvailable;
                CustomerName = customerName;
                EngagementId = engagementId;
                IsEngagementAvailable = isEngagementAvailable;
                EngagementName = engagementName;
                ExpenseReportStatusID = expenseReportStatus;
            }

        }
    }
}
