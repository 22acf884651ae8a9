/*
 * Declares the CSLA managed property descriptors that TimesheetCommand uses for its inputs and
 * results. It also holds a private query for the hours already entered against an entity, a
 * TimeRestriction value type and two enums. Each descriptor is registered once for the type
 * through RegisterProperty, and its lambda names the instance property it stands for.
 * GetEnteredTime first clears Found, then runs a table-valued function. When a row comes back it
 * sets Found and loads OutputDecimal, so a caller reads those two properties after the call.
 */
using Csla;
using System;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.Enumerations;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.SqlClient;
using MoreLinq;
using System.Data;
using System.Data.Common;
using System.Collections.Generic;
using FluentValidation;
using Albezo.BusinessServices.Resource;
using Albezo.BusinessServices.Project;
using Albezo.BusinessServices.Task;

namespace Albezo.BusinessServices.Timesheet
{
    public partial class TimesheetCommand : CPCommandBase<TimesheetCommand>
    {
        /// <summary>
        /// OutputField, OutputBoolean, OutputGuid, OutputNumeric, OutputDecimal and OutputDate are
        /// general result slots, one per value type. Which one carries the answer depends on the
        /// operation that ran; GetEnteredTime, for example, writes its total into OutputDecimal.
        /// </summary>
        public static readonly PropertyInfo<string> OutputFieldProperty = RegisterProperty<string>(c => c.OutputField);

        public static readonly PropertyInfo<bool> OutputBooleanProperty = RegisterProperty<bool>(c => c.OutputBoolean);

        public static readonly PropertyInfo<Guid> OutputGuidProperty = RegisterProperty<Guid>(c => c.OutputGuid);

        /// <summary>
        /// Found tells the caller whether the last lookup returned a row. GetEnteredTime sets it
        /// false before querying and true only when a row is read.
        /// </summary>
        public static readonly PropertyInfo<bool> FoundProperty = RegisterProperty<bool>(c => c.Found);

        public static readonly PropertyInfo<int> OutputNumericProperty = RegisterProperty<int>(c => c.OutputNumeric);

        public static readonly PropertyInfo<decimal> OutputDecimalProperty = RegisterProperty<decimal>(c => c.OutputDecimal);

        /// <summary>
        /// SmartDate is the CSLA date type, which can also represent an empty date.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> OutputDateProperty = RegisterProperty<SmartDate>(c => c.OutputDate);

        /// <summary>
        /// The string and list descriptors here, CutOffDatesArray, CutOffBillingOffices and
        /// CodeDetailsArray, carry their values as one string or a list of Guids. This file does
        /// not parse them.
        /// </summary>
        public static readonly PropertyInfo<string> CutOffDatesArrayProperty = RegisterProperty<string>(c => c.CutOffDatesArray);

        public static readonly PropertyInfo<List<Guid>> CutOffBillingOfficesProperty = RegisterProperty<List<Guid>>(c => c.CutOffBillingOffices);

        public static readonly PropertyInfo<string> CodeDetailsArrayProperty = RegisterProperty<string>(c => c.CodeDetailsArray);

        /// <summary>
        /// The ID properties use IdentityField&lt;Guid?&gt;, so each can hold a nullable Guid
        /// inside that wrapper instead of a bare Guid.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> WorkLocationGroupIDProperty = RegisterProperty<IdentityField<Guid?>>(c => c.WorkLocationGroupID);

        public static readonly PropertyInfo<IdentityField<Guid?>> WorkLocationIDProperty = RegisterProperty<IdentityField<Guid?>>(c => c.WorkLocationID);

        public static readonly PropertyInfo<IdentityField<Guid?>> WorkCodeCategoryIDProperty = RegisterProperty<IdentityField<Guid?>>(c => c.WorkCodeCategoryID);

        public static readonly PropertyInfo<IdentityField<Guid?>> WorkCodeIDProperty = RegisterProperty<IdentityField<Guid?>>(c => c.WorkCodeID);

