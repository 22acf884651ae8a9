/*
 * Bundles a dozen separate task look-ups into one CSLA command object. A public static factory
 * creates an instance, sets CommandType plus the inputs that command needs, and passes it to
 * DataPortal.Execute. DataPortal_Execute then switches on CommandType and calls the matching
 * private *_Execute method. That method opens a database through CPUtilities, runs inline SQL, a
 * scalar function or a stored procedure, and writes its results back into properties of the same
 * instance. The caller reads those results from the returned object. Several properties act as
 * input for one command and output for another, so each instance should serve a single command.
 */
using System;
using System.Data;
using System.Data.Common;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Csla;
using Csla.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Data;
using System.Collections.Generic;
using System.Text;

namespace Albezo.BusinessServices.Task
{
    /// <summary>
    /// Marked serializable so the data portal can copy the command, with its inputs and results,
    /// between client and server.
    /// </summary>
    [Serializable()]
    public class TaskCommand : CPCommandBase<TaskCommand>
    {

/// <summary>
/// Every value has exactly one case in DataPortal_Execute. Adding a value therefore needs a new
/// case there plus a factory method, or the command runs nothing.
/// </summary>
public enum TaskCommandType
        {
            GetEffectiveAndAppInvoicedTimeDate,
            GetNumberOfWorkingDays,
            GetMinMaxFiscalDays,
            EngHasNonCommitedInvoice,
            ValidateDeleteTasks,
            GetMinMaxAllowedDates,
            GetWorkCodeWorkLocationParent,
            GetSubTasksIds,
            GetTaskAssignmentInfo,
            GetLastBillingRoleEffectiveDate,
            HasUnstatusedTask,
            HasLateTask,
        }


/// <summary>
/// Selects which private *_Execute method DataPortal_Execute calls. Each factory method sets it.
/// </summary>
private static readonly Csla.PropertyInfo<TaskCommandType> _commandType = RegisterProperty<TaskCommandType>(c => c.CommandType);
        public TaskCommandType CommandType
        {
            get
            {
                return ReadProperty<TaskCommandType>(_commandType);
            }
            set
            {
                LoadProperty(_commandType, value);
            }
        }
/// <summary>
/// Result of EngHasNonCommitedInvoice, HasLateTask and HasUnstatusedTask. It is written only when
/// the query returns a row, otherwise it keeps its prior value.
/// </summary>
private static readonly PropertyInfo<bool> _returnBoolean = RegisterProperty<bool>(c => c.ReturnBoolean);
        public bool ReturnBoolean
        {
            get
            {
                return ReadProperty<bool>(_returnBoolean);
            }
            set
            {
                LoadProperty(_returnBoolean, value);
            }
        }

private static readonly PropertyInfo<Guid> _id = RegisterProperty<Guid>(c => c.Id);
        public Guid Id
        {
            get
            {
                return ReadProperty<Guid>(_id);
            }
            set
            {
                LoadProperty(_id, value);
            }
        }

/// <summary>
/// Input for GetWorkCodeWorkLocationParent. It is a work code id or a work location id, depending
/// on Type.
/// </summary>
private static readonly PropertyInfo<Guid?> _workId = RegisterProperty<Guid?>(c => c.WorkId);
        public Guid? WorkId
        {
            get
            {
                return ReadProperty<Guid?>(_workId);
            }
            set
            {
                LoadProperty(_workId, value);
            }
        }




/// <summary>
/// Input task key for the history, invoice, assignment-info and billing-role look-ups.
/// GetSubTasksIds reads Id instead.
/// </summary>
private static readonly PropertyInfo<Guid> _taskId = RegisterProperty<Guid>(c => c.TaskId);
        public Guid TaskId
        {
            get
            {
                return ReadProperty<Guid>(_taskId);
            }
            set
            {
                LoadProperty(_taskId, value);
            }
        }


/// <summary>
/// Output of GetEffectiveAndAppInvoicedTimeDate and GetLastBillingRoleEffectiveDate. It is left
/// untouched when no history row exists, because MAX then returns NULL and the IsDBNull check skips
/// the assignment.
/// </summary>
private static readonly Csla.PropertyInfo<SmartDate> _appliedDate = Csla.CommandBase<TaskCommand>.RegisterProperty<Csla.SmartDate>(c => c.AppliedDate);
        public Csla.SmartDate AppliedDate
        {
            get
            {
                return ReadProperty(_appliedDate);
            }
            set
            {
                LoadProperty(_appliedDate, value);
            }
        }




#region Private Properties
private static readonly PropertyInfo<string> _type = RegisterProperty<string>(c => c.Type);
 public string Type
        {
            get
            {
                return ReadProperty<string>(_type);
            }
            set
            {
                LoadProperty(_type, value);
            }
        }

/// <summary>
/// Input of GetMinMaxFiscalDays. It is also overwritten as an output by GetTaskAssignmentInfo.
/// </summary>
private static readonly PropertyInfo<Guid> _projectId = RegisterProperty<Guid>(c => c.ProjectId);
        public Guid ProjectId
        {
            get
            {
                return ReadProperty<Guid>(_projectId);
            }
            set
            {
                LoadProperty(_projectId, value);
            }
        }

/// <summary>
/// Input of GetMinMaxAllowedDates, identifying the assignment whose demand and fiscal periods bound
/// the dates.
/// </summary>
private static readonly PropertyInfo<Guid> _taskAssignmentId = RegisterProperty<Guid>(c => c.TaskAssignmentId);
        public Guid TaskAssignmentId
        {
            get
            {
                return ReadProperty<Guid>(_taskAssignmentId);
            }
            set
            {
                LoadProperty(_taskAssignmentId, value);
            }
        }

/// <summary>
/// Input range start for GetNumberOfWorkingDays. GetMinMaxFiscalDays writes the earliest fiscal
/// period start into it, and GetMinMaxAllowedDates writes the MaxAllowStartDate column into it.
/// </summary>
private static readonly Csla.PropertyInfo<Csla.SmartDate> _startDate = Csla.CommandBase<TaskCommand>.RegisterProperty<Csla.SmartDate>(c => c.StartDate);
        public Csla.SmartDate StartDate
        {
            get
            {
                return ReadProperty(_startDate);
            }
            set
            {
                LoadProperty(_startDate, value);
            }
        }
/// <summary>
/// Output of GetNumberOfWorkingDays, copied from the stored procedure's Int64 output parameter.
/// </summary>
private static readonly Csla.PropertyInfo<long> _numberWorkingDays = Csla.CommandBase<TaskCommand>.RegisterProperty<long>(c => c.NumberWorkingDays);
        public long NumberWorkingDays
        {
            get
            {
                return ReadProperty(_numberWorkingDays);
            }
            set
            {
                LoadProperty(_numberWorkingDays, value);
            }
        }

/// <summary>
/// Input range end for GetNumberOfWorkingDays. GetMinMaxFiscalDays writes the latest fiscal period
/// end into it, and GetMinMaxAllowedDates writes MinAllowFinishDate into it.
/// </summary>
private static readonly Csla.PropertyInfo<SmartDate> _endDate = Csla.CommandBase<TaskCommand>.RegisterProperty<Csla.SmartDate>(c => c.EndDate);
        public Csla.SmartDate EndDate
        {
            get
            {
                return ReadProperty(_endDate);
            }
            set
            {
                LoadProperty(_endDate, value);
            }
        }

/// <summary>
/// Output of GetMinMaxFiscalDays: the StartDate of the fiscal period that contains today. It comes
/// from a LEFT JOIN, so the column is NULL when today falls in no period of that billing office.
/// </summary>
private static readonly Csla.PropertyInfo<SmartDate> _fpCurrentDate = Csla.CommandBase<TaskCommand>.RegisterProperty<Csla.SmartDate>(c => c.FPcurrentDate);
        public Csla.SmartDate FPcurrentDate
        {
            get
            {
                return ReadProperty(_fpCurrentDate);
            }
            set
            {
                LoadProperty(_fpCurrentDate, value);
            }
        }
private static readonly Csla.PropertyInfo<bool> _editPastPeriod = Csla.CommandBase<TaskCommand>.RegisterProperty<bool>(c => c.EditPastPeriod);
        public bool EditPastPeriod
        {
            get
            {
                return ReadProperty(_editPastPeriod);
            }
            set
            {
                LoadProperty(_editPastPeriod, value);
            }
        }

private static readonly Csla.PropertyInfo<bool> _inclWeekends = Csla.CommandBase<TaskCommand>.RegisterProperty<bool>(c => c.InclWeekends);
        public bool InclWeekends 
        {
            get
            {
                return ReadProperty(_inclWeekends);
            }
            set
            {
                LoadProperty(_inclWeekends, value);
            }
        }


/// <summary>
/// Input of ValidateDeleteTasks, sent as an Xml-typed parameter, so the database rejects text that
/// is not well-formed XML.
/// </summary>
private static readonly Csla.PropertyInfo<string> _taskXML = Csla.CommandBase<TaskCommand>.RegisterProperty<string>(c => c.TaskXML);
        public string TaskXML 
        {
            get
            {
                return ReadProperty(_taskXML);
            }
            set
            {
                LoadProperty(_taskXML, value);
            }
        }

/// <summary>
/// Input resource key for the assignment-info, billing-role, late-task and unstatused-task
/// look-ups.
/// </summary>
private static readonly Csla.PropertyInfo<Guid> _resourceId = Csla.CommandBase<TaskCommand>.RegisterProperty<Guid>(c => c.ResourceId);
        public Guid ResourceId 
        {
            get
            {
                return ReadProperty(_resourceId);
            }
            set
            {
                LoadProperty(_resourceId, value);
            }
        }

#endregion
#region Private Propertyies
private static readonly Csla.PropertyInfo<int> _returnInt32 = Csla.CommandBase<TaskCommand>.RegisterProperty<int>(c => c.ReturnInt32);
        public int ReturnInt32 
        {
            get
            {
                return ReadProperty(_returnInt32);
            }
            set
            {
                LoadProperty(_returnInt32, value);
            }
        }

/// <summary>
/// Output of GetWorkCodeWorkLocationParent. It holds the parent category or group id together with
/// its Name, and is left unchanged when no parent row is found.
/// </summary>
private static readonly PropertyInfo<IdentityField<Guid?>> _workParentId = RegisterProperty<IdentityField<Guid?>>(p => p.WorkParentId);
        public IdentityField<Guid?> WorkParentId
        {
            get
            {
                return ReadProperty(_workParentId);
            }
            set
            {
                LoadProperty(_workParentId, value);
            }
        }

/// <summary>
/// Output of GetSubTasksIds. A new list replaces any earlier one on each run, so no matching
/// children gives an empty list rather than null.
/// </summary>
private static readonly Csla.PropertyInfo<List<Guid>> _taskList = Csla.CommandBase<TaskCommand>.RegisterProperty<System.Collections.Generic.List<System.Guid>>(c => c.TaskList);
        public List<Guid> TaskList 
        {
            get
            {
                return ReadProperty(_taskList);
            }
            set
            {
                LoadProperty(_taskList, value);
            }
        }

private static readonly Csla.PropertyInfo<decimal> _returnDecimal = Csla.CommandBase<TaskCommand>.RegisterProperty<decimal>(c => c.ReturnDecimal);
        public decimal ReturnDecimal 
        {
            get
            {
                return ReadProperty(_returnDecimal);
            }
            set
            {
                LoadProperty(_returnDecimal, value);
            }
        }

/// <summary>
/// These three dates are outputs of GetTaskAssignmentInfo. ActualFinish is the latest time entry
/// date for the task and resource, not a stored assignment column.
/// </summary>
private static readonly Csla.PropertyInfo<Csla.SmartDate> _forecastStart = Csla.CommandBase<TaskCommand>.RegisterProperty<Csla.SmartDate>(c => c.ForecastStart);
        public Csla.SmartDate ForecastStart
        {
            get
            {
                return ReadProperty(_forecastStart);
            }
            set
            {
                LoadProperty(_forecastStart, value);
            }
        }

private static readonly Csla.PropertyInfo<Csla.SmartDate> _actualFinish = Csla.CommandBase<TaskCommand>.RegisterProperty<Csla.SmartDate>(c => c.ActualFinish);
        public Csla.SmartDate ActualFinish
        {
            get
            {
                return ReadProperty(_actualFinish);
            }
            set
            {
                LoadProperty(_actualFinish, value);
            }
        }

private static readonly Csla.PropertyInfo<Csla.SmartDate> _actualStart = Csla.CommandBase<TaskCommand>.RegisterProperty<Csla.SmartDate>(c => c.ActualStart);
        public Csla.SmartDate ActualStart 
        {
            get
            {
                return ReadProperty(_actualStart);
            }
            set
            {
                LoadProperty(_actualStart, value);
            }
        }

