/*
 * Runs a set of resource-request lookups and updates as one CSLA command object. Each static
 * factory fills a new command with a CommandType and only the inputs that operation needs, then
 * passes it to DataPortal.Execute. On the data-portal side, DataPortal_Execute switches on
 * CommandType and calls one private Execute_ method. That method runs parameterised SQL or a
 * stored procedure built from the command's properties and writes the outcome into the result
 * properties (sRet, bRet, WorkgroupId/WorkgroupName or ExecuteResult) of the object the factory
 * returns. All operations share the same input and result properties, so which properties mean
 * anything depends on the CommandType used.
 */
using System;
using System.Data.Common;
using System.Data.SqlClient;
using System.Linq;
using System.Text;
using Csla;
using Albezo.CommonServices.BO;
using Albezo.CommonServices;
using Albezo.CommonServices.BO.Data;
using System.Data;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel;
using Albezo.CommonServices.BO.DataTypes;

namespace Albezo.BusinessServices.ResourceRequest
{
    /// <summary>
    /// The class is serializable and all of its state is held in CSLA managed properties, so inputs
    /// and results travel with the object through the data portal. Every setter uses LoadProperty,
    /// which stores the value directly without running the business-rule checks that SetProperty
    /// would.
    /// </summary>
    [Serializable()]
    public class ResourceRequestCommand : CPCommandBase<ResourceRequestCommand>
    {
        /// <summary>
        /// Chooses the branch DataPortal_Execute takes. The setter is private, so only this class's
        /// factory methods, through their object initializers, can choose an operation.
        /// </summary>
        public static readonly PropertyInfo<ResourceRequestCommandType> CommandTypeProperty = RegisterProperty<ResourceRequestCommandType>(c => c.CommandType);
        private ResourceRequestCommandType CommandType
        {
            get { return ReadProperty(CommandTypeProperty); }
            set { LoadProperty(CommandTypeProperty, value); }
        }
        /// <summary>
        /// Gate that every factory checks before building a command. It returns true
        /// unconditionally, so the SecurityException branches in the factories cannot be reached as
        /// written.
        /// </summary>
        public static bool CanExecuteCommand()
        {
            return true;
        }

        public static readonly PropertyInfo<Nullable<Guid>> BillingRoleIdProperty =
        RegisterProperty<Nullable<Guid>>(c => c.BillingRoleId);
        public Nullable<Guid> BillingRoleId
        {
            get { return ReadProperty(BillingRoleIdProperty); }
            set { LoadProperty(BillingRoleIdProperty, value); }
        }


        /// <summary>
        /// Lookup key for GetStatusCodeDesciption. It is also copied into ExecuteResult.Code so the
        /// caller gets back the code alongside its description.
        /// </summary>
        public static readonly PropertyInfo<string> CodeProperty =
        RegisterProperty<string>(c => c.Code);
        public string Code
        {
            get { return ReadProperty(CodeProperty); }
            set { LoadProperty(CodeProperty, value); }
        }


        public static readonly PropertyInfo<Guid> ResourceRequestIdProperty =
        RegisterProperty<Guid>(c => c.ResourceRequestId);
        public Guid ResourceRequestId
        {
            get { return ReadProperty(ResourceRequestIdProperty); }
            set { LoadProperty(ResourceRequestIdProperty, value); }
        }


        public static readonly PropertyInfo<string> TypeProperty =
        RegisterProperty<string>(c => c.Type);
        public string Type
        {
            get { return ReadProperty(TypeProperty); }
            set { LoadProperty(TypeProperty, value); }
        }


        /// <summary>
        /// Together with EndDate, used only by CheckAllowRequestChanges, where both are passed to
        /// F_CheckRequestChanges as DbType.DateTime parameters.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> StartDateProperty =
        RegisterProperty<SmartDate>(c => c.StartDate);
        public SmartDate StartDate
        {
            get { return ReadProperty(StartDateProperty); }
            set { LoadProperty(StartDateProperty, value); }
        }


        public static readonly PropertyInfo<SmartDate> EndDateProperty =
        RegisterProperty<SmartDate>(c => c.EndDate);
        public SmartDate EndDate
        {
            get { return ReadProperty(EndDateProperty); }
            set { LoadProperty(EndDateProperty, value); }
        }


        public static readonly PropertyInfo<int> iCancelProperty =
        RegisterProperty<int>(c => c.iCancel);
        public int iCancel
        {
            get { return ReadProperty(iCancelProperty); }
            set { LoadProperty(iCancelProperty, value); }
        }


        /// <summary>
        /// Resource key for AllocateResourceEffort and GetRManagerWorkgroup. For HasFullEditAccess
        /// and HasInitiatorAccess it holds the logged-in resource whose access is being checked.
        /// </summary>
        public static readonly PropertyInfo<Guid> ResourceIdProperty =
        RegisterProperty<Guid>(c => c.ResourceId);
        public Guid ResourceId
        {
            get { return ReadProperty(ResourceIdProperty); }
            set { LoadProperty(ResourceIdProperty, value); }
        }


        public static readonly PropertyInfo<string> sXMLProperty =
        RegisterProperty<string>(c => c.sXML);
        public string sXML
        {
            get { return ReadProperty(sXMLProperty); }
            set { LoadProperty(sXMLProperty, value); }
        }


        public static readonly PropertyInfo<Guid> EntityIdProperty =
        RegisterProperty<Guid>(c => c.EntityId);
        public Guid EntityId
        {
            get { return ReadProperty(EntityIdProperty); }
            set { LoadProperty(EntityIdProperty, value); }
        }