        /// <summary>
        /// The descriptor field is named AllowLocOverrideProperty, but its lambda points at
        /// AllowTimeLocOverride. The registered property name therefore follows
        /// AllowTimeLocOverride, and code that looks the property up by name must use that
        /// spelling.
        /// </summary>
        public static readonly PropertyInfo<bool> AllowLocOverrideProperty = RegisterProperty<bool>(c => c.AllowTimeLocOverride);

        public static readonly PropertyInfo<bool> AllowTimeWorkOverrideProperty = RegisterProperty<bool>(c => c.AllowTimeWorkOverride);

        public static readonly PropertyInfo<bool> AllowTaskAssignmentOverrideProperty = RegisterProperty<bool>(c => c.AllowTaskAssignmentOverride);

        public static readonly PropertyInfo<IdentityField<Guid?>> ProjectIDProperty = RegisterProperty<IdentityField<Guid?>>(c => c.ProjectID);

        public static readonly PropertyInfo<IdentityField<Guid?>> TaskIDProperty = RegisterProperty<IdentityField<Guid?>>(c => c.TaskID);

        public static readonly PropertyInfo<bool> AllowTaskAssignmentCodeOverrideProperty = RegisterProperty<bool>(c => c.AllowTaskAssignmentCodeOverride);

        public static readonly PropertyInfo<bool> FedAuditProperty = RegisterProperty<bool>(c => c.FedAudit);

        public static readonly PropertyInfo<IdentityField<Guid?>> CustomerIdProperty = RegisterProperty<IdentityField<Guid?>>(c => c.CustomerId);

        public static readonly PropertyInfo<string> EngagementNameProperty = RegisterProperty<string>(c => c.EngagementName);

        public static readonly PropertyInfo<bool> ViewProjectProperty = RegisterProperty<bool>(c => c.ViewProject);

        public static readonly PropertyInfo<bool> TaskBillableProperty = RegisterProperty<bool>(c => c.TaskBillable);

        /// <summary>
        /// Billingofficeid is a plain Guid? rather than an IdentityField, unlike the other IDs in
        /// this class.
        /// </summary>
        public static readonly PropertyInfo<Guid?> BillingofficeidProperty = RegisterProperty<Guid?>(c => c.Billingofficeid);

        /// <summary>
        /// The remaining, planned and actual figures use decimal?, so a missing value stays null
        /// rather than reading as zero.
        /// </summary>
        public static readonly PropertyInfo<decimal?> RemainingHoursProperty = RegisterProperty<decimal?>(c => c.RemainingHours);

        public static readonly PropertyInfo<decimal?> RemainingDaysProperty = RegisterProperty<decimal?>(c => c.RemainingDays);

        public static readonly PropertyInfo<decimal?> PercentCompletedProperty = RegisterProperty<decimal?>(c => c.PercentCompleted);

        public static readonly PropertyInfo<SmartDate> ForecastStartProperty = RegisterProperty<SmartDate>(c => c.ForecastStart);

        public static readonly PropertyInfo<SmartDate> ForecastFinishProperty = RegisterProperty<SmartDate>(c => c.ForecastFinish);

        public static readonly PropertyInfo<SmartDate> PlannedStartProperty = RegisterProperty<SmartDate>(c => c.PlannedStart);

        public static readonly PropertyInfo<SmartDate> PlannedFinishProperty = RegisterProperty<SmartDate>(c => c.PlannedFinish);

        public static readonly PropertyInfo<decimal?> PlannedHoursProperty = RegisterProperty<decimal?>(c => c.PlannedHours);

        public static readonly PropertyInfo<decimal?> PlannedDaysProperty = RegisterProperty<decimal?>(c => c.PlannedDays);

        public static readonly PropertyInfo<SmartDate> ActualStartProperty = RegisterProperty<SmartDate>(c => c.ActualStart);