        /// <summary>
        /// Plain auto-properties rather than registered CSLA properties. Only GetTaskAssignmentInfo
        /// sets them.
        /// </summary>
        public decimal PlannedHours { get; set; }
        public decimal ActualHours { get; set; }

#endregion
        #region Factory Methods

/// <summary>
/// Fills AppliedDate with the latest TaskHistory applied date for the task.
/// </summary>
public static TaskCommand GetEffectiveAndAppInvoicedTimeDate(Guid taskId)
        {
            return Csla.DataPortal.Execute<TaskCommand>(new TaskCommand
            {
                CommandType = TaskCommandType.GetEffectiveAndAppInvoicedTimeDate,
                TaskId = taskId
            });
        }

public static TaskCommand GetNumberOfWorkingDays(Csla.SmartDate StartDate, Csla.SmartDate EndDate, bool IncludWeeknds, Guid id)
        {
            return Csla.DataPortal.Execute<TaskCommand>(new TaskCommand
            {

                CommandType = TaskCommandType.GetNumberOfWorkingDays,
                StartDate=StartDate,
                EndDate=EndDate,
                InclWeekends=IncludWeeknds,
                Id=id
            });
        }

/// <summary>
/// Sends a task XML document to the delete-validation procedure. The caller reads the integer
/// verdict from ReturnInt32.
/// </summary>
public static TaskCommand ValidateDeleteTasks(string TaskXML, bool editPastPeriod)
        {
            return Csla.DataPortal.Execute<TaskCommand>(new TaskCommand
            {
                CommandType = TaskCommandType.ValidateDeleteTasks,
                EditPastPeriod=editPastPeriod,
                TaskXML=TaskXML
            });
        }

/// <summary>
/// Fills StartDate, EndDate and FPcurrentDate from the fiscal periods of the project's billing
/// office.
/// </summary>
public static TaskCommand GetMinMaxFiscalDays(Guid ProjectId)
        {
            return Csla.DataPortal.Execute<TaskCommand>(new TaskCommand
            {
                CommandType = TaskCommandType.GetMinMaxFiscalDays,
                ProjectId=ProjectId
            });
        }

/// <summary>
/// Asks F_EngHasNonCommitedInvoice about the given task and type. The answer is in ReturnBoolean.
/// </summary>
public static TaskCommand EngHasNonCommitedInvoice(Guid taskId, string sType)
        {
            return Csla.DataPortal.Execute<TaskCommand>(new TaskCommand
            {
                CommandType = TaskCommandType.EngHasNonCommitedInvoice,
                TaskId = taskId,
                Type = sType
            });
        }

/// <summary>
/// Fills StartDate and EndDate with the limits derived from the assignment's demand days and
/// overlapping fiscal periods.
/// </summary>
public static TaskCommand GetMinMaxAllowedDates(Guid taskAssignmentId)
        {
            return Csla.DataPortal.Execute<TaskCommand>(new TaskCommand
            {
                CommandType = TaskCommandType.GetMinMaxAllowedDates,
                TaskAssignmentId = taskAssignmentId
            });
        }

/// <summary>
/// Passing "wc" in any letter case looks up a work code's category; any other value looks up a work
/// location's group.
/// </summary>
public static TaskCommand GetWorkCodeWorkLocationParent(Guid? WorkId, string WorkType)
        {
            return Csla.DataPortal.Execute<TaskCommand>(new TaskCommand
            {
                CommandType = TaskCommandType.GetWorkCodeWorkLocationParent,
                WorkId=WorkId,
                Type = WorkType
            });
        }

public static TaskCommand GetSubTasksIds(Guid TaskId)
        {
            return Csla.DataPortal.Execute<TaskCommand>(new TaskCommand
            {
                CommandType = TaskCommandType.GetSubTasksIds,
                Id = TaskId
            });
        }

/// <summary>
/// Fills hours, dates and ProjectId from the assignment of this resource on this task.
/// </summary>
public static TaskCommand GetTaskAssignmentInfo(Guid TaskId, Guid ResourceId)
        {
            return Csla.DataPortal.Execute<TaskCommand>(new TaskCommand
            {
                CommandType = TaskCommandType.GetTaskAssignmentInfo,
                TaskId=TaskId,
                ResourceId=ResourceId

            });
        }

/// <summary>
/// Same shape as GetEffectiveAndAppInvoicedTimeDate, but reads TaskAssignmentHistory for one
/// resource on the task.
/// </summary>
public static TaskCommand GetLastBillingRoleEffectiveDate(Guid taskId, Guid resourceId)
        {
            return Csla.DataPortal.Execute<TaskCommand>(new TaskCommand
            {
                CommandType = TaskCommandType.GetLastBillingRoleEffectiveDate,
                TaskId = taskId,
                ResourceId=resourceId
            });
        }

/// <summary>
/// ReturnBoolean carries the result of F_HasUnstatusedTask for the resource.
/// </summary>
public static TaskCommand HasUnstatusedTask(Guid resourceId)
        {
            return Csla.DataPortal.Execute<TaskCommand>(new TaskCommand
            {
                CommandType = TaskCommandType.HasUnstatusedTask,
                ResourceId = resourceId
            });
        }

/// <summary>
/// ReturnBoolean carries the result of F_HasLateTask for the resource.
/// </summary>
public static TaskCommand HasLateTask(Guid resourceId)
        {
            return Csla.DataPortal.Execute<TaskCommand>(new TaskCommand
            {
                CommandType = TaskCommandType.HasLateTask,
                ResourceId=resourceId
            });
        }
        #endregion
/// <summary>
/// MAX without GROUP BY always yields one row, holding NULL when the task has no history. That is
/// why the read also checks IsDBNull before assigning.
/// </summary>
private void GetEffectiveAndAppInvoicedTimeDate_Execute()
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            const string strsql = "SELECT Max(AppliedDate) as AppliedDate FROM TaskHistory WITH (NOLOCK) WHERE TaskId=@TaskId ";
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, strsql))
            {
                db.AddInParameter(cmd, "@TaskId", DbType.Guid, TaskId);
                using (var rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    if (rdr.Read() && !rdr.IsDBNull(0))
                        this.AppliedDate = rdr.GetSmartDate("AppliedDate");
                }
            }
        }