        /// <summary>
        /// Execute_IsSoftBooked only acts on the exact strings "PRJ" and "TSK" and ignores any
        /// other value. GetRManagerWorkgroup passes the string to SQL unchanged.
        /// </summary>
        public static readonly PropertyInfo<string> RequestLevelProperty =
        RegisterProperty<string>(c => c.RequestLevel);
        public string RequestLevel
        {
            get { return ReadProperty(RequestLevelProperty); }
            set { LoadProperty(RequestLevelProperty, value); }
        }


        /// <summary>
        /// Task key used only by GetResourceRequestBillingOffice to pick the Tasks row.
        /// </summary>
        public static readonly PropertyInfo<Guid> TaskIdProperty =
        RegisterProperty<Guid>(c => c.TaskId);
        public Guid TaskId
        {
            get { return ReadProperty(TaskIdProperty); }
            set { LoadProperty(TaskIdProperty, value); }
        }


        /// <summary>
        /// LangId, bITD and PagecontentId are the three arguments of F_GetStringLookup, in that
        /// order, and are used only by GetStringLookup.
        /// </summary>
        public static readonly PropertyInfo<string> LangIdProperty =
        RegisterProperty<string>(c => c.LangId);
        public string LangId
        {
            get { return ReadProperty(LangIdProperty); }
            set { LoadProperty(LangIdProperty, value); }
        }


        public static readonly PropertyInfo<bool> bITDProperty =
        RegisterProperty<bool>(c => c.bITD);
        public bool bITD
        {
            get { return ReadProperty(bITDProperty); }
            set { LoadProperty(bITDProperty, value); }
        }


        public static readonly PropertyInfo<string> PagecontentIdProperty =
        RegisterProperty<string>(c => c.PagecontentId);
        public string PagecontentId
        {
            get { return ReadProperty(PagecontentIdProperty); }
            set { LoadProperty(PagecontentIdProperty, value); }
        }

        /// <summary>
        /// Structured result filled by GetStatusCodeDesciption, GetResourceRequestDetails and
        /// GetResourceRequestBillingOffice, each of which uses a different ExecuteResultObject
        /// constructor. GetResourceRequestBillingOffice leaves it unassigned when no task row comes
        /// back.
        /// </summary>
        public static readonly PropertyInfo<ExecuteResultObject> ExecuteResultProperty =
        RegisterProperty<ExecuteResultObject>(c => c.ExecuteResult);
        public ExecuteResultObject ExecuteResult
        {
            get { return ReadProperty(ExecuteResultProperty); }
            set { LoadProperty(ExecuteResultProperty, value); }
        }


        /// <summary>
        /// String result used by GetStringLookup, GetAssignedResources and GetResourceRequestLevel.
        /// GetStringLookup only assigns it when a non-null caption is read, so otherwise it keeps
        /// its earlier value.
        /// </summary>
        public static readonly PropertyInfo<string> sRetProperty =
        RegisterProperty<string>(c => c.sRet);
        public string sRet
        {
            get { return ReadProperty(sRetProperty); }
            set { LoadProperty(sRetProperty, value); }
        }


        /// <summary>
        /// Boolean result of IsSoftBooked, IsResourceRequestAssigned, CheckAllowRequestChanges,
        /// HasFullEditAccess and HasInitiatorAccess. The first two methods differ in default:
        /// IsSoftBooked starts at true, while the two function checks start at false.
        /// </summary>
        public static readonly PropertyInfo<bool> bRetProperty =
        RegisterProperty<bool>(c => c.bRet);
        public bool bRet
        {
            get { return ReadProperty(bRetProperty); }
            set { LoadProperty(bRetProperty, value); }
        }

        public static readonly PropertyInfo<string> StatusDescriptionProperty =
            RegisterProperty<string>(c => c.StatusDescription);

        public string StatusDescription
        {
            get { return ReadProperty(StatusDescriptionProperty); }
            set { LoadProperty(StatusDescriptionProperty, value); }
        }

        /// <summary>
        /// WorkgroupId and WorkgroupName are filled only by GetRManagerWorkgroup. Both fall back to
        /// Guid.Empty and String.Empty when nothing usable is read.
        /// </summary>
        public static readonly PropertyInfo<Guid> WorkgroupIdProperty =
RegisterProperty<Guid>(c => c.WorkgroupId);
        public Guid WorkgroupId
        {
            get { return ReadProperty(WorkgroupIdProperty); }
            set { LoadProperty(WorkgroupIdProperty, value); }
        }


        public static readonly PropertyInfo<string> WorkgroupNameProperty =
        RegisterProperty<string>(c => c.WorkgroupName);
        public string WorkgroupName
        {
            get { return ReadProperty(WorkgroupNameProperty); }
            set { LoadProperty(WorkgroupNameProperty, value); }
        }


        #region factory methods

        /// <summary>
        /// Builds a GetStringLookup command from the language, page-content key and bITD flag. The
        /// caption comes back in sRet of the returned command.
        /// </summary>
        public static ResourceRequestCommand GetStringLookup(string sLangId, string pagecontentId, bool bItd)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            var resourceRequestCommand = new ResourceRequestCommand
            {
                CommandType = ResourceRequestCommandType.GetStringLookup,
                LangId = sLangId,
                PagecontentId = pagecontentId,
                bITD = bItd
            };
            // DataPortal.Execute runs DataPortal_Execute on the configured portal and returns the
            // command it gets back. Callers must read results from that return value.
            return DataPortal.Execute(resourceRequestCommand);
        }

