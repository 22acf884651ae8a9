/*
 * Loads projected resources from the database into a read-only list of name/value pairs, keyed by
 * projected resource id, with a Result object as each value. The two static factories wrap their
 * arguments in criteria objects and pass them to the CSLA DataPortal, which calls the
 * DataPortal_Fetch overload whose parameter type matches the criteria. The list fetch reads a few
 * id columns from one table and can cap the row count. The by-id fetch joins many lookup tables
 * and fills every Result property. Both fetches unlock the list, build the SQL, bind only the
 * parameters that SQL uses, add one pair per row and lock the list again.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Text;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;

namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// This class will return a list of all the engagement projected resources.
    /// </summary>
    [Serializable()]
    public class EngagementProjectedResourceNameValueList : CPNameValueListBase<Guid, EngagementProjectedResourceNameValueList.Result>
    {

        #region Factory Methods
        /// <summary>
        /// This method will return a list of all the engagement projected resources.
        /// </summary>
        /// <returns></returns>
        public static EngagementProjectedResourceNameValueList GetProjectedResourceList(int maxRecords)
        {
            // A maxRecords of zero or less returns every row, because the fetch adds a TOP clause
            // only for positive values. For example, 25 returns at most 25 rows: the first 25 in
            // engagement, then projected resource, order. Each Result from this call carries only
            // six ids, so its names, dates and descriptions keep their defaults.
            return DataPortal.Fetch<EngagementProjectedResourceNameValueList>(new CriteriaGetProjectedResourceList(maxRecords));
        }

        /// <summary>
        /// This method will return the projected resource that was requested by the ProjectedResourceId and the EngagementId.
        /// </summary>
        /// <returns></returns>
        public static EngagementProjectedResourceNameValueList GetProjectedResourceById(Guid ProjectedResourceId, Guid EngagementId)
        {
            // A non-empty EngagementId takes precedence: the fetch then filters by engagement, can
            // return many rows, and ignores ProjectedResourceId. ProjectedResourceId is used only
            // when EngagementId is empty. When both are empty, no WHERE clause is added and every
            // projected resource is returned with full detail.
            return DataPortal.Fetch<EngagementProjectedResourceNameValueList>(new CriteriaGetProjectedResourceById(ProjectedResourceId, EngagementId));
        }

        #endregion
        #region Data Access

        /// <summary>
        /// This method will return the list of all engagement projected resources.
        /// </summary>
        /// <param name="criteria"></param>
        protected void DataPortal_Fetch(CriteriaGetProjectedResourceList criteria)
        {
            // The base list is read-only and raises a change notification on each Add. Both
            // behaviours are switched off here so rows can be added in bulk without a notification
            // per row. They are restored after the reader loop.
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            // This one database object creates the command parameters and executes the reader, so
            // the same instance must be used for the command, its parameters and the read.
            var cmdProviderObjectQualifier = CPUtilities.CreateDatabase();
            // 270 is only an initial capacity. The builder grows if the assembled text is longer.
            StringBuilder selectCommand = new StringBuilder(270);

            // The TOP clause and its parameter binding are both gated on the same MaxRecords > 0
            // test. Changing one test without the other would leave the SQL either referring to an
            // unbound @MaxRecords or binding a parameter it never uses.
            if (criteria.MaxRecords > 0)
            {
                // TOP with a parenthesised parameter lets the row limit be bound as a typed value
                // instead of being written into the SQL text. For MaxRecords 50, the statement
                // becomes SELECT top (@MaxRecords) with 50 bound.
                selectCommand.Append("SELECT   top (@MaxRecords) engagementid, ");
            }
            else
            {
                // This branch is taken when MaxRecords is 0 or negative. For example, -1 fetches
                // the whole table, and no parameter is bound further down.
                selectCommand.Append("SELECT   engagementid, ");
            }
            selectCommand.Append("                customerid, ");
            selectCommand.Append("                projectedresourceid, ");
            selectCommand.Append("                billingofficeid, ");
            selectCommand.Append("                billingroleid, ");
            // Null resource ids are replaced in SQL by a fixed placeholder GUID, so this column
            // never reaches the reader as DBNull.
            selectCommand.Append("                Isnull(resourceid,'00000000-0000-0000-0000-000000000000') resourceid ");
            // NOLOCK lets SQL Server read without taking shared locks. The read does not wait on
            // concurrent writers, but it can include uncommitted changes.
            selectCommand.Append("FROM     projectedresources WITH (NOLOCK) ");
            // This ordering decides which rows survive a TOP limit and the order in which pairs
            // are added to the list.
            selectCommand.Append("ORDER BY engagementid, ");
            selectCommand.Append("         projectedresourceid");



            // The command is disposed at the end of this block, after the nested reader block has
            // already closed, so the reader never outlives its command.
            using (DbCommand command = CPUtilities.GetSqlStringCommand(cmdProviderObjectQualifier, selectCommand.ToString()))
            {
                if (criteria.MaxRecords > 0)
                {
                    // The parameter is typed Int32 to match the MaxRecords property. Inside this
                    // branch its value is known to be positive.
                    cmdProviderObjectQualifier.AddInParameter(command, "@MaxRecords", DbType.Int32, criteria.MaxRecords);
                }

                // The reader wrapper is disposed with its using block, which ends the read before
                // the command is disposed.
                using (CPSafeDataReader dr = new CPSafeDataReader(cmdProviderObjectQualifier.ExecuteReader(command)))
                {
                    // An empty table never enters the loop and leaves the list empty. The flags
                    // after the blocks are still restored.
                    while (dr.Read())
                    {
                        // The key and the Result's ProjectedResourceId come from the same column,
                        // so each key matches its value's id. Only the six columns selected above
                        // are read. They go into the six-argument Result constructor, which leaves
                        // the other Result properties at their defaults.
                        this.Add(new NameValuePair(dr.GetGuid("projectedresourceid"),
                                                   new Result(dr.GetGuid("ProjectedResourceId"),
                                                              dr.GetGuid("CustomerId"),
                                                              dr.GetGuid("EngagementId"),
                                                              dr.GetGuid("BillingOfficeId"),
                                                              dr.GetGuid("BillingRoleId"),
                                                              dr.GetNullableGuid("ResourceId")
                                                              )
                                                              )
                                 );
                    }
                }
            }

            // The flags are restored only after the load, so no change notifications fired while
            // rows were added and callers receive the list locked.
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }

        /// <summary>
        /// This method is used to return the projected resources by projected resource id.
        /// </summary>
        /// <param name="criteria"></param>
        protected void DataPortal_Fetch(CriteriaGetProjectedResourceById criteria)
        {
            // As in the list fetch, the list is unlocked and notifications are suppressed for the
            // duration of the load.
            this.RaiseListChangedEvents = false;
            this.IsReadOnly = false;
            var cmdProviderObjectQualifier = CPUtilities.CreateDatabase();
            // 1420 is an initial capacity sized for the long SELECT. If the text is longer, the
            // builder simply grows.
            StringBuilder selectCommand = new StringBuilder(1420);

            // Every column that the long Result constructor call reads below must appear in this
            // SELECT under a matching alias. Adding a Result field means adding both a column here
            // and a reader call in the loop.
            selectCommand.Append("SELECT p.customerid, ");
            selectCommand.Append("       p.engagementid, ");
            selectCommand.Append("       p.projectedresourceid, ");
            selectCommand.Append("       p.billingofficeid, ");
            selectCommand.Append("       p.billingroleid, ");
            // Nullable id columns are wrapped in Isnull with a placeholder GUID, and nullable text
            // columns with an empty string, so none of them arrive at the reader as DBNull.
            selectCommand.Append("       Isnull(p.functionid,'00000000-0000-0000-0000-000000000000') functionid, ");
            selectCommand.Append("       Isnull(p.requestid,'00000000-0000-0000-0000-000000000000') requestid, ");
            selectCommand.Append("       Isnull(p.resourceid,'00000000-0000-0000-0000-000000000000') resourceid, ");
            selectCommand.Append("       p.taskcreated, ");
            selectCommand.Append("       Isnull(p.taskid,'00000000-0000-0000-0000-000000000000') taskid, ");
            // A missing estimate becomes 0 in SQL. EstimatedHours is therefore read as a number,
            // even though the Result property is nullable.
            selectCommand.Append("       Isnull(p.estimatedhours, 0) estimatedhours, ");
            selectCommand.Append("       p.startdate, ");
            selectCommand.Append("       p.finishdate, ");
            selectCommand.Append("       Isnull(p.comments,'') comments, ");
            selectCommand.Append("       p.softbooked, ");
            selectCommand.Append("       p.createdon, ");
            selectCommand.Append("       Isnull(p.createdby,'00000000-0000-0000-0000-000000000000') createdby, ");
            selectCommand.Append("       p.updatedon, ");
            selectCommand.Append("       Isnull(p.updatedby,'00000000-0000-0000-0000-000000000000') updatedby, ");
            selectCommand.Append("       Isnull(r.name,'') resourcename, ");
            selectCommand.Append("       Isnull(r.alternatename,'') alternatename, ");
            selectCommand.Append("       Isnull(b.DESCRIPTION,'') billingroledescription, ");
            selectCommand.Append("       Isnull(f.name,'') functiondescription, ");
            // The status comes from a scalar SQL function evaluated per row on the joined request
            // id. That id is NULL when no request row joins, and any null result the function
            // returns becomes an empty string.
            selectCommand.Append("       Isnull([dbo].[F_getresrqstatus](pr.requestid),'') currentstatus, ");
            selectCommand.Append("       Isnull(pr.requestnumber,'') requestnumber, ");
            selectCommand.Append("       Isnull(pr.initiatorid,'00000000-0000-0000-0000-000000000000') initiatorid, ");
            selectCommand.Append("       Isnull(bo.DESCRIPTION,'') billingofficename, ");
            selectCommand.Append("       Isnull(p.requestedresourceid,'00000000-0000-0000-0000-000000000000') requestedresourceid, ");
            selectCommand.Append("       Isnull(r1.name,'') requestedresourcename, ");
            selectCommand.Append("       Isnull(r1.alternatename,'') requestedalternatename, ");
            // These four engagement and customer name columns are not wrapped in Isnull. A null
            // stored name therefore reaches the reader unchanged, unlike the other text columns.
            selectCommand.Append("       en.name engagementname, ");
            selectCommand.Append("       en.alternatename engagementaltname, ");
            selectCommand.Append("       cus.name customername, ");
            selectCommand.Append("       cus.alternatename customeraltname, ");
            selectCommand.Append("       Isnull(t.name,'') taskname, ");
            selectCommand.Append("       Isnull(r2.name, '') createdbyname, ");
            selectCommand.Append("       Isnull(r2.alternatename, '') createdbyaltname, ");
            selectCommand.Append("       Isnull(r3.name, '') updatedbyname, ");
            selectCommand.Append("       Isnull(r3.alternatename, '') updatedbyaltname ");
            selectCommand.Append("FROM   projectedresources p WITH (NOLOCK) ");
            // The three inner joins drop any projected resource whose billing role, engagement or
            // engagement customer row is missing. Such rows never appear in the list, even when
            // the filter matches them.
            selectCommand.Append("       INNER JOIN billingrole b WITH (NOLOCK) ");
            selectCommand.Append("         ON p.billingroleid = b.billingroleid ");
            selectCommand.Append("       INNER JOIN engagement en WITH (NOLOCK) ");
            selectCommand.Append("         ON p.engagementid = en.engagementid ");
            selectCommand.Append("       INNER JOIN customer cus WITH (NOLOCK) ");
            // The customer is reached through the engagement row, not through the projected
            // resource's own customer column. This join therefore supplies the customer names
            // only.
            selectCommand.Append("         ON cus.customerid = en.customerid ");
            // Left outer joins keep the projected resource even when the related row is absent.
            // The related columns then come back null and are covered by the Isnull wrappers in
            // the SELECT.
            selectCommand.Append("       LEFT OUTER JOIN resources r WITH (NOLOCK) ");
            selectCommand.Append("         ON p.resourceid = r.resourceid ");
            // The resources table is joined four times under different aliases. r is the assigned
            // resource, r1 the requested resource, r2 the creator and r3 the last updater, so each
            // pair of name columns comes from its own alias.
            selectCommand.Append("       LEFT OUTER JOIN resources r1 WITH (NOLOCK) ");
            selectCommand.Append("         ON p.requestedresourceid = r1.resourceid ");
            selectCommand.Append("       LEFT OUTER JOIN functiondescription f WITH (NOLOCK) ");
            selectCommand.Append("         ON p.functionid = f.functionid ");
            selectCommand.Append("       LEFT OUTER JOIN billingoffice bo WITH (NOLOCK) ");
            selectCommand.Append("         ON p.billingofficeid = bo.billingofficeid ");
            selectCommand.Append("       LEFT OUTER JOIN projectedresourcesrequest pr WITH (NOLOCK) ");
            selectCommand.Append("         ON p.requestid = pr.requestid ");
            selectCommand.Append("       LEFT OUTER JOIN Tasks t WITH (NOLOCK) ");
            selectCommand.Append("         ON p.taskid = t.taskid ");
            selectCommand.Append("       LEFT OUTER JOIN Resources r2 WITH (NOLOCK) ");
            selectCommand.Append("         ON r2.resourceid = p.createdby ");
            selectCommand.Append("       LEFT OUTER JOIN Resources r3 WITH (NOLOCK) ");
            selectCommand.Append("         ON r3.resourceid = p.updatedby ");
            // The filter chosen here and the parameter bound below use the same ordered tests.
            // Exactly one parameter is bound whenever a WHERE clause is written, and none when
            // neither id is set.
            if (!criteria.EngagementId.Equals(Guid.Empty))
            {
                // The column is qualified with the p alias. This filter can match several
                // projected resources, one pair per row.
                selectCommand.Append("  WHERE p.EngagementId = @EngagementId ");
            }
            else if (!criteria.ProjectedResourceId.Equals(Guid.Empty))
            {
                // This branch runs only when EngagementId is empty, so when both ids are set the
                // projected resource id has no effect on the query.
                selectCommand.Append("  WHERE projectedresourceid = @ProjectedResourceId ");
            }
            // ORDER BY uses the output aliases. Rows sort by request number, then resource name,
            // alternate name, billing role description and start date. Rows without a request
            // share the empty request number and sort together.
            selectCommand.Append("ORDER BY requestnumber, ");
            selectCommand.Append("         resourcename, ");
            selectCommand.Append("         alternatename, ");
            selectCommand.Append("         billingroledescription, ");
            selectCommand.Append("         startdate");


            // The command text is complete at this point. Parameters must be added to the command
            // before ExecuteReader runs it.
            using (DbCommand command = CPUtilities.GetSqlStringCommand(cmdProviderObjectQualifier, selectCommand.ToString()))
            {
                if (!criteria.EngagementId.Equals(Guid.Empty))
                {
                    // The id is bound as a typed Guid parameter rather than written into the SQL
                    // text.
                    cmdProviderObjectQualifier.AddInParameter(command, "@EngagementId", DbType.Guid, criteria.EngagementId);
                }
                else if (!criteria.ProjectedResourceId.Equals(Guid.Empty))
                {
                    // Reached only with an empty EngagementId and a non-empty ProjectedResourceId,
                    // matching the WHERE branch written above.
                    cmdProviderObjectQualifier.AddInParameter(command, "@ProjectedResourceId", DbType.Guid, criteria.ProjectedResourceId);
                }


                // As in the list fetch, the reader is disposed before the command that produced
                // it.
                using (CPSafeDataReader dr = new CPSafeDataReader(cmdProviderObjectQualifier.ExecuteReader(command)))
                {
                    // If the filter matches no rows, or the inner joins exclude them, the loop
                    // does not run and the list stays empty.
                    while (dr.Read())
                    {
                        // Arguments are passed by position to the long Result constructor, so
                        // their order must match its parameter list exactly. Swapping two Guid or
                        // two string arguments would still compile but store values in the wrong
                        // properties.
                        this.Add(new NameValuePair(dr.GetGuid("projectedresourceid"),
                                                   new Result(dr.GetGuid("ProjectedResourceId"),
                                                              dr.GetGuid("CustomerId"),
                                                              dr.GetGuid("EngagementId"),
                                                              dr.GetGuid("BillingOfficeId"),
                                                              dr.GetGuid("BillingRoleId"),
                                                              dr.GetNullableGuid("FunctionId"),
                                                              dr.GetNullableGuid("RequestId"),
                                                              dr.GetNullableGuid("ResourceId"),
                                                              dr.GetBoolean("TaskCreated"),
                                                              dr.GetNullableGuid("TaskId"),
                                                              dr.GetNullableDecimal("EstimatedHours"),
                                                              dr.GetSmartDate("StartDate"),
                                                              dr.GetSmartDate("FinishDate"),
                                                              dr.GetString("Comments"),
                                                              dr.GetBoolean("SoftBooked"),
                                                              dr.GetSmartDate("CreatedOn"),
                                                              dr.GetNullableGuid("CreatedBy"),
                                                              dr.GetSmartDate("UpdatedOn"),
                                                              dr.GetNullableGuid("UpdatedBy"),
                                                              dr.GetString("ResourceName"),
                                                              dr.GetString("AlternateName"),
                                                              dr.GetString("BillingRoleDescription"),
                                                              dr.GetString("FunctionDescription"),
                                                              dr.GetString("CurrentStatus"),
                                                              dr.GetString("RequestNumber"),
                                                              dr.GetNullableGuid("InitiatorId"),
                                                              dr.GetString("BillingOfficeName"),
                                                              dr.GetNullableGuid("RequestedResourceId"),
                                                              dr.GetString("RequestedResourceName"),
                                                              dr.GetString("RequestedAlternateName"),
                                                              dr.GetString("engagementname"),
                                                              dr.GetString("engagementaltname"),
                                                              dr.GetString("customername"),
                                                              dr.GetString("customeraltname"),
                                                              dr.GetString("taskname"),
                                                              dr.GetString("createdbyname"),
                                                              dr.GetString("createdbyaltname"),
                                                              dr.GetString("updatedbyname"),
                                                              dr.GetString("updatedbyaltname")
                                                              )
                                                              )
                                 );

                    }
                }
            }

            // Relocking here mirrors the list fetch, so both factories hand back a read-only list
            // with notifications enabled.
            this.IsReadOnly = true;
            this.RaiseListChangedEvents = true;
        }
        #endregion

        #region Criteria Objects

        /// <summary>
        /// The criteria objects are marked serializable because the data portal may carry them to
        /// another process before the matching fetch runs.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetProjectedResourceList : CPCriteriaBase<CriteriaGetProjectedResourceList>
        {
            /// <summary>
            /// The registered property stores MaxRecords in the base class's field manager, which
            /// is what ReadProperty and LoadProperty read and write.
            /// </summary>
            public static readonly PropertyInfo<Int32> MaxRecordsProperty = RegisterProperty<Int32>(c => c.MaxRecords);
            internal Int32 MaxRecords
            {
                get
                {
                    // ReadProperty returns the stored value without the authorization check that
                    // GetProperty applies.
                    return ReadProperty(MaxRecordsProperty);
                }
                set
                {
                    LoadProperty(MaxRecordsProperty, value);
                }
            }
            /// <summary>
            /// A criteria created without arguments keeps MaxRecords at its default of 0, which the
            /// list fetch treats as no row limit.
            /// </summary>
            internal CriteriaGetProjectedResourceList()
            { }
            internal CriteriaGetProjectedResourceList(int maxRecords)
            {
                // This goes through the internal setter, which uses LoadProperty and so stores the
                // value without running business rules.
                MaxRecords = maxRecords;
            }
        }

        [Serializable()]
        protected internal class CriteriaGetProjectedResourceById : CPCriteriaBase<CriteriaGetProjectedResourceById>
        {
            /// <summary>
            /// Both ids are registered properties so that they travel with the criteria through the
            /// data portal.
            /// </summary>
            public static readonly PropertyInfo<System.Guid> ProjectedResourceIdProperty = RegisterProperty<System.Guid>(c => c.ProjectedResourceId);
            internal System.Guid ProjectedResourceId
            {
                get
                {
                    return ReadProperty(ProjectedResourceIdProperty);
                }
                set
                {
                    LoadProperty(ProjectedResourceIdProperty, value);
                }
            }
            public static readonly PropertyInfo<System.Guid> EngagementIdProperty = RegisterProperty<System.Guid>(c => c.EngagementId);
            internal System.Guid EngagementId
            {
                get
                {
                    return ReadProperty(EngagementIdProperty);
                }
                set
                {
                    LoadProperty(EngagementIdProperty, value);
                }
            }
            internal CriteriaGetProjectedResourceById()
            { }

            /// <summary>
            /// The parameter names shadow the properties. The this. qualifier is what sends each
            /// value to its property instead of back to the parameter.
            /// </summary>
            internal CriteriaGetProjectedResourceById(Guid ProjectedResourceId, Guid EngagementId)
            {
                this.ProjectedResourceId = ProjectedResourceId;
                this.EngagementId = EngagementId;
            }
        }

        #endregion Criteria Objects

        #region Result

        /// <summary>
        /// This class will represent each result that will be returned for the list.
        /// </summary>
        [Serializable()]
        public class Result : CPReadOnlyBase<Result>
        {

            /// <summary>
            /// Result holds one row. Every setter is private and uses LoadProperty, so values are
            /// fixed by the constructors and afterwards only read through the public getters.
            /// </summary>
            public static readonly PropertyInfo<System.Guid> ProjectedResourceIdProperty = RegisterProperty<System.Guid>(c => c.ProjectedResourceId);
            public System.Guid ProjectedResourceId
            {
                // GetProperty, unlike ReadProperty, goes through CSLA's per-property read
                // authorization before returning the stored value.
                get { return GetProperty(ProjectedResourceIdProperty); }
                private set { LoadProperty(ProjectedResourceIdProperty, value); }
            }

            public static readonly PropertyInfo<System.String> ResourceNameProperty = RegisterProperty<System.String>(c => c.ResourceName);
            public System.String ResourceName
            {
                get { return GetProperty(ResourceNameProperty); }
                private set { LoadProperty(ResourceNameProperty, value); }
            }

            public static readonly PropertyInfo<System.String> AlternateNameProperty = RegisterProperty<System.String>(c => c.AlternateName);
            public System.String AlternateName
            {
                get { return GetProperty(AlternateNameProperty); }
                private set { LoadProperty(AlternateNameProperty, value); }
            }

            public static readonly PropertyInfo<System.String> BillingRoleDescriptionProperty = RegisterProperty<System.String>(c => c.BillingRoleDescription);
            public System.String BillingRoleDescription
            {
                get { return GetProperty(BillingRoleDescriptionProperty); }
                private set { LoadProperty(BillingRoleDescriptionProperty, value); }
            }

            public static readonly PropertyInfo<System.String> FunctionDescriptionProperty = RegisterProperty<System.String>(c => c.FunctionDescription);
            public System.String FunctionDescription
            {
                get { return GetProperty(FunctionDescriptionProperty); }
                private set { LoadProperty(FunctionDescriptionProperty, value); }
            }

            public static readonly PropertyInfo<System.String> CurrentStatusProperty = RegisterProperty<System.String>(c => c.CurrentStatus);
            public System.String CurrentStatus
            {
                get { return GetProperty(CurrentStatusProperty); }
                private set { LoadProperty(CurrentStatusProperty, value); }
            }

            public static readonly PropertyInfo<System.String> RequestNumberProperty = RegisterProperty<System.String>(c => c.RequestNumber);
            public System.String RequestNumber
            {
                get { return GetProperty(RequestNumberProperty); }
                private set { LoadProperty(RequestNumberProperty, value); }
            }

            /// <summary>
            /// InitiatorId comes from the request join. When no request joins, the SQL supplies the
            /// placeholder GUID rather than null.
            /// </summary>
            public static readonly PropertyInfo<System.Guid?> InitiatorIdProperty = RegisterProperty<System.Guid?>(c => c.InitiatorId);
            public System.Guid? InitiatorId
            {
                get { return GetProperty(InitiatorIdProperty); }
                private set { LoadProperty(InitiatorIdProperty, value); }
            }

            public static readonly PropertyInfo<System.String> BillingOfficeNameProperty = RegisterProperty<System.String>(c => c.BillingOfficeName);
            public System.String BillingOfficeName
            {
                get { return GetProperty(BillingOfficeNameProperty); }
                private set { LoadProperty(BillingOfficeNameProperty, value); }
            }

            /// <summary>
            /// Both fetches read CustomerId from the projected resource row itself, not from the
            /// engagement's customer join.
            /// </summary>
            public static readonly PropertyInfo<System.Guid> CustomerIdProperty = RegisterProperty<System.Guid>(c => c.CustomerId);
            public System.Guid CustomerId
            {
                get { return GetProperty(CustomerIdProperty); }
                private set { LoadProperty(CustomerIdProperty, value); }
            }
            public static readonly PropertyInfo<System.Guid> EngagementIdProperty = RegisterProperty<System.Guid>(c => c.EngagementId);
            public System.Guid EngagementId
            {
                get { return GetProperty(EngagementIdProperty); }
                private set { LoadProperty(EngagementIdProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid> BillingOfficeIdProperty = RegisterProperty<System.Guid>(c => c.BillingOfficeId);
            public System.Guid BillingOfficeId
            {
                get { return GetProperty(BillingOfficeIdProperty); }
                private set { LoadProperty(BillingOfficeIdProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid> BillingRoleIdProperty = RegisterProperty<System.Guid>(c => c.BillingRoleId);
            public System.Guid BillingRoleId
            {
                get { return GetProperty(BillingRoleIdProperty); }
                private set { LoadProperty(BillingRoleIdProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid?> FunctionIdProperty = RegisterProperty<System.Guid?>(c => c.FunctionId);
            public System.Guid? FunctionId
            {
                get { return GetProperty(FunctionIdProperty); }
                private set { LoadProperty(FunctionIdProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid?> RequestIdProperty = RegisterProperty<System.Guid?>(c => c.RequestId);
            public System.Guid? RequestId
            {
                get { return GetProperty(RequestIdProperty); }
                private set { LoadProperty(RequestIdProperty, value); }
            }

            /// <summary>
            /// ResourceId is the only nullable id that both constructors set. The six-argument
            /// constructor leaves FunctionId, RequestId and the other ids unset.
            /// </summary>
            public static readonly PropertyInfo<System.Guid?> ResourceIdProperty = RegisterProperty<System.Guid?>(c => c.ResourceId);
            public System.Guid? ResourceId
            {
                get { return GetProperty(ResourceIdProperty); }
                private set { LoadProperty(ResourceIdProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid?> RequestedResourceIdProperty = RegisterProperty<System.Guid?>(c => c.RequestedResourceId);
            public System.Guid? RequestedResourceId
            {
                get { return GetProperty(RequestedResourceIdProperty); }
                private set { LoadProperty(RequestedResourceIdProperty, value); }
            }

            public static readonly PropertyInfo<System.Boolean> TaskCreatedProperty = RegisterProperty<System.Boolean>(c => c.TaskCreated);
            public System.Boolean TaskCreated
            {
                get { return GetProperty(TaskCreatedProperty); }
                private set { LoadProperty(TaskCreatedProperty, value); }
            }

            public static readonly PropertyInfo<System.Guid?> TaskIdProperty = RegisterProperty<System.Guid?>(c => c.TaskId);
            public System.Guid? TaskId
            {
                get { return GetProperty(TaskIdProperty); }
                private set { LoadProperty(TaskIdProperty, value); }
            }

            /// <summary>
            /// The property is nullable, but the by-id SQL turns a missing estimate into 0 before
            /// it reaches here. Only Results from the short constructor keep the default.
            /// </summary>
            public static readonly PropertyInfo<System.Nullable<System.Decimal>> EstimatedHoursProperty = RegisterProperty<System.Nullable<System.Decimal>>(p => p.EstimatedHours);
            public System.Nullable<System.Decimal> EstimatedHours
            {
                get
                {
                    return GetProperty(EstimatedHoursProperty);
                }
                private set
                {
                    LoadProperty(EstimatedHoursProperty, value);
                }
            }

            /// <summary>
            /// The date columns are not wrapped in Isnull, so a missing date is handled entirely by
            /// the reader's GetSmartDate conversion.
            /// </summary>
            public static readonly PropertyInfo<SmartDate> StartDateProperty = RegisterProperty<SmartDate>(p => p.StartDate);
            public SmartDate StartDate
            {
                get
                {
                    return GetProperty(StartDateProperty);
                }
                private set
                {
                    LoadProperty(StartDateProperty, value);
                }
            }

            public static readonly PropertyInfo<SmartDate> FinishDateProperty = RegisterProperty<SmartDate>(p => p.FinishDate);
            public SmartDate FinishDate
            {
                get
                {
                    return GetProperty(FinishDateProperty);
                }
                private set
                {
                    LoadProperty(FinishDateProperty, value);
                }
            }

            /// <summary>
            /// In the by-id fetch, a missing comment arrives as an empty string from the SQL Isnull
            /// rather than as null.
            /// </summary>
            public static readonly PropertyInfo<System.String> CommentsProperty = RegisterProperty<System.String>(c => c.Comments);
            public System.String Comments
            {
                get { return GetProperty(CommentsProperty); }
                private set { LoadProperty(CommentsProperty, value); }
            }

            public static readonly PropertyInfo<System.Boolean> SoftBookedProperty = RegisterProperty<System.Boolean>(c => c.SoftBooked);
            public System.Boolean SoftBooked
            {
                get { return GetProperty(SoftBookedProperty); }
                private set { LoadProperty(SoftBookedProperty, value); }
            }

            public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
            public SmartDate CreatedOn
            {
                get
                {
                    return GetProperty(CreatedOnProperty);
                }
                private set
                {
                    LoadProperty(CreatedOnProperty, value);
                }
            }

            public static readonly PropertyInfo<System.Guid?> CreatedByProperty = RegisterProperty<System.Guid?>(c => c.CreatedBy);
            public System.Guid? CreatedBy
            {
                get { return GetProperty(CreatedByProperty); }
                private set { LoadProperty(CreatedByProperty, value); }
            }

            public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn);
            public SmartDate UpdatedOn
            {
                get
                {
                    return GetProperty(UpdatedOnProperty);
                }
                private set
                {
                    LoadProperty(UpdatedOnProperty, value);
                }
            }

            public static readonly PropertyInfo<System.Guid?> UpdatedByProperty = RegisterProperty<System.Guid?>(c => c.UpdatedBy);
            public System.Guid? UpdatedBy
            {
                get { return GetProperty(UpdatedByProperty); }
                private set { LoadProperty(UpdatedByProperty, value); }
            }

            /// <summary>
            /// Filled from the r1 join on the requested resource id, separate from ResourceName,
            /// which comes from the assigned resource.
            /// </summary>
            public static readonly PropertyInfo<System.String> RequestedResourceNameProperty = RegisterProperty<System.String>(c => c.RequestedResourceName);
            public System.String RequestedResourceName
            {
                get { return GetProperty(RequestedResourceNameProperty); }
                private set { LoadProperty(RequestedResourceNameProperty, value); }
            }

            public static readonly PropertyInfo<System.String> RequestedAlternateNameProperty = RegisterProperty<System.String>(c => c.RequestedAlternateName);
            public System.String RequestedAlternateName
            {
                get { return GetProperty(RequestedAlternateNameProperty); }
                private set { LoadProperty(RequestedAlternateNameProperty, value); }
            }

            public static readonly PropertyInfo<System.String> EngagementNameProperty = RegisterProperty<System.String>(c => c.EngagementName);
            public System.String EngagementName
            {
                get { return GetProperty(EngagementNameProperty); }
                private set { LoadProperty(EngagementNameProperty, value); }
            }

            public static readonly PropertyInfo<System.String> EngagementAltNameProperty = RegisterProperty<System.String>(c => c.EngagementAltName);
            public System.String EngagementAltName
            {
                get { return GetProperty(EngagementAltNameProperty); }
                private set { LoadProperty(EngagementAltNameProperty, value); }
            }

            public static readonly PropertyInfo<System.String> CustomerNameProperty = RegisterProperty<System.String>(c => c.CustomerName);
            public System.String CustomerName
            {
                get { return GetProperty(CustomerNameProperty); }
                private set { LoadProperty(CustomerNameProperty, value); }
            }

            public static readonly PropertyInfo<System.String> CustomerAltNameProperty = RegisterProperty<System.String>(c => c.CustomerAltName);
            public System.String CustomerAltName
            {
                get { return GetProperty(CustomerAltNameProperty); }
                private set { LoadProperty(CustomerAltNameProperty, value); }
            }

            public static readonly PropertyInfo<System.String> TaskNameProperty = RegisterProperty<System.String>(c => c.TaskName);
            public System.String TaskName
            {
                get { return GetProperty(TaskNameProperty); }
                private set { LoadProperty(TaskNameProperty, value); }
            }

            /// <summary>
            /// The creator and updater names come from joining resources on the audit ids. They are
            /// empty strings when no matching resource row exists.
            /// </summary>
            public static readonly PropertyInfo<System.String> CreatedByNameProperty = RegisterProperty<System.String>(c => c.CreatedByName);
            public System.String CreatedByName
            {
                get { return GetProperty(CreatedByNameProperty); }
                private set { LoadProperty(CreatedByNameProperty, value); }
            }

            public static readonly PropertyInfo<System.String> CreatedByAltNameProperty = RegisterProperty<System.String>(c => c.CreatedByAltName);
            public System.String CreatedByAltName
            {
                get { return GetProperty(CreatedByAltNameProperty); }
                private set { LoadProperty(CreatedByAltNameProperty, value); }
            }

            public static readonly PropertyInfo<System.String> UpdatedByNameProperty = RegisterProperty<System.String>(c => c.UpdatedByName);
            public System.String UpdatedByName
            {
                get { return GetProperty(UpdatedByNameProperty); }
                private set { LoadProperty(UpdatedByNameProperty, value); }
            }

            public static readonly PropertyInfo<System.String> UpdatedByAltNameProperty = RegisterProperty<System.String>(c => c.UpdatedByAltName);
            public System.String UpdatedByAltName
            {
                get { return GetProperty(UpdatedByAltNameProperty); }
                private set { LoadProperty(UpdatedByAltNameProperty, value); }
            }

            /// <summary>
            /// The parameterless constructor leaves every property at its registered default.
            /// </summary>
            public Result()
            { }

            /// <summary>
            /// Used by the list fetch. Only these six properties are set, so Results from
            /// GetProjectedResourceList carry ids but no names, dates or descriptions.
            /// </summary>
            public Result(System.Guid ProjectedResourceId, System.Guid CustomerId, System.Guid EngagementId, System.Guid BillingOfficeId, System.Guid BillingRoleId, System.Guid? ResourceId)
            {
                this.ProjectedResourceId = ProjectedResourceId;
                this.CustomerId = CustomerId;
                this.EngagementId = EngagementId;
                this.BillingOfficeId = BillingOfficeId;
                this.BillingRoleId = BillingRoleId;
                this.ResourceId = ResourceId;
            }

            /// <summary>
            /// Used by the by-id fetch. Each this. assignment goes through the private setter and
            /// LoadProperty, and the parameter order must match the positional reader calls in that
            /// fetch.
            /// </summary>
            public Result(System.Guid ProjectedResourceId, System.Guid CustomerId, System.Guid EngagementId, System.Guid BillingOfficeId, System.Guid BillingRoleId, System.Guid? FunctionId, System.Guid? RequestId, System.Guid? ResourceId, System.Boolean TaskCreated, System.Guid? TaskId, System.Decimal? EstimatedHours, Csla.SmartDate StartDate, Csla.SmartDate FinishDate, string Comments, System.Boolean SoftBooked, Csla.SmartDate CreatedOn, System.Guid? CreatedBy, Csla.SmartDate UpdatedOn, System.Guid? UpdatedBy, string ResourceName, string AlternateName, string BillingRoleDescription, string FunctionDescription, string CurrentStatus, string RequestNumber, System.Guid? InitiatorId, string BillingOfficeName, System.Guid? RequestedResourceId, string RequestedResourceName, string RequestedAlternateName, string EngagementName, string EngagementAltName, string CustomerName, string CustomerAltName, string TaskName, string CreatedByName, string CreatedByAltName, string UpdatedByName, string UpdatedByAltName)
            {
                this.ProjectedResourceId = ProjectedResourceId;
                this.CustomerId = CustomerId;
                this.EngagementId = EngagementId;
                this.BillingOfficeId = BillingOfficeId;
                this.BillingRoleId = BillingRoleId;
                this.FunctionId = FunctionId;
                this.RequestId = RequestId;
                this.ResourceId = ResourceId;
                this.TaskCreated = TaskCreated;
                this.TaskId = TaskId;
                this.EstimatedHours = EstimatedHours;
                this.StartDate = StartDate;
                this.FinishDate = FinishDate;
                this.Comments = Comments;
                this.SoftBooked = SoftBooked;
                this.CreatedOn = CreatedOn;
                this.CreatedBy = CreatedBy;
                this.UpdatedOn = UpdatedOn;
                this.UpdatedBy = UpdatedBy;
                this.ResourceName = ResourceName;
                this.AlternateName = AlternateName;
                this.BillingRoleDescription = BillingRoleDescription;
                this.FunctionDescription = FunctionDescription;
                this.CurrentStatus = CurrentStatus;
                this.RequestNumber = RequestNumber;
                this.InitiatorId = InitiatorId;
                this.BillingOfficeName = BillingOfficeName;
                this.RequestedResourceId = RequestedResourceId;
                this.RequestedResourceName = RequestedResourceName;
                this.RequestedAlternateName = RequestedAlternateName;
                this.EngagementName = EngagementName;
                this.EngagementAltName = EngagementAltName;
                this.CustomerName = CustomerName;
                this.CustomerAltName = CustomerAltName;
                this.TaskName = TaskName;
                this.CreatedByName = CreatedByName;
                this.CreatedByAltName = CreatedByAltName;
                this.UpdatedByName = UpdatedByName;
                this.UpdatedByAltName = UpdatedByAltName;
            }
        }
        #endregion Result
    }
}