/// <summary>
/// The scalar function returns one value in column 0. The reader reads it positionally because the
/// SELECT gives it no alias.
/// </summary>
private void EngHasNonCommitedInvoice_Execute()
        {
            //invoke the f_EngHasNonCommitedInvoice
            SqlDatabase db = CPUtilities.CreateDatabase();  

            StringBuilder str = new StringBuilder(100);
            str.Append("SELECT [dbo].[F_EngHasNonCommitedInvoice](@ItemId,@Type)");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, str.ToString()))
            {
                db.AddInParameter(cmd, "@ItemId", DbType.Guid, TaskId);
                db.AddInParameter(cmd, "@Type", DbType.String, Type);
                using (var rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    if (rdr.Read())
                        ReturnBoolean = rdr.GetBoolean(0);
                }
            }
        }

private void GetMinMaxFiscalDays_Execute()
        {
            SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder str = new StringBuilder(800);
            str.Append(" DECLARE @Today datetime = dbo.F_DropTime(GetDate()) ");
            str.Append(" SELECT  tt.MinFPStart, tt.MaxFPFinish, fp.StartDate FROM ( ");
            str.Append(" SELECT MIN(f.StartDate) AS MinFPStart, MAX(f.EndDate) AS MaxFPFinish, bo.BillingOfficeId ");
            str.Append(" FROM ProjectFiscalOffice pfo WITH (NOLOCK) ");
            str.Append(" INNER JOIN BillingOffice bo WITH (NOLOCK) ON pfo.FPBillingOfficeId = bo.BillingOfficeId AND bo.Deleted = 0x0 ");
            str.Append(" INNER JOIN FiscalYear fy WITH (NOLOCK) ON bo.BillingOfficeId = fy.BillingOfficeId AND fy.Deleted = 0x0 ");
            str.Append(" INNER JOIN FiscalPeriod f WITH (NOLOCK) ON fy.FiscalYearId = f.FiscalYearId AND f.Deleted = 0x0 ");
            str.Append(" WHERE  pfo.ProjectId = @ProjectId Group by bo.BillingOfficeId ) tt ");
            // Today's period is matched by @Today BETWEEN StartDate AND EndDate. Both bounds are
            // inclusive, so a period starting or ending today still matches.
            str.Append(" LEFT JOIN FiscalPeriod fp WITH (NOLOCK) ON fp.BillingOfficeId=tt.BillingOfficeId AND fp.Deleted=0 AND @Today ");
            str.Append(" BETWEEN fp.StartDate AND fp.EndDate ");
            
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, str.ToString()))
            {
                db.AddInParameter(cmd, "@ProjectId", DbType.Guid, ProjectId);
                using (var rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    if (rdr.Read())
                    {
                        StartDate = rdr.GetSmartDate("MinFPStart");
                        EndDate = rdr.GetSmartDate("MaxFPFinish");
                        FPcurrentDate = rdr.GetSmartDate("StartDate");
                    }
                }
            }
        }

