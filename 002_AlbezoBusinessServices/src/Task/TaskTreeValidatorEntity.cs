/*
 * Checks a task tree held by a parent TaskTreeEntity, using two CSLA business rules carried by a
 * child object with no stored data of its own. ValidateAssignmentPlannedHours sums each dirty
 * task's assignment allocation in the tree's PND unit, compares it with a per-person cap, and
 * attaches a localized error to the task when the sum is above the cap. ValidateTaskTree takes one
 * of two database paths. For the WorkProjectsMaintain interface it runs the PPW validation
 * procedure. For other interfaces it serializes deleted and dirty tasks, assignments and
 * dependencies to XML and passes them to dbo.CPPrepareData. Both paths read result rows in runs of
 * task, entity type and resource, and hand each run's rules to the matching task or assignment.
 * Both rules return at once when the entity has no parent, the tree bypasses validation, or the
 * tree has no tasks.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Globalization;
using System.Linq;
using System.Xml;
using System.Xml.Linq;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Csla;
using Csla.Rules;
using Dapper;
using Microsoft.Practices.EnterpriseLibrary.Data;

namespace Albezo.BusinessServices.Task
{
    /// <summary>
    /// Child business object whose one property is the IsValidated flag; its work is done by the
    /// rules it registers, which read the parent tree rather than this object's own state.
    /// </summary>
    [Serializable]
    public class TaskTreeValidatorEntity : CPBusinessBase<TaskTreeValidatorEntity>
	{

        public TaskTreeValidatorEntity() 
        {
            // Marks the object as a CSLA child, so it is saved through its parent and the Child_
            // methods below, not on its own.
            MarkAsChild();
        }

        /// <summary>
        /// Registered so CSLA's field manager stores the value; SetProperty then raises change
        /// notification and marks the object dirty.
        /// </summary>
        public static readonly PropertyInfo<bool> IsValidatedProperty = RegisterProperty<bool>(t => t.IsValidated);

        public bool IsValidated
        {
            get
            {
                return ReadProperty<bool>(IsValidatedProperty);
            }
            set
            {
                SetProperty(IsValidatedProperty, value);
            }
        }

        /// <summary>
        /// Fetch loads nothing from storage; it only starts the flag at false.
        /// </summary>
        internal void DataPortal_Fetch()
        {
            IsValidated = false;
        }

        /// <summary>
        /// Calls the base first so inherited rules stay registered, then adds this entity's own
        /// rules.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();

            AddRules();
        }

		/// <summary>
		/// The persistence hooks are empty because the entity has no stored state; saving the
		/// parent passes its XElement here and nothing is written.
		/// </summary>
		protected void Child_DeleteSelf(XElement parentNode)
        {
		}

		protected void Child_Insert(XElement parentNode)
        {
		}
		protected void Child_Update(XElement parentNode)
        {
		}

        private void AddRules()
        {
            // The rules are registered in this order: the planned-hours check first, then the tree
            // check.
            BusinessRules.AddRule(new ValidateAssignmentPlannedHours());
            BusinessRules.AddRule(new ValidateTaskTree());
        }

        /// <summary>
        /// Compares each changed task's total planned allocation with a cap computed from the
        /// tree's PND unit, and sets a single error on the task when the total is above the cap.
        /// </summary>
        private class ValidateAssignmentPlannedHours : CPBusinessRule
        {
            public ValidateAssignmentPlannedHours()
                : base(null, string.Empty, string.Empty, -9)
            {
            }

            protected override void Execute(IRuleContext context)
            {
                var v = (TaskTreeValidatorEntity)context.Target;

                // With no parent there is no tree to check, for example before the entity is
                // attached.
                if (v.Parent == null)
                    return;

                // The parent must be a TaskTreeEntity; any other parent type makes this cast throw
                // InvalidCastException.
                var taskTree = (TaskTreeEntity)v.Parent;

                if (taskTree.BypassValidation || taskTree.Tasks == null)
                    return;

                // Base value for the per-person cap. Weekly and Daily divide it, and Hourly
                // compares against it unchanged.
                var totalHours = 9999999.999m;
                var totalHorsPerPerson = 0m;
                var taskTotalPlannedAllocationAmount = 0m;
                var taskErrorCode = string.Empty;
                var brokenRuleList = new System.Collections.Generic.List<ValidationRule>();

                // Picks the page-content key for the error message from the PND unit. The same key
                // is used for every task in this run.
                switch (taskTree.PNDUnit)
                {
                    case PNDUnit.Weekly: taskErrorCode = "61783";
                        break;
                    case PNDUnit.Daily: taskErrorCode = "61784";
                        break;
                    case PNDUnit.Hourly: taskErrorCode = "96951";
                        break;
                }

                // Fetches the message template once, before the loop; the later call formats the
                // computed cap into it.
                var pcNVL = PageContentNameValueList.GetStrings(new string[] { taskErrorCode });
                string messageTemplate = pcNVL.GetPageContentValue(taskErrorCode);

                // Only dirty tasks whose assignments are loaded and non-empty are checked, so
                // untouched tasks keep whatever broken rules they already had.
                foreach (var task in taskTree.Tasks.Where(t => t.IsDirty && t.IsAssignmentsLoaded && t.AssignmentEntityItems.Any()))
                {
                    // The cap and the rule list are reset for each task, so a divisor from one
                    // task never carries into the next.
                    totalHorsPerPerson = totalHours;
                    brokenRuleList.Clear();

                    switch (taskTree.PNDUnit)
                    {
                        // Weekly divides the cap by the task's ConversionToDay and compares it
                        // with summed PlannedDays. With ConversionToDay 8 the cap is totalHours /
                        // 8. A zero or negative conversion leaves the cap at totalHours.
                        case PNDUnit.Weekly:
                            if (task.ConversionToDay > 0)
                                totalHorsPerPerson = totalHours / task.ConversionToDay;

                            taskTotalPlannedAllocationAmount = task.AssignmentEntityItems.Sum(a => a.PlannedDays);
                            break;
                        // Daily sums PlannedFTEs and finds the earliest start and latest finish
                        // per TaskId group. After the loop, the values from the last group
                        // enumerated are the ones kept.
                        case PNDUnit.Daily:
                            SmartDate assignmentMinStart = null;
                            SmartDate assignmentMaxFinish = null;

                            foreach (var grp in task.AssignmentEntityItems.GroupBy(r => r.TaskId)
                                                .Select(grp => new
                                                {
                                                    Key = grp.Key,
                                                    Sum = grp.Sum(t => t.PlannedFTEs),
                                                    Min = grp.Min(t => t.PlannedStart),
                                                    Max = grp.Max(t => t.PlannedFinish)
                                                }))
                            {
                                taskTotalPlannedAllocationAmount = grp.Sum;
                                assignmentMinStart = grp.Min;
                                assignmentMaxFinish = grp.Max;
                            }

                            // Counts working days between the earliest start and latest finish for
                            // the task's staffing workgroup, with the count truncated to int.
                            // Example: 5 working days and ConversionToDay 8 make the cap
                            // totalHours / 40. If either value is zero, the cap stays at
                            // totalHours.
                            var workingDays = (int)TaskCommand.GetNumberOfWorkingDays(assignmentMinStart, assignmentMaxFinish, false, task.EngStaffingWorkgroup.Id).NumberWorkingDays;
                            if (workingDays > 0 && task.ConversionToDay > 0)
                                totalHorsPerPerson = totalHours / (workingDays * task.ConversionToDay);
                            break;
                        // Hourly compares summed PlannedHours directly with the undivided cap.
                        case PNDUnit.Hourly:
                            taskTotalPlannedAllocationAmount = task.AssignmentEntityItems.Sum(a => a.PlannedHours);
                            break;
                    }

                    // The comparison is strict, so a total equal to the cap passes. The cap is
                    // shown with three decimals, so 12.5 becomes "12.500" in the message, and the
                    // rule uses ErrorCode -1.
                    if (taskTotalPlannedAllocationAmount > totalHorsPerPerson)
                    {
                        brokenRuleList.Add(new ValidationRule()
                        {
                            ErrorCode = -1,
                            Type = ValidationRule.ErrorType.Error,
                            ErrorMessage = pcNVL.GetPageContentValue(messageTemplate, new string[] { string.Format("{0:0.000}", totalHorsPerPerson) }),
                        });

                        // Written only when the cap is exceeded; tasks within the cap are not
                        // touched here.
                        task.ValidationBrokenRules = brokenRuleList;
                    }
                }
            }
        }

        /// <summary>
        /// Runs database-side validation of the tree's pending changes and spreads the returned
        /// errors onto the matching tasks and assignments.
        /// </summary>
        private class ValidateTaskTree : CPBusinessRule
        {
            public ValidateTaskTree() 
                : base(null, string.Empty, string.Empty, -9)
            { 
            }

            protected override void Execute(IRuleContext context)
            {
                var v = (TaskTreeValidatorEntity)context.Target;

                if (v.Parent == null)
                    return;
                
                var taskTree = (TaskTreeEntity)v.Parent;

                if (taskTree.BypassValidation || taskTree.Tasks == null)
                    return;
                
                // Can only have failures of warnings or info
                if (taskTree.UserInterface != UserInterface.WorkProjectsMaintain && taskTree.GetAllBrokenRules().Any(r => r.Severity == RuleSeverity.Error))
                    return;

                // For interfaces other than WorkProjectsMaintain, the earlier check has already
                // returned if the tree held any Error-severity rule. WorkProjectsMaintain reaches
                // its PPW path whatever rules the tree already holds.
                if (taskTree.UserInterface != UserInterface.WorkProjectsMaintain)
                    ExecuteOtherUserInterfaces(taskTree);
                else
                    ExecutePPWUserInterface(taskTree);
            }

            /// <summary>
            /// Builds an XML change set of deleted and dirty tasks, with their assignments and
            /// dependencies nested under each task. The set goes to dbo.CPPrepareData only if a
            /// task element was written.
            /// </summary>
            private void ExecuteOtherUserInterfaces(TaskTreeEntity taskTree)
            {
                // Root element of the change set; task elements are added to it, and assignment
                // and dependency elements are added under their task.
                var serialTaskTree = new XElement("root");
                XElement taskElement = null;
                XElement assignElement = null;
                XElement dependElement = null;
                var anythingModified = false;

                // A deleted task is sent with only its id and the Delete action; its assignments
                // and dependencies are not written.
                foreach (var task in taskTree.Tasks.GetDeletedTasks())
                {
                    taskElement = new XElement("task",
                        new XAttribute("taskid", task.TaskId.ToString()),
                        new XAttribute("dbaction", ((int)CPDataObject.DataBaseAction.Delete).ToString()));

                    serialTaskTree.Add(taskElement);

                    anythingModified = true;
                }

                // A dirty task is sent as Insert when IsNew and as Update otherwise. Dates keep
                // only their date part, and hours use invariant formatting, so 7.5 is written
                // "7.5" in any thread culture.
                foreach (var task in taskTree.Tasks.Where(t => t.IsDirty))
                {
                    taskElement = new XElement("task",
                            new XAttribute("taskid", task.TaskId.ToString()),
                            new XAttribute("dbaction", (task.IsNew ? (int)CPDataObject.DataBaseAction.Insert : (int)CPDataObject.DataBaseAction.Update).ToString()),
                            new XAttribute("name", task.Name),
                            new XAttribute("projectid", task.Project.Id.ToString()),
                            new XAttribute("plannedstart", XmlConvert.ToString(task.PlannedStart.Date, XmlDateTimeSerializationMode.Unspecified)),
                            new XAttribute("plannedfinish", XmlConvert.ToString(task.PlannedFinish.Date, XmlDateTimeSerializationMode.Unspecified)),
                            new XAttribute("plannedhours", task.PlannedHours.ToString(NumberFormatInfo.InvariantInfo)),
                            new XAttribute("opentask", task.OpenTask ? "1" : "0"));

                    serialTaskTree.Add(taskElement);
                    anythingModified = true;

                    // Assignments are written only when the collection is loaded. Deleted ones
                    // come first and then dirty ones, each under the task element.
                    if (task.IsAssignmentsLoaded)
                    {
                        foreach (var assignment in task.AssignmentEntityItems.GetDeletedAssignments())
                        {
                            assignElement = new XElement("assignment",
                                new XAttribute("assignmentid", assignment.TaskAssignmentId.ToString()),
                                new XAttribute("dbaction", ((int)CPDataObject.DataBaseAction.Delete).ToString()));

                            taskElement.Add(assignElement);
                        }

                        foreach (var assignment in task.AssignmentEntityItems.Where(a => a.IsDirty))
                        {
                            assignElement = new XElement("assignment",
                                new XAttribute("assignmentid", assignment.TaskAssignmentId.ToString()),
                                new XAttribute("dbaction", (assignment.IsNew ? (int)CPDataObject.DataBaseAction.Insert : (int)CPDataObject.DataBaseAction.Update).ToString()),
                                new XAttribute("resourceid", assignment.Resource.Id.ToString()),
                                new XAttribute("plannedstart", XmlConvert.ToString(assignment.PlannedStart.Date, XmlDateTimeSerializationMode.Unspecified)),
                                new XAttribute("plannedfinish", XmlConvert.ToString(assignment.PlannedFinish.Date, XmlDateTimeSerializationMode.Unspecified)),
                                new XAttribute("plannedhours", assignment.PlannedHours.ToString(NumberFormatInfo.InvariantInfo)),
                                new XAttribute("loadingmethod", ((int)assignment.LoadingMethod).ToString()),
                                new XAttribute("softbooked", assignment.SoftBooked ? "1" : "0"),
                                new XAttribute("locked", assignment.Locked ? "1" : "0"));

                            taskElement.Add(assignElement);
                        }


                    }

                    // Dependencies follow the same rule: they are written only when loaded,
                    // deleted ones before dirty ones.
                    if (task.IsDependenciesLoaded)
                    {
                        foreach (var depend in task.DependencyItems.GetDeletedDependencies())
                        {
                            dependElement = new XElement("dependency",
                                new XAttribute("dbaction", ((int)CPDataObject.DataBaseAction.Delete).ToString()),
                                new XAttribute("dependencyid", depend.ProjectTaskDependencyId.ToString()),
                                new XAttribute("parenttaskid", depend.PredecessorTask.Id.ToString()));

                            taskElement.Add(dependElement);
                        }

                        foreach (var depend in task.DependencyItems.Where(d => d.IsDirty))
                        {
                            // Maps the dependency type to a two-letter code; a type outside the
                            // four cases keeps the default "FS".
                            var dependencyTypeCode = "FS";
                            switch (depend.DependencyType)
                            {
                                case DependencyType.FinishToStart: dependencyTypeCode = "FS";
                                    break;
                                case DependencyType.FinishToFinish: dependencyTypeCode = "FF";
                                    break;
                                case DependencyType.StartToStart: dependencyTypeCode = "SS";
                                    break;
                                case DependencyType.StartToFinish: dependencyTypeCode = "SF";
                                    break;
                            }

                            // The "type" attribute carries the dependency scope as an integer,
                            // while the letter code goes in "dependencytype". Lag uses the current
                            // culture's ToString.
                            dependElement = new XElement("dependency",
                                new XAttribute("dbaction", (depend.IsNew ? (int)CPDataObject.DataBaseAction.Insert : (int)CPDataObject.DataBaseAction.Update).ToString()),
                                new XAttribute("dependencyid", depend.ProjectTaskDependencyId.ToString()),
                                new XAttribute("parentprojectid", depend.PredecessorProject.Id.ToString()),
                                new XAttribute("parenttaskid", depend.PredecessorTask.Id.ToString()),
                                new XAttribute("type", ((int)depend.DependencyScope).ToString()),
                                new XAttribute("lagtime", depend.Lag.ToString()),
                                new XAttribute("affectedtaskcanstartanytime", depend.AffectedTaskCanStartAnyTime ? "1" : "0"),
                                new XAttribute("moveaffectedtaskdate", depend.MoveAffectedTaskDate ? "1" : "0"),
                                new XAttribute("dependencytype", dependencyTypeCode));

                            taskElement.Add(dependElement);
                        }
                    }
                }

                // anythingModified is set only when a task element is written, so the database is
                // not called when no task was deleted or dirty.
                if (anythingModified)
                {
                    var curTaskId = Guid.Empty;
                    var curResourceId = Guid.Empty;
                    TaskEntity task = null;
                    AssignmentEntity assignment = null;
                    string errorType, curEntityType;
                    var curEntityType1 = string.Empty;
                    var brokenRuleList = new System.Collections.Generic.List<ValidationRule>();

                    // The procedure gets the tree's leveling session id, the type "CSL", the
                    // logged-in user and the XML. The user comes from GlobalContext and is parsed
                    // with new Guid, which throws FormatException if the value is not a GUID.
                    var db = CPUtilities.CreateDatabase();
                    var prepareDataCmd = CPUtilities.GetStoredProcCommand(db, "dbo.CPPrepareData");
                    try
                    {    
                        db.AddInParameter(prepareDataCmd, "@RequestId", DbType.Guid, taskTree.ResourceLevelingSessionId);
                        db.AddInParameter(prepareDataCmd, "@TYPE", DbType.String, "CSL");
                        db.AddInParameter(prepareDataCmd, "@ResourceId", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                        db.AddInParameter(prepareDataCmd, "@STRXML", DbType.String, serialTaskTree.ToString());

                        // Consecutive rows with the same task, entity type ("T" or "TA") and
                        // resource form one group. A group's rules go to its task or assignment
                        // when the next row starts a new group, and again once after the loop.
                        using (var cpReader = new CPSafeDataReader(db.ExecuteReader(prepareDataCmd)))
                        {
                            while (cpReader.Read())
                            {
                                var currentTaskId = cpReader.GetGuid("TaskId");
                                errorType = cpReader.GetString("ErrorType");
                                curEntityType = cpReader.GetString("EntityType");

                                // A row with the same task is checked for a change of entity type.
                                // A row with a different task flushes the pending group by its
                                // previous type.
                                if (currentTaskId.Equals(curTaskId))
                                {
                                    if (curEntityType.Equals(curEntityType1))
                                    {
                                        if (curEntityType.Equals("TA"))
                                        {
                                            var currentResourceId = cpReader.GetGuid("ResourceId");

                                            // Within a run of "TA" rows, a new resource closes the
                                            // previous resource's group. That group goes to the
                                            // first assignment found for the previous resource id.
                                            if (brokenRuleList.Any() && !currentResourceId.Equals(curResourceId))
                                            {
                                                task = taskTree.Tasks.FindTask(curTaskId);
                                                if (task != null)
                                                {
                                                    assignment = task.AssignmentEntityItems.FindAssignments(curResourceId).FirstOrDefault();
                                                    if (assignment != null)
                                                        assignment.ValidationBrokenRules = brokenRuleList;
                                                }

                                                brokenRuleList.Clear();
                                            }
                                            curResourceId = currentResourceId;
                                        }
                                    }
                                    else
                                    {
                                        // When the entity type changes within a task, pending
                                        // rules are handed over only if the previous type was "T".
                                        // Here currentTaskId equals curTaskId, so the same task is
                                        // looked up.
                                        if (brokenRuleList.Any() && curEntityType1.Equals("T"))
                                        {
                                            task = taskTree.Tasks.FindTask(currentTaskId);
                                            if (task != null)
                                                task.ValidationBrokenRules = brokenRuleList;

                                            brokenRuleList.Clear();
                                        }

                                        curEntityType1 = curEntityType;
                                        // ResourceId is read on every entity-type change, whatever
                                        // the new type is.
                                        curResourceId = cpReader.GetGuid("ResourceId");
                                    }
                                }
                                else
                                {
                                    // A new task closes the previous group. The stored entity type
                                    // decides whether its rules go to the task itself or to an
                                    // assignment found by resource id.
                                    if (brokenRuleList.Any())
                                    {
                                        task = taskTree.Tasks.FindTask(curTaskId);
                                        if (task != null)
                                        {
                                            switch (curEntityType1)
                                            {
                                                case "T":
                                                    task.ValidationBrokenRules = brokenRuleList;
                                                    break;
                                                case "TA":
                                                    assignment = task.AssignmentEntityItems.FindAssignments(curResourceId).FirstOrDefault();
                                                    if (assignment != null)
                                                        assignment.ValidationBrokenRules = brokenRuleList;
                                                    break;
                                            }
                                        }

                                        brokenRuleList.Clear();
                                    }

                                    curTaskId = currentTaskId;
                                    curEntityType1 = curEntityType;

                                    // Only "TA" rows carry a resource that matters for grouping;
                                    // other types reset it to Guid.Empty.
                                    if (curEntityType.Equals("TA"))
                                        curResourceId = cpReader.GetGuid("ResourceId");
                                    else
                                        curResourceId = Guid.Empty;
                                }

                                // Every row adds one rule to the current group. ErrorType "F"
                                // becomes Failure and any other value becomes Error. This path
                                // stores only PageContentId, not a message text.
                                brokenRuleList.Add(new ValidationRule
                                {
                                    ErrorCode = cpReader.GetInt32("ErrorCode"),
                                    Type = errorType.Equals("F") ? ValidationRule.ErrorType.Failure : ValidationRule.ErrorType.Error,
                                    PageContentId = cpReader.GetInt32("PageContentId")
                                });
                            }


                            // The last group is never followed by a boundary row, so it is handed
                            // over here after the reader ends.
                            if (brokenRuleList.Any())
                            {
                                task = taskTree.Tasks.FindTask(curTaskId);
                                if (task != null)
                                {
                                    switch (curEntityType1)
                                    {
                                        case "T":
                                            task.ValidationBrokenRules = brokenRuleList;
                                            break;
                                        case "TA":
                                            assignment = task.AssignmentEntityItems.FindAssignments(curResourceId).FirstOrDefault();
                                            if (assignment != null)
                                                assignment.ValidationBrokenRules = brokenRuleList;
                                            break;
                                    }
                                }
                            }
                        }
                    }
                    finally
                    { 
                        // The command is disposed here even when reading throws; the reader is
                        // disposed by its using block.
                        if (prepareDataCmd != null)
                            prepareDataCmd.Dispose();
                    }
                }
            }

            /// <summary>
            /// Calls the PPW validation procedure for the logged-in user and the tree's project and
            /// sends no XML. It groups the returned rows with the same task, entity type and
            /// resource logic as the other path. Unlike that path, it also keeps each row's trimmed
            /// ErrorMessage.
            /// </summary>
            private void ExecutePPWUserInterface(TaskTreeEntity taskTree)
            {
                Guid currentTaskId, currentResourceId;
                var curTaskId = Guid.Empty;
                var curResourceId = Guid.Empty;
                TaskEntity task = null;
                AssignmentEntity assignment = null;
                string errorType, curEntityType;
                var curEntityType1 = string.Empty;
                var brokenRuleList = new System.Collections.Generic.List<ValidationRule>();

                var userId = new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString());
                var projectId = taskTree.ProjectId;

                // ccId is 1 only when the CompanyProfile value equals "ITD", otherwise 0. langCode
                // passes the context language through unchanged. The reader is disposed before the
                // connection.
                using (var conn = ConnectionFactory.GetConnection())
                using (var cpReader = conn.ExecuteReader(TempDbUtility.ParseQueryForTempDb("[~PPW_ValidateChanges]", userId, projectId, true), new { ccId = Csla.ApplicationContext.GlobalContext["CompanyProfile"].ToString().Equals("ITD") ? 1 : 0, langCode = Csla.ApplicationContext.GlobalContext["Language"].ToString() }, commandType: CommandType.StoredProcedure))
                {
                    while (cpReader.Read())
                    {
                        // Columns are found by name with GetOrdinal on every row.
                        currentTaskId = cpReader.GetGuid(cpReader.GetOrdinal("TaskId"));
                        errorType = cpReader.GetString(cpReader.GetOrdinal("ErrorType"));
                        curEntityType = cpReader.GetString(cpReader.GetOrdinal("EntityType"));

                        // Same task as the previous row: check whether the entity type or, for
                        // "TA", the resource changed.
                        if (currentTaskId.Equals(curTaskId))
                        {
                            if (curEntityType.Equals(curEntityType1))
                            {
                                if (curEntityType.Equals("TA"))
                                {
                                    currentResourceId = cpReader.GetGuid(cpReader.GetOrdinal("ResourceId"));

                                    // A resource change within a "TA" run closes the previous
                                    // resource's group and hands it to that resource's first
                                    // matching assignment.
                                    if (brokenRuleList.Any() && !currentResourceId.Equals(curResourceId))
                                    {
                                        task = taskTree.Tasks.FindTask(curTaskId);
                                        if (task != null)
                                        {
                                            assignment = task.AssignmentEntityItems.FindAssignments(curResourceId).FirstOrDefault();
                                            if (assignment != null)
                                                assignment.ValidationBrokenRules = brokenRuleList;
                                        }

                                        brokenRuleList.Clear();
                                    }
                                    curResourceId = currentResourceId;
                                }
                            }
                            else
                            {
                                // On an entity-type change within a task, only a pending "T" group
                                // is handed to the task.
                                if (brokenRuleList.Any() && curEntityType1.Equals("T"))
                                {
                                    task = taskTree.Tasks.FindTask(currentTaskId);
                                    if (task != null)
                                        task.ValidationBrokenRules = brokenRuleList;

                                    brokenRuleList.Clear();
                                }

                                curEntityType1 = curEntityType;
                                curResourceId = cpReader.GetGuid(cpReader.GetOrdinal("ResourceId"));
                            }
                        }
                        else
                        {
                            // A new task closes the pending group, which goes to its task or
                            // assignment according to the stored entity type.
                            if (brokenRuleList.Any())
                            {
                                task = taskTree.Tasks.FindTask(curTaskId);
                                if (task != null)
                                {
                                    switch (curEntityType1)
                                    {
                                        case "T":
                                            task.ValidationBrokenRules = brokenRuleList;
                                            break;
                                        case "TA":
                                            assignment = task.AssignmentEntityItems.FindAssignments(curResourceId).FirstOrDefault();
                                            if (assignment != null)
                                                assignment.ValidationBrokenRules = brokenRuleList;
                                            break;
                                    }
                                }

                                brokenRuleList.Clear();
                            }

                            curTaskId = currentTaskId;
                            curEntityType1 = curEntityType;

                            // The resource is tracked only for "TA" rows; other types use
                            // Guid.Empty.
                            if (curEntityType.Equals("TA"))
                                curResourceId = cpReader.GetGuid(cpReader.GetOrdinal("ResourceId"));
                            else
                                curResourceId = Guid.Empty;
                        }

                        // Each row adds one rule. The message text is trimmed, and ErrorType "F"
                        // maps to Failure while any other value maps to Error.
                        brokenRuleList.Add(new ValidationRule
                        {
                            ErrorCode = cpReader.GetInt32(cpReader.GetOrdinal("ErrorCode")),
                            ErrorMessage = cpReader.GetString(cpReader.GetOrdinal("ErrorMessage")).Trim(),
                            Type = errorType.Equals("F") ? ValidationRule.ErrorType.Failure : ValidationRule.ErrorType.Error,
                            PageContentId = cpReader.GetInt32(cpReader.GetOrdinal("PageContentId"))
                        });
                    }


                    // Hands the final group over once the rows are exhausted, since no later row
                    // closes it.
                    if (brokenRuleList.Any())
                    {
                        task = taskTree.Tasks.FindTask(curTaskId);
                        if (task != null)
                        {
                            switch (curEntityType1)
                            {
                                case "T":
                                    task.ValidationBrokenRules = brokenRuleList;
                                    break;
                                case "TA":
                                    assignment = task.AssignmentEntityItems.FindAssignments(curResourceId).FirstOrDefault();
                                    if (assignment != null)
                                        assignment.ValidationBrokenRules = brokenRuleList;
                                    break;
                            }
                        }
                    }
                }
            }
        }

    }
}