        public static readonly PropertyInfo<SmartDate> ActualFinishProperty = RegisterProperty<SmartDate>(c => c.ActualFinish);

        public static readonly PropertyInfo<decimal?> ActualHoursProperty = RegisterProperty<decimal?>(c => c.ActualHours);

        public static readonly PropertyInfo<decimal?> ActualDaysProperty = RegisterProperty<decimal?>(c => c.ActualDays);

        public static readonly PropertyInfo<bool> TaskDefaultProperty = RegisterProperty<bool>(c => c.TaskDefault);

        /// <summary>
        /// RequestID, RequestType and ReqAvail describe a request target, which parallels the
        /// Request member of TaskType below.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> RequestIDProperty = RegisterProperty<IdentityField<Guid?>>(c => c.RequestID);

        public static readonly PropertyInfo<string> RequestTypeProperty = RegisterProperty<string>(c => c.RequestType);

        public static readonly PropertyInfo<int?> ReqAvailProperty = RegisterProperty<int?>(c => c.ReqAvail);

        public static readonly PropertyInfo<string> ProductNameProperty = RegisterProperty<string>(c => c.ProductName);

        public static readonly PropertyInfo<SmartDate> TaskStartDateProperty = RegisterProperty<SmartDate>(c => c.TaskStartDate);

        public static readonly PropertyInfo<string> ProjectTypeProperty = RegisterProperty<string>(c => c.ProjectType);

        public static readonly PropertyInfo<string> ProjectStatusProperty = RegisterProperty<string>(c => c.ProjectStatus);

        public static readonly PropertyInfo<bool> TaskstatusnotrequiredProperty = RegisterProperty<bool>(c => c.Taskstatusnotrequired);

        public static readonly PropertyInfo<bool> ProjectDeletedProperty = RegisterProperty<bool>(c => c.ProjectDeleted);

        public static readonly PropertyInfo<bool> TaskDeletedProperty = RegisterProperty<bool>(c => c.TaskDeleted);

        public static readonly PropertyInfo<string> TaskStatusProperty = RegisterProperty<string>(c => c.TaskStatus);

        public static readonly PropertyInfo<SmartDate> StatusDateProperty = RegisterProperty<SmartDate>(c => c.StatusDate);

        public static readonly PropertyInfo<bool> IsTimeEnteredProperty = RegisterProperty<bool>(c => c.IsTimeEntered);

        public static readonly PropertyInfo<bool> OpenTaskSelfAssignedProperty = RegisterProperty<bool>(c => c.OpenTaskSelfAssigned);

        public static readonly PropertyInfo<bool> TaskAssignmentLockProperty = RegisterProperty<bool>(c => c.TaskAssignmentLock);

        public static readonly PropertyInfo<SmartDate> FirstStatusProperty = RegisterProperty<SmartDate>(c => c.FirstStatus);

        /// <summary>
        /// The two list-valued descriptors hold reference types. Callers share whatever list
        /// instance is stored in them unless they copy it.
        /// </summary>
        public static readonly PropertyInfo<List<string>> TimesheetSubmitRestrictionErrorsProperty = RegisterProperty<List<string>>(c => c.TimesheetSubmitRestrictionErrors);

        /// <summary>
        /// Each tuple pairs a DateTime with a Guid and a string, in that order; the name ties them
        /// to non-project tasks.
        /// </summary>
        public static readonly PropertyInfo<List<Tuple<DateTime, Guid, string>>> NonProjectTaskByNWDProperty = RegisterProperty<List<Tuple<DateTime, Guid, string>>>(c => c.NonProjectTaskByNWD);

        /// <summary>
        /// TimeRestrictionInfo stores a struct, so reading the property returns a copy. Changing a
        /// field on that copy does not change the stored value until it is loaded back.
        /// </summary>
        public static readonly PropertyInfo<TimeRestriction> TimeRestrictionInfoProperty = RegisterProperty<TimeRestriction>(c => c.TimeRestrictionInfo);