/// <summary>
/// Runs the validation as a stored procedure with an Int32 output. ExecuteNonQuery must finish
/// before the output value can be read.
/// </summary>
private void ValidateDeleteTasks_Execute()
        {
            SqlDatabase Database = CPUtilities.CreateDatabase();
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(Database, "CSLA_Task_ValidateDelete")) 
            {

                Database.AddInParameter(cmd, "@EditPastPeriod", DbType.Boolean, EditPastPeriod);
                Database.AddInParameter(cmd, "@strXML", DbType.Xml, TaskXML);
                Database.AddOutParameter(cmd, "@Output", DbType.Int32, 0);     
                Database.ExecuteNonQuery(cmd);
                ReturnInt32 = (int)Database.GetParameterValue(cmd, "Output");
            }
        }

/// <summary>
/// Produces one row: each UNION branch is an aggregate without GROUP BY and always returns exactly
/// one row, possibly all NULL, and the outer MIN/MAX ignores NULLs. The first branch takes the
/// first and last demand day with hours, from the assignment's highest-id demand item. The second
/// takes the earliest fiscal period end and the latest period start among periods overlapping the
/// planned range. Both branches drop dates before the earlier of PlannedStart and today. Example:
/// planned 10–25 Mar, today 1 Mar, demand on 5 and 20 Mar, period 1–31 Mar gives branches (5, 20)
/// and (31, 1), so the outer result is start 5 Mar, finish 20 Mar.
/// </summary>
private void GetMinMaxAllowedDates_Execute()
        {
            SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder str = new StringBuilder(3200);
            str.Append("  DECLARE @Today DATETIME=dbo.F_DropTime(GetDate()) ");
            str.Append("  SELECT MIN(StartDate) MaxAllowStartDate, MAX(FinishDate) MinAllowFinishDate ");
            str.Append("  FROM (\t\t");  //--- demand items        
            str.Append("        SELECT  MIN(da.DemandDate) StartDate, MAX(da.DemandDate) FinishDate ");
            str.Append(" \t\tFROM  TaskAssignment ta WITH (NOLOCK) ");
            str.Append(" \t    CROSS APPLY ");
            // CROSS APPLY picks, per assignment, the single demand item with the highest ID. Only
            // that item's daily distribution is considered.
            str.Append(" \t\t(SELECT MAX(di.ID) ID FROM  DemandItems di WITH (NOLOCK) WHERE di.EntityId=ta.TaskAssignmentId) tt ");
            str.Append(" \t\tINNER JOIN DailyDistribution da WITH (NOLOCK)  ON da.ID=tt.ID AND da.DemandHours >0 ");
            str.Append(" \t\tAND da.DemandDate > =(CASE WHEN ta.PlannedStart > @Today THEN @Today ELSE ta.PlannedStart END) ");
            str.Append(" \t\tWHERE ta.TaskAssignmentId=@TaskAssignmentId AND ta.Deleted =0x0 ");
            str.Append("        UNION   ");
            str.Append("        SELECT  MIN(fp.EndDate) StartDate, MAX(fp.StartDate) FinishDate ");
            str.Append(" \t    FROM TaskAssignment ta WITH (NOLOCK) ");
            str.Append(" \t    INNER JOIN ProjectFiscalOffice pfo WITH (NOLOCK) ON pfo.ProjectId=ta.ProjectId ");
            str.Append(" \t    INNER JOIN FiscalPeriod fp WITH (NOLOCK) ON fp.Deleted=0 AND fp.BillingOfficeId=pfo.FPBillingOfficeId ");
            // A period qualifies when its start or end lies inside the planned range, or when the
            // planned start lies inside the period. These three tests cover every overlap.
            str.Append(" \t\tAND ((fp.StartDate  BETWEEN ta.PlannedStart AND ta.PlannedFinish)  OR (fp.EndDate BETWEEN ta.PlannedStart AND ta.PlannedFinish) ");
            str.Append(" \t\tOR (ta.PlannedStart BETWEEN fp.StartDate AND fp.EndDate)) ");
            str.Append("        AND fp.EndDate >= (CASE WHEN ta.PlannedStart > @Today THEN @Today ELSE  ta.PlannedStart END) ");
            str.Append(" \t    WHERE ta.TaskAssignmentId=@TaskAssignmentId AND ta.Deleted =0x0 ");
            str.Append(" ) as t         ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, str.ToString()))
            {
                db.AddInParameter(cmd, "@TaskAssignmentId", DbType.Guid, this.TaskAssignmentId);
                using (var rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    if (rdr.Read())
                    {
                        this.StartDate = rdr.GetSmartDate("MaxAllowStartDate");
                        this.EndDate = rdr.GetSmartDate("MinAllowFinishDate");
                    }
                }
            }
        }

/// <summary>
/// Calls GetNumberOfWorkDay with Id as the resource. The Int64 output is unboxed to long, which
/// requires a non-NULL result.
/// </summary>
private void GetNumberOfWorkingDays_Execute()
        {
            long numOfWorkDays; // this is the return
            SqlDatabase DataSource = CPUtilities.CreateDatabase();
            using (DbCommand dbCommand = CPUtilities.GetStoredProcCommand(DataSource, "GetNumberOfWorkDay"))
            {
                DataSource.AddInParameter(dbCommand, "@ResourceId", DbType.Guid, Id);
                DataSource.AddInParameter(dbCommand, "@DStart", DbType.DateTime, StartDate);
                DataSource.AddInParameter(dbCommand, "@DEnd", DbType.DateTime, EndDate);
                DataSource.AddInParameter(dbCommand, "@bIncludeWeekends", DbType.Boolean, InclWeekends);
                DataSource.AddOutParameter(dbCommand, "@NumOfWorkDay", DbType.Int64, 0);
                DataSource.ExecuteNonQuery(dbCommand);
                numOfWorkDays = (long)DataSource.GetParameterValue(dbCommand, "NumOfWorkDay");
                this.NumberWorkingDays = numOfWorkDays;
            }
        }

/// <summary>
/// Both SQL variants alias their columns to WorkId and Name, so the same GetNullableIdentityField
/// call reads either result. Deleted children and deleted parents are both excluded.
/// </summary>
private void GetWorkCodeWorkLocationParent_Execute()
        {
            SqlDatabase DataSource = CPUtilities.CreateDatabase();
            StringBuilder str = new StringBuilder(500);
            if (Type.ToLower() == "wc")
            {
                str.Append(" SELECT  wcc.WorkCodeCategoryId WorkId, wcc.Name FROM WorkCodeCategories wcc WITH (NOLOCK)");
                str.Append(" INNER JOIN WorkCodes wc WITH (NOLOCK) ON wc.WorkCodeId=@WorkId  AND wc.Deleted=0x0");
                str.Append(" AND wcc.WorkCodeCategoryId=wc.WorkCodeCategoryId AND wcc.Deleted=0x0");
            }
            else
            {
                str.Append(" SELECT wg.WorkLocationGroupId WorkId, wg.Name FROM   WorkLocationGroups wg  WITH (NOLOCK)");
                str.Append(" INNER JOIN WorkLocations wl WITH (NOLOCK) ON wl.WorkLocationId=@WorkId AND wl.Deleted=0x0");
                str.Append(" AND wg.WorkLocationGroupId=wl.WorkLocationGroupId AND wg.Deleted=0x0");
            }
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(DataSource, str.ToString()))
            {
                DataSource.AddInParameter(cmd, "@WorkId", DbType.Guid, WorkId);
                using (var rdr = new CPSafeDataReader(DataSource.ExecuteReader(cmd)))
                {
                    if (rdr.Read())
                        LoadProperty(_workParentId, rdr.GetNullableIdentityField("WorkId", "Name"));
                }
            }
        }