        /// <summary>
        /// Asks whether a request's booking row is marked SoftBooked. The requestId/sRequestLevel
        /// pair picks the table, and the answer comes back in bRet.
        /// </summary>
        public static ResourceRequestCommand IsSoftBooked(Guid requestId, string sRequestLevel)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            var resourceRequestCommand = new ResourceRequestCommand
            {
                CommandType = ResourceRequestCommandType.IsSoftBooked,
                ResourceRequestId = requestId,
                RequestLevel = sRequestLevel
            };
            return DataPortal.Execute(resourceRequestCommand);
        }

        /// <summary>
        /// The sProjectedResourceId argument is stored in EntityId and is later bound as a
        /// TaskAssignmentId. The result is the semicolon-terminated list of resource ids in sRet.
        /// </summary>
        public static ResourceRequestCommand GetAssignedResources(Guid sProjectedResourceId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            var resourceRequestCommand = new ResourceRequestCommand
            {
                CommandType = ResourceRequestCommandType.GetAssignedResources,
                EntityId = sProjectedResourceId,
            };

            return DataPortal.Execute(resourceRequestCommand);
        }

        /// <summary>
        /// Resolves a workgroup from a resource, an entity and a request level. The outcome comes
        /// back through WorkgroupId and WorkgroupName, not through ExecuteResult.
        /// </summary>
        public static ResourceRequestCommand GetRManagerWorkgroup(Guid resourceId, Guid entityId, string requestLevel)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            var resourceRequestCommand = new ResourceRequestCommand
            {
                CommandType = ResourceRequestCommandType.GetRManagerWorkgroup,
                ResourceId = resourceId,
                EntityId = entityId,
                RequestLevel = requestLevel
            };

            return DataPortal.Execute(resourceRequestCommand);
        }

        /// <summary>
        /// Looks up the description for a status code. ExecuteResult is always filled, with an
        /// empty description when nothing is found.
        /// </summary>
        public static ResourceRequestCommand GetStatusCodeDesciption(string code)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            var resourceRequestCommand = new ResourceRequestCommand
            {
                CommandType = ResourceRequestCommandType.GetStatusCodeDesciption,
                Code = code
            };

            return DataPortal.Execute(resourceRequestCommand);
        }

        /// <summary>
        /// Returns the request's InitiateLevel in sRet, or an empty string when the request or the
        /// value is missing.
        /// </summary>
        public static ResourceRequestCommand GetResourceRequestLevel(Guid resourceRequestId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            var resourceRequestCommand = new ResourceRequestCommand
            {
                CommandType = ResourceRequestCommandType.GetResourceRequestLevel,
                ResourceRequestId = resourceRequestId
            };
            return DataPortal.Execute(resourceRequestCommand);
        }

        /// <summary>
        /// Passes the proposed type, date range and cancel flag to F_CheckRequestChanges. bRet is
        /// true only when that function returns a non-null true.
        /// </summary>
        public static ResourceRequestCommand CheckAllowRequestChanges(Guid resourceRequestId
            , string type, SmartDate startDate, SmartDate endDate, int icancel)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            var resourceRequestCommand = new ResourceRequestCommand
            {
                CommandType = ResourceRequestCommandType.CheckAllowRequestChanges,
                ResourceRequestId = resourceRequestId,
                Type = type,
                StartDate = startDate,
                EndDate = endDate,
                iCancel = icancel
            };
            return DataPortal.Execute(resourceRequestCommand);
        }

        /// <summary>
        /// Sends the XML payload for one resource to the CPPrepareData procedure. The
        /// sessionRequestId argument fills ResourceRequestId.
        /// </summary>
        public static ResourceRequestCommand AllocateResourceEffort(Guid resourceId, Guid sessionRequestId, string sxml, string type)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            var resourceRequestCommand = new ResourceRequestCommand
            {
                CommandType = ResourceRequestCommandType.AllocateResourceEffort,
                ResourceId = resourceId,
                ResourceRequestId = sessionRequestId,
                sXML = sxml,
                Type = type
            };
            return DataPortal.Execute(resourceRequestCommand);
        }

        public static ResourceRequestCommand UnlockLevellingLocks(Guid sessionRequestId, string level)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            var resourceRequestCommand = new ResourceRequestCommand
            {
                CommandType = ResourceRequestCommandType.UnlockLevellingLocks,
                ResourceRequestId = sessionRequestId,
                Type = level,
            };
            return DataPortal.Execute(resourceRequestCommand);
        }


        /// <summary>
        /// bRet reports the value of F_ResourceRequestisAssigned. It is false when the function
        /// returns NULL or no row.
        /// </summary>
        public static ResourceRequestCommand IsResourceRequestAssigned(Guid resourceRequestId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            var resourceRequestCommand = new ResourceRequestCommand
            {
                CommandType = ResourceRequestCommandType.IsResourceRequestAssigned,
                ResourceRequestId = resourceRequestId
            };
            return DataPortal.Execute(resourceRequestCommand);
        }

        /// <summary>
        /// Checks whether loggedInResourceId has full edit access to the request. The procedure's
        /// output flag comes back in bRet.
        /// </summary>
        public static ResourceRequestCommand HasFullEditAccess(Guid resourceRequestId, Guid loggedInResourceId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            var resourceRequestCommand = new ResourceRequestCommand
            {
                CommandType = ResourceRequestCommandType.HasFullEditAccess,
                ResourceRequestId = resourceRequestId,
                ResourceId = loggedInResourceId
            };
            return DataPortal.Execute(resourceRequestCommand);
        }

        public static ResourceRequestCommand HasInitiatorAccess(Guid resourceRequestId, Guid loggedInResourceId)
        {
            if (!CanExecuteCommand()) throw new System.Security.SecurityException("Not authorized to execute command");

            var resourceRequestCommand = new ResourceRequestCommand
            {
                CommandType = ResourceRequestCommandType.HasInitiatorAccess,
                ResourceRequestId = resourceRequestId,
                ResourceId = loggedInResourceId
            };
            return DataPortal.Execute(resourceRequestCommand);
        }


        /// <summary>
        /// Fetches the billing office of a billing role together with a task's id and name. The
        /// result comes back in ExecuteResult's BillingOffice and Task properties.
        /// </summary>
        public static ResourceRequestCommand GetResourceRequestBillingOffice(Guid taskId, Guid? billingRoleId)
        {
            if (!CanExecuteCommand())
                throw new System.Security.SecurityException("Not authorized to execute command");

            var resourceRequestCommand = new ResourceRequestCommand
            {
                CommandType = ResourceRequestCommandType.GetResourceRequestBillingOffice,
                BillingRoleId = billingRoleId,
                TaskId = taskId
            };
            return DataPortal.Execute(resourceRequestCommand);
        }

        /// <summary>
        /// Fetches billing role, function, requested resource, assigned resource and request number
        /// for one request. The result comes back as an ExecuteResultObject in ExecuteResult.
        /// </summary>
        public static ResourceRequestCommand GetResourceRequestDetails(Guid resourceRequestId)
        {
            if (!CanExecuteCommand()) throw new System.Security.SecurityException("Not authorized to execute command");
            var resourceRequestCommand = new ResourceRequestCommand()
            {
                CommandType = ResourceRequestCommandType.GetResourceRequestDetails,
                ResourceRequestId = resourceRequestId
            };
            return DataPortal.Execute(resourceRequestCommand);
        }
        #endregion

        /// <summary>
        /// Dispatches on CommandType to exactly one Execute_ method. An enum value without a case
        /// runs nothing, and the command returns with its result properties as they were.
        /// </summary>
        protected override void DataPortal_Execute()
        {
            switch (CommandType)
            {
                case ResourceRequestCommandType.GetStatusCodeDesciption:
                    Execute_GetStatusCodeDesciption();
                    break;
                case ResourceRequestCommandType.GetResourceRequestLevel:
                    Execute_GetResourceRequestLevel();
                    break;
                case ResourceRequestCommandType.IsResourceRequestAssigned:
                    Execute_IsResourceRequestAssigned();
                    break;
                case ResourceRequestCommandType.CheckAllowRequestChanges:
                    Execute_CheckAllowRequestChanges();
                    break;
                case ResourceRequestCommandType.AllocateResourceEffort:
                    Execute_AllocateResourceEffort();
                    break;
                case ResourceRequestCommandType.UnlockLevellingLocks:
                    Execute_UnlockLevellingLocks();
                    break;
                case ResourceRequestCommandType.GetRManagerWorkgroup:
                    Execute_GetRManagerWorkgroup();
                    break;
                case ResourceRequestCommandType.GetAssignedResources:
                    Execute_GetAssignedResources();
                    break;
                case ResourceRequestCommandType.IsSoftBooked:
                    Execute_IsSoftBooked();
                    break;
                case ResourceRequestCommandType.GetStringLookup:
                    Execute_GetStringLookup();
                    break;
                case ResourceRequestCommandType.HasFullEditAccess:
                    Execute_HasFullEditAccess();
                    break;
                case ResourceRequestCommandType.HasInitiatorAccess:
                    Execute_HasInitiatorAccess();
                    break;
                case ResourceRequestCommandType.GetResourceRequestBillingOffice:
                    Execute_GetResourceRequestBillingOffice();
                    break;
                case ResourceRequestCommandType.GetResourceRequestDetails:
                    Execute_GetResourceRequestDetails();
                    break;
            }
        }

        /// <summary>
        /// Selects the scalar F_GetStringLookup result as Caption. bRet is set to true before the
        /// query regardless of the outcome.
        /// </summary>
        private void Execute_GetStringLookup()
        {
            StringBuilder sql = null;
            var db = CPUtilities.CreateDatabase();
            bRet = true;
            sql = new StringBuilder(128);
            sql.Append(" SELECT dbo.F_GetStringLookup( @LangId, @PageContentId, @bITD) as Caption ");
            using (var objCommand = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(objCommand, "@LangId", DbType.String, LangId);
                db.AddInParameter(objCommand, "@PageContentId", DbType.String, PagecontentId);
                db.AddInParameter(objCommand, "@bITD", DbType.Boolean, bITD);

                using (var dr = new CPSafeDataReader(db.ExecuteReader(objCommand)))
                {
                    // A missing row or a NULL caption leaves sRet untouched rather than setting it
                    // to an empty string.
                    if (dr.Read() && !dr.IsDBNull(0))
                        sRet = dr.GetString(0);
                }
            }
        }

        /// <summary>
        /// bRet starts at true, so it stays true when the level is neither "PRJ" nor "TSK" (no
        /// query runs) or when no row matches. For example, RequestLevel "TSK" with a matching row
        /// whose SoftBooked is 0 yields false.
        /// </summary>
        private void Execute_IsSoftBooked()
        {
            StringBuilder sql = null;
            var db = CPUtilities.CreateDatabase();
            bRet = true;
            // "PRJ" reads ProjectTeam and "TSK" reads TaskAssignment. Both queries take the same
            // @Requestid parameter and read column 0.
            if (RequestLevel == "PRJ" || RequestLevel == "TSK")
            {
                sql = new StringBuilder(512);
                if (RequestLevel == "PRJ")
                {
                    sql.Append(" SELECT SoftBooked ");
                    sql.Append(" FROM ProjectTeam  WITH (NOLOCK) ");
                    sql.Append(" WHERE Requestid = @Requestid");
                }
                else if (RequestLevel == "TSK")
                {
                    sql.Append(" SELECT SoftBooked ");
                    sql.Append(" FROM TaskAssignment  WITH (NOLOCK) ");
                    sql.Append(" WHERE Requestid = @Requestid");
                }

                using (var objCommand = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
                {
                    db.AddInParameter(objCommand, "@Requestid", DbType.Guid, ResourceRequestId);

                    using (var dr = new CPSafeDataReader(db.ExecuteReader(objCommand)))
                    {
                        if (dr.Read())
                        {
                            // Only the first matching row is read. Any further rows for the same
                            // request are ignored.
                            bRet = dr.GetBoolean(0);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Finds every resource on the same task as the given task assignment and joins their ids
        /// into sRet.
        /// </summary>
        private void Execute_GetAssignedResources()
        {
            StringBuilder sql = null;
            var db = CPUtilities.CreateDatabase();
            sql = new StringBuilder(512);
            sql.Append(" SELECT ResourceId ");
            sql.Append(" FROM TaskAssignment  WITH (NOLOCK) ");
            // The subquery turns the TaskAssignmentId into its taskid, so the outer query returns
            // resources from all assignments of that task, the given assignment included.
            sql.Append(" WHERE taskid = (SELECT taskid from TaskAssignment WHERE TaskAssignmentId = @TaskAssignmentId) ");
            // Rows marked Deleted and rows whose ResourceId equals the empty GUID are left out of
            // the list.
            sql.Append(" AND ResourceId <> '{00000000-0000-0000-0000-000000000000}' AND Deleted = CAST(0 AS BIT) ");

            using (var objCommand = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(objCommand, "@TaskAssignmentId", DbType.Guid, EntityId);
                using (var dr = new CPSafeDataReader(db.ExecuteReader(objCommand)))
                {
                    var sb = new StringBuilder(512);
                    // Each id is followed by ";", so two resources A and B give "A;B;". When
                    // nothing matches, sRet is the empty string, not null.
                    while (dr.Read())
                    {
                        if (!dr.IsDBNull(0))
                        {
                            sb.Append(dr.GetGuid(0).ToString());
                            sb.Append(";");
                        }
                    }
                    sRet = sb.ToString();
                }
            }
        }

        /// <summary>
        /// Looks up the Workgroup row whose id F_GetRRWorkgroupId computes from the three inputs.
        /// Every path through the reader assigns both WorkgroupId and WorkgroupName.
        /// </summary>
        private void Execute_GetRManagerWorkgroup()
        {
            StringBuilder sql = null;
            var db = CPUtilities.CreateDatabase();
            sql = new StringBuilder(512);
            sql.Append(" SELECT WorkgroupId, Name ");
            sql.Append(" FROM   Workgroup WITH (NOLOCK) ");
            sql.Append(" WHERE  WorkgroupID = dbo.F_GetRRWorkgroupId(@ResourceId, @EntityId, @RequestLevel)  ");

            using (var objCommand = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(objCommand, "@ResourceId", DbType.Guid, ResourceId);
                db.AddInParameter(objCommand, "@EntityId", DbType.Guid, EntityId);
                db.AddInParameter(objCommand, "@RequestLevel", DbType.String, RequestLevel);

                using (var dr = new CPSafeDataReader(db.ExecuteReader(objCommand)))
                {
                    // No row (for example when the function returns NULL, so the equality matches
                    // nothing) gives Guid.Empty and an empty name. A NULL column maps to the same
                    // defaults one field at a time.
                    if (dr.Read())
                    {
                        if (!dr.IsDBNull(0))
                        {
                            WorkgroupId = dr.GetGuid(0);
                        }
                        else
                        {
                            WorkgroupId = Guid.Empty;
                        }

                        if (!dr.IsDBNull(1))
                        {
                            WorkgroupName = dr.GetString(1);
                        }
                        else
                        {
                            WorkgroupName = String.Empty;
                        }
                    }
                    else
                    {
                        WorkgroupId = Guid.Empty;
                        WorkgroupName = String.Empty;
                    }
                }
            }
        }

        /// <summary>
        /// Reads the Description of the ResourceRequestStatus row whose code equals Code.
        /// </summary>
        private void Execute_GetStatusCodeDesciption()
        {
            StringBuilder sql = null;
            var db = CPUtilities.CreateDatabase();
            sql = new StringBuilder(512);
            sql.Append("SELECT Description ");
            sql.Append("FROM   ResourceRequestStatus WITH (NOLOCK) ");
            sql.Append("WHERE  code = @code  ");

            using (var objCommand = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(objCommand, "@code", DbType.String, Code);
                using (var dr = new CPSafeDataReader(db.ExecuteReader(objCommand)))
                {
                    // All three outcomes (a value, a NULL value, or no row) build ExecuteResult
                    // with the code string and description constructor. Only StatusDescription
                    // differs among them.
                    if (dr.Read())
                    {
                        if (!dr.IsDBNull(0))
                        {
                            ExecuteResult = new ExecuteResultObject(Code, dr.GetString(0));
                        }
                        else
                        {
                            ExecuteResult = new ExecuteResultObject(Code, string.Empty);
                        }
                    }
                    else
                    {
                        ExecuteResult = new ExecuteResultObject(Code, string.Empty);
                    }
                }
            }
        }

        /// <summary>
        /// Reads InitiateLevel from ProjectedResourcesRequest for the request. Both a NULL value
        /// and a missing row produce String.Empty.
        /// </summary>
        private void Execute_GetResourceRequestLevel()
        {
            StringBuilder sql = null;
            var db = CPUtilities.CreateDatabase();
            sql = new StringBuilder(512);
            sql.Append(" SELECT rr.InitiateLevel ");
            sql.Append(" FROM ProjectedResourcesRequest rr  WITH (NOLOCK)  ");
            sql.Append(" WHERE rr.RequestId = @RequestId ");

            using (var objCommand = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(objCommand, "@RequestId", DbType.Guid, ResourceRequestId);

                using (var dr = new CPSafeDataReader(db.ExecuteReader(objCommand)))
                {
                    if (dr.Read())
                    {
                        if (!dr.IsDBNull(0))
                        {
                            sRet = dr.GetString(0);
                        }
                        else
                        {
                            sRet = String.Empty;
                        }
                    }
                    else
                    {
                        sRet = String.Empty;
                    }
                }
            }
        }

        /// <summary>
        /// Calls F_ResourceRequestisAssigned as a scalar select and reads its single column as a
        /// boolean.
        /// </summary>
        private void Execute_IsResourceRequestAssigned()
        {
            StringBuilder sql = null;
            var db = CPUtilities.CreateDatabase();
            sql = new StringBuilder(512);
            sql.Append(" SELECT [dbo].[F_ResourceRequestisAssigned]( @RequestId ) ");

            using (var objCommand = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(objCommand, "@RequestId", DbType.Guid, ResourceRequestId);

                using (var dr = new CPSafeDataReader(db.ExecuteReader(objCommand)))
                {
                    // The reset to false happens before reading, so a NULL result or an empty
                    // reader reports "not assigned".
                    bRet = false;
                    if (dr.Read())
                    {
                        if (!dr.IsDBNull(0))
                        {
                            bRet = dr.GetBoolean(0);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Returns whether the proposed change is allowed, as judged by F_CheckRequestChanges.
        /// </summary>
        private void Execute_CheckAllowRequestChanges()
        {
            StringBuilder sql = null;
            var db = CPUtilities.CreateDatabase();
            sql = new StringBuilder(512);
            // The argument order (@RequestId, @Type, @StartDate, @EndDate, @iCancel) must match
            // the SQL function's parameter order, since the arguments are positional.
            sql.Append(" select [dbo].[F_CheckRequestChanges]  ");
            sql.Append(" (@RequestId, @Type, @StartDate, @EndDate, @iCancel )  ");

            using (var objCommand = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(objCommand, "@RequestId", DbType.Guid, ResourceRequestId);
                db.AddInParameter(objCommand, "@Type", DbType.String, Type);
                db.AddInParameter(objCommand, "@StartDate", DbType.DateTime, StartDate);
                db.AddInParameter(objCommand, "@EndDate", DbType.DateTime, EndDate);
                db.AddInParameter(objCommand, "@iCancel", DbType.Int32, iCancel);

                using (var dr = new CPSafeDataReader(db.ExecuteReader(objCommand)))
                {
                    // As in Execute_IsResourceRequestAssigned, a NULL result or no row leaves bRet
                    // false.
                    bRet = false;
                    if (dr.Read())
                    {
                        if (!dr.IsDBNull(0))
                        {
                            bRet = dr.GetBoolean(0);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Reads one detail row for the request and maps its nine columns into ExecuteResult.
        /// </summary>
        private void Execute_GetResourceRequestDetails()
        {
            var db = CPUtilities.CreateDatabase();
            // ISNULL maps missing joins to @NULLID or '' for columns 0 to 7, so those columns are
            // never NULL. The INNER JOIN means a request without a Taskassignment row returns no
            // row at all, and a request with several assignments returns several rows.
            var sql = @"DECLARE @NULLID UNIQUEIDENTIFIER= '00000000-0000-0000-0000-000000000000';
SELECT ISNULL(b.BillingRoleId, @NULLID) BillingRoleId, 
       ISNULL(b.Description, '') BillingRoleName, 
       ISNULL(f.Functionid, @NULLID) Functionid, 
       ISNULL(f.Name, '') FunctionName, 
       ISNULL(r.ResourceId, @NULLID) RequestedResourceId, 
       ISNULL(r.Name, '') RequestedResourceName, 
       ISNULL(ar.ResourceId, @NULLID) ResourceId, 
       ISNULL(ar.Name, '') ResourceName, 
       pr.Requestnumber
FROM ProjectedResourcesRequest pr WITH(NOLOCK)
     INNER JOIN Taskassignment ta WITH(NOLOCK) ON pr.RequestId = ta.RequestId
     LEFT OUTER JOIN BillingRole b WITH(NOLOCK) ON ta.Billingrole = b.BillingroleId
     LEFT OUTER JOIN FunctionDescription f WITH(NOLOCK) ON ta.FunctionId = f.FunctionId
     LEFT OUTER JOIN Resources r WITH(NOLOCK) ON pr.RequestedresourceId = r.ResourceId
     LEFT OUTER JOIN Resources ar WITH(NOLOCK) ON ta.ResourceId = ar.ResourceId
WHERE pr.RequestId = @RequestId;

";
            using (var objCommand = CPUtilities.GetSqlStringCommand(db, sql))
            {
                db.AddInParameter(objCommand, "@RequestId", DbType.Guid, ResourceRequestId);
                using (var dr = new CPSafeDataReader(db.ExecuteReader(objCommand)))
                {
                    if (dr.Read())
                    {

                        // The constructor takes its arguments positionally, so the column order
                        // must match exactly: billing role, function, requested resource, assigned
                        // resource, request number. Only the first row is used.
                        ExecuteResult = new ExecuteResultObject(
                            dr.GetGuid(0),
                            dr.GetString(1),
                            dr.GetGuid(2),
                            dr.GetString(3),
                            dr.GetGuid(4),
                            dr.GetString(5),
                            dr.GetGuid(6),
                            dr.GetString(7),
                            dr.GetString(8)
                            );
                    }
                    else
                    {
                        // When no row comes back, every id is Guid.Empty and every name is empty,
                        // so callers always get a non-null ExecuteResult.
                        ExecuteResult = new ExecuteResultObject(Guid.Empty, string.Empty,
                            Guid.Empty, string.Empty, Guid.Empty, string.Empty, Guid.Empty
                            , string.Empty, string.Empty);
                    }
                }
            }
        }

        /// <summary>
        /// Calls the CPPrepareData stored procedure with the request, type, resource and XML. It
        /// reads through every row the procedure returns before the reader is disposed.
        /// </summary>
        private void Execute_AllocateResourceEffort()
        {
            StringBuilder sRetAll = new StringBuilder(256);
            DbCommand dbcmd = null;
            var db = CPUtilities.CreateDatabase();
            // Unlike the inline-SQL methods, the command is built as a stored-procedure call, so
            // the four AddInParameter names must match the procedure's parameter names.
            dbcmd = CPUtilities.GetStoredProcCommand(db, "CPPrepareData");
            db.AddInParameter(dbcmd, "@RequestId", DbType.Guid, ResourceRequestId);
            db.AddInParameter(dbcmd, "@Type", DbType.String, Type);
            db.AddInParameter(dbcmd, "@ResourceId", DbType.Guid, ResourceId);
            db.AddInParameter(dbcmd, "@STRXML", DbType.String, sXML);
            using (var dr = new CPSafeDataReader(db.ExecuteReader(dbcmd)))
            {
                if (dr != null)
                {
                    while (dr.Read())
                    {
                        if (!dr.IsDBNull(0))
                        {
                            sRetAll.Append(dr.GetString(0));
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Executes CleanDailyAllocationData with no result read back, so none of the command's
        /// result properties change.
        /// </summary>
        private void Execute_UnlockLevellingLocks()
        {
            DbCommand dbcmd = null;
            var db = CPUtilities.CreateDatabase();
            dbcmd = CPUtilities.GetStoredProcCommand(db, "CleanDailyAllocationData");
            db.AddInParameter(dbcmd, "@RequestId", DbType.Guid, ResourceRequestId);
            db.AddInParameter(dbcmd, "@Type", DbType.String, Type);
            db.ExecuteNonQuery(dbcmd);
        }

        /// <summary>
        /// Opens its own connection and runs RR_CheckUserFullEditAccess, reading the answer from an
        /// output parameter rather than a result set.
        /// </summary>
        private void Execute_HasFullEditAccess()
        {
            var db = CPUtilities.CreateDatabase();

            // The cast requires CreateConnection to return a SqlConnection. Any other connection
            // type raises InvalidCastException at this point.
            using (SqlConnection objConn = (SqlConnection)db.CreateConnection())
            {
                objConn.Open();

                using (DbCommand objCommand = CPUtilities.GetStoredProcCommand(db, "RR_CheckUserFullEditAccess"))
                {
                    // The connection must be opened and attached before ExecuteNonQuery, because
                    // the command is run directly instead of through the db helper.
                    objCommand.Connection = objConn;

                    db.AddInParameter(objCommand, "@RequestId", DbType.Guid, ResourceRequestId);
                    db.AddInParameter(objCommand, "@ResourceId", DbType.Guid, ResourceId);
                    // The output parameter is declared as a 1-byte Boolean. Its value can be read
                    // only after ExecuteNonQuery has run.
                    db.AddOutParameter(objCommand, "@HasFullAccess", DbType.Boolean, 1);
                    objCommand.ExecuteNonQuery();

                    bRet = Convert.ToBoolean(db.GetParameterValue(objCommand, "@HasFullAccess"));
                }

                objConn.Close();
            }
        }

        private void Execute_HasInitiatorAccess()
        {
            var db = CPUtilities.CreateDatabase();

            using (SqlConnection objConn = (SqlConnection)db.CreateConnection())
            {
                objConn.Open();

                using (DbCommand objCommand = CPUtilities.GetStoredProcCommand(db, "RR_CheckUserInitiatorAccess"))
                {
                    objCommand.Connection = objConn;
                    db.AddInParameter(objCommand, "@RequestId", DbType.Guid, ResourceRequestId);
                    db.AddInParameter(objCommand, "@ResourceId", DbType.Guid, ResourceId);
                    db.AddOutParameter(objCommand, "@HasAccess", DbType.Boolean, 1);
                    objCommand.ExecuteNonQuery();

                    bRet = Convert.ToBoolean(db.GetParameterValue(objCommand, "@HasAccess"));
                }

                objConn.Close();
            }
        }

        private void Execute_GetResourceRequestBillingOffice()
        {
            // The first statement fills two variables from the billing role and its office. When
            // no role matches, or the role has no office, both variables stay NULL. The second
            // statement returns one row per Tasks match, with the office id possibly NULL and the
            // name forced to '' by ISNULL.
            var sql = $@"
DECLARE @BillingOfficeId UNIQUEIDENTIFIER, @BillingOfficeName NVARCHAR(510);

SELECT @BillingOfficeId = bo.BillingOfficeId, 
    @BillingOfficeName = bo.[Description]
FROM BillingRole br WITH (NOLOCK)
LEFT OUTER JOIN BillingOffice bo  WITH (NOLOCK)
    ON br.BillingOfficeId = bo.BillingOfficeId
WHERE br.BillingRoleId = @BillingRoleId;

SELECT @BillingOfficeId BillingOfficeId, 
       ISNULL(@BillingOfficeName, '') BillingOfficeName,
       TaskId TaskId,
       [Name] TaskName
FROM Tasks WITH (NOLOCK)
WHERE TaskId = @TaskId;
";
            var db = CPUtilities.CreateDatabase();

            using (var objCommand = CPUtilities.GetSqlStringCommand(db, sql))
            {
                db.AddInParameter(objCommand, "@BillingRoleId", DbType.Guid, BillingRoleId);
                db.AddInParameter(objCommand, "@TaskId", DbType.Guid, TaskId);

                using (var dr = new CPSafeDataReader(db.ExecuteReader(objCommand)))
                {
                    // Only the first row is mapped. With no matching task, ExecuteResult keeps
                    // whatever value it held before.
                    if (dr.Read())
                    {
                        ExecuteResult = new ExecuteResultObject(
                            dr.GetGuid(0),
                            dr.GetString(1),
                            dr.GetGuid(2),
                            dr.GetString(3));
                    }
                }
            }
        }

        /// <summary>
        /// Read-only result holder shared by the commands that return structured data. Each
        /// constructor fills its own subset of properties, and the rest keep their defaults.
        /// </summary>
        [Serializable()]
        public class ExecuteResultObject : CPReadOnlyBase<ExecuteResultObject>
        {
            /// <summary>
            /// Nullable because the billing office id read in
            /// Execute_GetResourceRequestBillingOffice can be NULL when the role or office is
            /// missing.
            /// </summary>
            public static readonly PropertyInfo<IdentityField<Nullable<Guid>>> BillingOfficeProperty = RegisterProperty<IdentityField<Nullable<Guid>>>(c => c.BillingOffice);
            public IdentityField<Nullable<Guid>> BillingOffice
            {
                get { return ReadProperty(BillingOfficeProperty); }
                set { LoadProperty(BillingOfficeProperty, value); }
            }

            public static readonly PropertyInfo<IdentityField<Guid>> BillingRoleProperty = RegisterProperty<IdentityField<Guid>>(c => c.BillingRole);
            public IdentityField<Guid> BillingRole
            {
                // Getters that use GetProperty go through CSLA's read authorization check, while
                // BillingOffice and Task use ReadProperty, which skips it.
                get { return GetProperty(BillingRoleProperty); }
                set { LoadProperty(BillingRoleProperty, value); }
            }

            public static readonly PropertyInfo<string> CodeProperty = RegisterProperty<string>(c => c.Code);
            public string Code
            {
                get { return GetProperty(CodeProperty); }
                private set { LoadProperty(CodeProperty, value); }
            }

            public static readonly PropertyInfo<IdentityField<Guid>> FunctionProperty = RegisterProperty<IdentityField<Guid>>(c => c.Function);
            public IdentityField<Guid> Function
            {
                get { return GetProperty(FunctionProperty); }
                set { LoadProperty(FunctionProperty, value); }
            }

            public static readonly PropertyInfo<IdentityField<Guid>> ResourceProperty = RegisterProperty<IdentityField<Guid>>(c => c.Resource);
            public IdentityField<Guid> Resource
            {
                get { return GetProperty(ResourceProperty); }
                set { LoadProperty(ResourceProperty, value); }
            }

            public static readonly PropertyInfo<string> RequestNumberProperty = RegisterProperty<string>(c => c.RequestNumber);
            public string RequestNumber
            {
                get { return GetProperty(RequestNumberProperty); }
                private set { LoadProperty(RequestNumberProperty, value); }
            }

            public static readonly PropertyInfo<IdentityField<Guid>> RequestedResourceProperty = RegisterProperty<IdentityField<Guid>>(c => c.RequestedResource);
            public IdentityField<Guid> RequestedResource
            {
                get { return GetProperty(RequestedResourceProperty); }
                set { LoadProperty(RequestedResourceProperty, value); }
            }

            public static readonly PropertyInfo<string> StatusDescriptionProperty = RegisterProperty<string>(c => c.StatusDescription);
            public string StatusDescription
            {
                get { return GetProperty(StatusDescriptionProperty); }
                private set { LoadProperty(StatusDescriptionProperty, value); }
            }

            public static readonly PropertyInfo<string> LevelProperty = RegisterProperty<string>(c => c.Level);
            public string Level
            {
                get { return GetProperty(LevelProperty); }
                set { LoadProperty(LevelProperty, value); }
            }

            public static readonly PropertyInfo<IdentityField<Guid>> TaskProperty = RegisterProperty<IdentityField<Guid>>(c => c.Task);
            public IdentityField<Guid> Task
            {
                get { return ReadProperty(TaskProperty); }
                set { LoadProperty(TaskProperty, value); }
            }

            public ExecuteResultObject()
            {
            }

            /// <summary>
            /// Used by GetStatusCodeDesciption. Only Code and StatusDescription are set.
            /// </summary>
            public ExecuteResultObject(string code, string statusDescription)
            {
                Code = code;
                StatusDescription = statusDescription;
            }

            /// <summary>
            /// Used by GetResourceRequestDetails. The parameter order pairs each id with its name
            /// and follows the query's column order, with the requested resource before the
            /// assigned resource.
            /// </summary>
            public ExecuteResultObject(Guid billingRoleId, string billingRoleName,
                Guid functionId, string functionName,
                Guid requestedResourceId, string requestedResourceName,
                Guid resourceId, string resourceName, string requestNumber)
            {
                BillingRole = new IdentityField<Guid>(billingRoleId, billingRoleName);
                Function = new IdentityField<Guid>(functionId, functionName);
                Resource = new IdentityField<Guid>(resourceId, resourceName);
                RequestedResource = new IdentityField<Guid>(requestedResourceId, requestedResourceName);
                RequestNumber = requestNumber;
            }

            /// <summary>
            /// Used by GetResourceRequestBillingOffice. Only BillingOffice and Task are set.
            /// </summary>
            public ExecuteResultObject(Guid? billingOfficeId, string billingOfficeName,
                Guid taskId, string taskName)
            {
                BillingOffice = new IdentityField<Guid?>(billingOfficeId, billingOfficeName);
                Task = new IdentityField<Guid>(taskId, taskName);
            }
        }

        /// <summary>
        /// Members take implicit integer values from 0 in declared order, so inserting a member
        /// shifts the numbers of all members after it.
        /// </summary>
        public enum ResourceRequestCommandType
        {
            Execute,
            GetStatusCodeDesciption,
            GetResourceRequestLevel,
            IsResourceRequestAssigned,
            CheckAllowRequestChanges,
            AllocateResourceEffort,
            UnlockLevellingLocks,
            UpdateProjectTeamRequest,
            GetRManagerWorkgroup,
            GetAssignedResources,
            IsSoftBooked,
            GetStringLookup,
            HasFullEditAccess,
            HasInitiatorAccess,
            GetResourceRequestBillingOffice,
            GetResourceRequestDetails
        }
    }

}