        public static readonly PropertyInfo<bool> TaskAssignmentCreatedProperty = RegisterProperty<bool>(c => c.TaskAssignmentCreated);

        /// <summary>
        /// This overload is to be used when looking at Entered Time associated with the User himself/herself
        /// </summary>
        /// <param name="db"></param>
        /// <param name="entityType"></param>
        /// <param name="entityId"></param>
        private void GetEnteredTime(SqlDatabase db, string entityType, Guid entityId)
        {
            // Passes Guid.Empty as the resource, which the four-argument overload turns into a SQL
            // NULL for @ResourceId.
            GetEnteredTime(db, entityType, entityId, Guid.Empty);
        }

        /// <summary>
        /// Reads the total hours entered against one entity, optionally limited to a single
        /// resource, and reports through Found and OutputDecimal instead of returning a value.
        /// </summary>
        private void GetEnteredTime(SqlDatabase db, string entityType, Guid entityId, Guid resourceId)
        {
            // Found is cleared first so that a result from an earlier call cannot survive a lookup
            // that finds no row.
            Found = false;
            // Maps Guid.Empty to DBNull.Value. A call with Guid.Empty sends NULL for @ResourceId,
            // while any other Guid, such as one belonging to a specific resource, is sent as that
            // value.
            object resId = (resourceId == Guid.Empty) ? (object)DBNull.Value : resourceId;
            // The entity type, entity id and resource are passed as parameters rather than
            // concatenated into the SQL text.
            using (DbCommand command = CPUtilities.GetSqlStringCommand(db,
                "SELECT TotalHours FROM dbo.FT_GetEnteredTimeByEntity(@EntityType, @EntityId, @ResourceId) as t"))
            {
                db.AddInParameter(command, "@EntityType", DbType.String, entityType);
                db.AddInParameter(command, "@EntityId", DbType.Guid, entityId);
                db.AddInParameter(command, "@ResourceId", DbType.Guid, resId);
                // Both the command and the reader sit in using blocks, so they are disposed even
                // if reading throws.
                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(command)))
                {
                    // Only the first row is consumed; any further rows the function returns are
                    // ignored.
                    if (reader.Read())
                    {
                        Found = true;
                        // LoadProperty sets the managed value without running CSLA business rules
                        // or authorization checks. When no row exists OutputDecimal is not touched
                        // and keeps its previous value, so callers must check Found first.
                        LoadProperty(OutputDecimalProperty, reader.GetDecimal("TotalHours"));
                    }
                }
            }
        }

        /// <summary>
        /// TimeRestriction groups planned limits at three levels, TA, Task and Project, each with
        /// two enable flags, a planned start and finish, and planned hours. Being a struct, it is
        /// copied on assignment.
        /// </summary>
        public struct TimeRestriction
        {
            public IdentityField<Guid?> ProjectId;
            public bool TARestrictionPDEnabled;
            public bool TARestrictionPHEnabled;
            public bool TaskRestrictionPDEnabled;
            public bool TaskRestrictionPHEnabled;
            public bool ProjectRestrictionPDEnabled;
            public bool ProjectRestrictionPHEnabled;
            public SmartDate TAPlannedStart;
            public SmartDate TAPlannedFinish;
            public SmartDate TaskPlannedStart;
            public SmartDate TaskPlannedFinish;
            public SmartDate ProjectPlannedStart;
            public SmartDate ProjectPlannedFinish;
            public decimal TAPlannedHours;
            public decimal TaskPlannedHours;
            public decimal ProjectPlannedHours;
        }

        /// <summary>
        /// TaskType and TimeType list corresponding members in the same order. Request and
        /// RequestTime are both 0, StandardTask and StandardTime are both 1, and Task and TaskTime
        /// are both 2.
        /// </summary>
        public enum TaskType
        {
            Request,
            StandardTask,
            Task
        }
        public enum TimeType
        {
            RequestTime,
            StandardTime,
            TaskTime
        }
    }
}