private void GetSubTasksIds_Execute()
        {
            SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder str = new StringBuilder(200);
            str.Append("SELECT t.TaskId FROM Tasks s WITH(NOLOCK) ");
            str.Append("INNER JOIN Tasks t WITH(NOLOCK) ON t.ProjectId=s.ProjectId AND t.Deleted=0x0 AND LEFT(t.WBS, LEN(t.WBS) - CHARINDEX('.', REVERSE(t.WBS))) = s.WBS ");
            str.Append("WHERE s.TaskId=@TaskId ");
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, str.ToString()))
            {
                db.AddInParameter(cmd, "@TaskId", DbType.Guid, Id);
                using (var rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    TaskList = new List<Guid>();
                    while (rdr.Read())
                        TaskList.Add(rdr.GetGuid("TaskId"));
                }
            }
        }

/// <summary>
/// The ActualFinish subquery uses MAX, so it is NULL when the resource has no time entries on the
/// task. The loop copies every row, so if several assignment rows match, the last one read wins.
/// </summary>
private void GetTaskAssignmentInfo_Execute()
        {
            SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder str = new StringBuilder(200);
            str.Append("SELECT ActualHours, ForecastStart, ActualStart, ProjectId, PlannedHours, ");
            str.Append("(SELECT MAX(t.TimeDate) FROM [Time] t WITH (NOLOCK) WHERE t.TaskId = @TaskId AND t.ResourceId = @ResourceId) 'ActualFinish' ");
            str.Append("FROM TaskAssignment WITH(NOLOCK) ");
            str.Append("WHERE TaskId=@TaskId ");
            str.Append("AND ResourceId=@ResourceId ");
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, str.ToString()))
            {
                db.AddInParameter(cmd, "@TaskId", DbType.Guid, TaskId);
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                using (var rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    while (rdr.Read())
                    {
                        ActualHours = rdr.GetDecimal("ActualHours");
                        ActualFinish = rdr.GetDateTime("ActualFinish");
                        ForecastStart = rdr.GetDateTime("ForecastStart");
                        ActualStart = rdr.GetDateTime("ActualStart");
                        ProjectId = rdr.GetGuid("ProjectId");
                        PlannedHours = rdr.GetDecimal("PlannedHours");
                    }
                }
            }
        }

/// <summary>
/// Same NULL handling as the task-history query. MAX always returns one row, and IsDBNull keeps
/// AppliedDate unchanged when the resource has no assignment history on the task.
/// </summary>
private void GetLastBillingRoleEffectiveDate_Execute()
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            const string strsql = "SELECT Max(AppliedDate) as AppliedDate FROM TaskAssignmentHistory WITH (NOLOCK) WHERE TaskId = @TaskId AND ResourceId = @ResourceId";
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, strsql))
            {
                db.AddInParameter(cmd, "@TaskId", DbType.Guid, TaskId);
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);

                using (var rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    if (rdr.Read() && !rdr.IsDBNull(0))
                        this.AppliedDate = rdr.GetSmartDate("AppliedDate");
                }
            }
        }

/// <summary>
/// Reads the single unnamed column that F_HasLateTask returns. ReturnBoolean is left unchanged if
/// no row comes back.
/// </summary>
private void HasLateTask_Execute()
        {
            SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder str = new StringBuilder(100);
            str.Append("SELECT [dbo].[F_HasLateTask](@ResourceId)");
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, str.ToString()))
            {
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                using (var rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    if (rdr.Read())
                        ReturnBoolean = rdr.GetBoolean(0);
                }
            }
        }

/// <summary>
/// Same pattern as HasLateTask, calling F_HasUnstatusedTask for the resource.
/// </summary>
private void HasUnstatusedTask_Execute()
        {
            //invoke the f_HasUnstatusedTask beloew
            SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder str = new StringBuilder(100);
            str.Append("SELECT [dbo].[F_HasUnstatusedTask](@ResourceId)");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, str.ToString()))
            {
                db.AddInParameter(cmd, "@ResourceId", DbType.Guid, ResourceId);
                using (var rdr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    if (rdr.Read())
                        ReturnBoolean = rdr.GetBoolean(0);
                }
            }
        }


#region Override
/// <summary>
/// Called by the data portal after the factory submits the command. Each case delegates to the
/// matching *_Execute method. Only a CommandType value outside the enum's named members reaches the
/// default branch, which runs nothing and leaves every output at its prior value.
/// </summary>
protected override void DataPortal_Execute()
        {
            switch (CommandType)
            {
                case TaskCommandType.GetEffectiveAndAppInvoicedTimeDate:
                    GetEffectiveAndAppInvoicedTimeDate_Execute();
                    break;
                case TaskCommandType.EngHasNonCommitedInvoice:
                    EngHasNonCommitedInvoice_Execute();
                    break;
                case TaskCommandType.GetNumberOfWorkingDays:
                    GetNumberOfWorkingDays_Execute();
                    break;
                case TaskCommandType.GetMinMaxFiscalDays:
                    GetMinMaxFiscalDays_Execute();
                    break;
                case TaskCommandType.ValidateDeleteTasks:
                    ValidateDeleteTasks_Execute();
                    break;
                case TaskCommandType.GetMinMaxAllowedDates:
                    GetMinMaxAllowedDates_Execute();
                    break;
                case TaskCommandType.GetWorkCodeWorkLocationParent:
                    GetWorkCodeWorkLocationParent_Execute();
                    break;
                case TaskCommandType.GetSubTasksIds:
                    GetSubTasksIds_Execute();
                    break;
                case TaskCommandType.GetTaskAssignmentInfo:
                    GetTaskAssignmentInfo_Execute();
                    break;
                case TaskCommandType.GetLastBillingRoleEffectiveDate:
                    GetLastBillingRoleEffectiveDate_Execute();
                    break;
                case TaskCommandType.HasUnstatusedTask:
                    HasUnstatusedTask_Execute();
                    break;
                case TaskCommandType.HasLateTask:
                    HasLateTask_Execute();
                    break;
                default:
                    break;
            }
        }
        #endregion
    }
}
