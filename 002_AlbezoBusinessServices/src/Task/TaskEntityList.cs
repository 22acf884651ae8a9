/*
 * Holds the child TaskEntity objects of a TaskTreeEntity parent, creates new tasks, and loads
 * existing ones from SQL Server. New tasks are built through the CSLA data portal from project
 * defaults. Those defaults are queried once per list on the first successful lookup and then
 * cached in _taskDefault. The three DataPortal_Fetch overloads call stored procedures whose result
 * sets come in order: tasks first, then optionally assignment rows, then dependency rows. The
 * assignment and dependency rows are matched to already-loaded tasks by grouping consecutive rows
 * on TaskId. A task with no rows in those sets still gets a fresh empty assignment or dependency
 * list.
 */
using Csla;
using Csla.Core;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Text;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Xml.Linq;

namespace Albezo.BusinessServices.Task
{
  [Serializable()]
  public class TaskEntityList : CPBusinessListBase<TaskEntityList, TaskEntity>
  {
    /// <summary>
    /// Defaults for new tasks, filled by PopulateTaskDefaultByProject. It stays null when there is
    /// no parent, the project id is empty or the query returns no row, and in those cases the next
    /// NewItem call queries again.
    /// </summary>
    private TaskDefaultEntity _taskDefault;

    public TaskEntityList()
    {
      // Marks the list as a CSLA child, so it is saved through its parent object rather than on
      // its own.
      MarkAsChild();
    }

    /// <summary>
    /// Returns true only when the parent is a TaskTreeEntity whose BypassValidation is set. A null
    /// parent or any other parent type gives false.
    /// </summary>
    private bool GetBypassValidationForTask(TaskEntityList tasks)
    {
      if(Parent != null)
      {
        TaskTreeEntity taskTree = Parent as TaskTreeEntity;
        if(taskTree != null && taskTree.BypassValidation)
        {
          return true;
        }
      }
      return false;
    }

    /// <summary>
    /// Loads the cached defaults first, so the criteria may carry null defaults when none could be
    /// found. The new task is added to this list, so it is saved along with the parent.
    /// </summary>
    public TaskEntity NewItem()
    {
      PopulateTaskDefaultByProject();
      TaskEntity newTask = DataPortal.CreateChild<TaskEntity>(
        new TaskEntity.CriteriaNewItem(_taskDefault, GetBypassValidationForTask(this)));
      this.Add(newTask);
      return newTask;
    }

    /// <summary>
    /// Same as the parameterless overload, but passes the caller's integer id in the creation
    /// criteria.
    /// </summary>
    public TaskEntity NewItem(int id)
    {
      PopulateTaskDefaultByProject();
      TaskEntity newTask = DataPortal.CreateChild<TaskEntity>(
        new TaskEntity.CriteriaNewItemWithId(_taskDefault, id, GetBypassValidationForTask(this)));
      this.Add(newTask);
      return newTask;
    }

    /// <summary>
    /// Same as the other overloads, but passes both a caller-supplied TaskId and an integer id in
    /// the creation criteria.
    /// </summary>
    public TaskEntity NewItem(Guid taskId, int id)
    {
      PopulateTaskDefaultByProject();
      TaskEntity newTask = DataPortal.CreateChild<TaskEntity>(
        new TaskEntity.CriteriaNewItemWithTaskIdAndId(_taskDefault, taskId, id, GetBypassValidationForTask(this)));
      this.Add(newTask);
      return newTask;
    }

    //return a task by a given task id
    public TaskEntity FindTask(Guid taskId)
    {
      // Scans the list in order and returns the first task with a matching TaskId, or null. The
      // fetch loops call it once per group of rows with the same TaskId.
      return this.Where(t => t.TaskId.Equals(taskId)).FirstOrDefault();

    }

    /// <summary>
    /// Loads the tasks named in criteria.TaskIds. With null criteria or a null id list, no database
    /// call is made and the list stays as it was.
    /// </summary>
    internal void DataPortal_Fetch(TaskTreeEntity.CriteriaGetTasks criteria)
    {
      TaskEntity task = null;
      List<Guid> dirtyTasks = new List<Guid>();
      if (criteria != null && criteria.TaskIds != null)
      {
        Guid currentId;
        Guid newId;
        XElement rootElem = new XElement("root");
        XElement taskElem;
        //Create XElements out of the id list to pass to SqlServer
        foreach (Guid taskGuid in criteria.TaskIds)
        {
          // Builds XML such as <root><task taskid="..."/></root>, which is passed to the procedure
          // as an Xml parameter.
          taskElem = new XElement("task",
           new XAttribute("taskid", taskGuid.ToString()));
          rootElem.Add(taskElem);
        }
        SqlDatabase db = CPUtilities.CreateDatabase();
        using (DbCommand cm = CPUtilities.GetStoredProcCommand(db, "dbo.CSLA_Task_GetTasks"))
        {
          // GlobalContext must hold "LoggedInUser" as a Guid string; a missing entry or non-Guid
          // text throws here before the command runs.
          db.AddInParameter(cm, "@ResourceId", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
          db.AddInParameter(cm, "@TaskIds", DbType.Xml, rootElem.ToString());
          db.AddInParameter(cm, "@GetTasks", DbType.Boolean, true);
          db.AddInParameter(cm, "@IncludeAssignments", DbType.Boolean, criteria.IncludeAssignment);
          db.AddInParameter(cm, "@UserInterface", DbType.String, criteria.UserInterface.ToString().ToUpper());
          using (CPSafeDataReader safeReader = new CPSafeDataReader(db.ExecuteReader(cm)))
          {
            // List-change notifications are turned off while rows are bulk-added and turned back
            // on after the task result set.
            RaiseListChangedEvents = false;
            while (safeReader.Read())
            {
              currentId = safeReader.GetGuid("TaskId");
              task = DataPortal.FetchChild<TaskEntity>(safeReader);
              this.Add(task);
              TaskTreeEntity.SetBypassValidationChildrenList(task);
            }
            RaiseListChangedEvents = true;
            if (criteria.IncludeAssignment)
            {
              // Seeding currentId with a new random Guid makes the first row's TaskId practically
              // always differ from it, so the first row starts a group.
              task = null;
              currentId = Guid.NewGuid();
              safeReader.NextResult();
              while (safeReader.Read())
              {
                newId = safeReader.GetGuid("TaskId");
                // Example with rows whose TaskIds are A, A, B: the first A calls
                // LoadNewAssignmnetList on task A and adds its row, the second A only appends, and
                // B starts a new group. Rows for one task are expected to be contiguous; if an id
                // reappears later, LoadNewAssignmnetList is called on that task again.
                if (!newId.Equals(currentId))
                {
                  currentId = newId;
                  task = FindTask(currentId);
                  if (task != null)
                  {
                    task.LoadNewAssignmnetList();
                    dirtyTasks.Add(currentId);
                  }
                }
                // Rows whose TaskId matches no loaded task leave task null, so they are skipped
                // until the next id.
                if (task != null)
                {
                  task.AssignmentEntityItems.AddAssignmentEntity(safeReader, false);
                }
              }
              // Tasks that had no assignment rows still get LoadNewAssignmnetList called, so they
              // are not left with an unloaded list.
              foreach (TaskEntity tk in this.Where(tk => !dirtyTasks.Contains(tk.TaskId)))
              {
                tk.LoadNewAssignmnetList();
              }

              // The tracking list is cleared so the dependency pass records its own set of handled
              // tasks.
              dirtyTasks.Clear();
              task = null;
              currentId = Guid.NewGuid();
              // The third result set holds dependency rows and is grouped by TaskId in the same
              // way as the assignment rows.
              safeReader.NextResult();
              while (safeReader.Read())
              {
                newId = safeReader.GetGuid("TaskId");
                if (!newId.Equals(currentId))
                {
                  currentId = newId;
                  task = FindTask(currentId);
                  if (task != null)
                  {
                    task.LoadNewDependencyItems();
                    dirtyTasks.Add(currentId);
                  }
                }
                if (task != null)
                {
                  task.DependencyItems.AddDependencyEntity(safeReader);
                }
              }
              foreach (TaskEntity tk in this.Where(tk => !dirtyTasks.Contains(tk.TaskId)))
              {
                tk.LoadNewDependencyItems();
              }
            }
          }
        }
      }
    }

    /// <summary>
    /// Loads every task of criteria.ProjectId. Null criteria leaves the list unchanged without a
    /// database call.
    /// </summary>
    internal void DataPortal_Fetch(TaskTreeEntity.CriteriaGetTasksByProjectId criteria)
    {
      TaskEntity task = null;
      List<Guid> dirtyTasks = new List<Guid>();
      if (criteria != null)
      {
        Guid currentId;
        Guid newId;
        SqlDatabase db = CPUtilities.CreateDatabase();
        using (DbCommand cm = CPUtilities.GetStoredProcCommand(db, "dbo.DA_GetTasksByProjectId"))
        {
          db.AddInParameter(cm, "@ResourceId", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
          db.AddInParameter(cm, "@ProjectId", DbType.Guid, criteria.ProjectId);
          db.AddInParameter(cm, "@IncludeAssignments", DbType.Boolean, criteria.IncludeAssignment);
          db.AddInParameter(cm, "@UserInterface", DbType.String, criteria.UserInterface.ToString().ToUpper());
          db.AddInParameter(cm, "@Language", DbType.String, Csla.ApplicationContext.GlobalContext["Language"]);
          // True when the "CompanyProfile" value equals "ITD" in any letter case. The value must
          // be present in GlobalContext, or the call to ToString throws.
          db.AddInParameter(cm, "@ITDFlag", DbType.Boolean, Csla.ApplicationContext.GlobalContext["CompanyProfile"].ToString().ToUpper().Equals("ITD"));
          using (CPSafeDataReader safeReader = new CPSafeDataReader(db.ExecuteReader(cm)))
          {
            // The first result set only signals that something exists: when it is empty,
            // RecordNotFoundException is thrown before any task is added, and its columns are
            // never read.
            if (!safeReader.Read())
            {
              throw new RecordNotFoundException();
            }
            RaiseListChangedEvents = false;
            // Moves past that first result set to the task rows. From here on, the order matches
            // the id-based fetch: tasks, then assignments and dependencies when requested.
            safeReader.NextResult();
            while (safeReader.Read())
            {
              currentId = safeReader.GetGuid("TaskId");
              task = DataPortal.FetchChild<TaskEntity>(safeReader);
              this.Add(task);
              TaskTreeEntity.SetBypassValidationChildrenList(task);
            }
            RaiseListChangedEvents = true;
            if (criteria.IncludeAssignment)
            {
              task = null;
              currentId = Guid.NewGuid();
              safeReader.NextResult();
              while (safeReader.Read())
              {
                newId = safeReader.GetGuid("TaskId");
                if (!newId.Equals(currentId))
                {
                  currentId = newId;
                  task = FindTask(currentId);
                  if (task != null)
                  {
                    task.LoadNewAssignmnetList();
                    dirtyTasks.Add(currentId);
                  }
                }
                if (task != null)
                {
                  task.AssignmentEntityItems.AddAssignmentEntity(safeReader, false);
                }
              }
              foreach (TaskEntity tk in this.Where(tk => !dirtyTasks.Contains(tk.TaskId)))
              {
                tk.LoadNewAssignmnetList();
              }
              dirtyTasks.Clear();
              task = null;
              currentId = Guid.NewGuid();
              safeReader.NextResult();
              while (safeReader.Read())
              {
                newId = safeReader.GetGuid("TaskId");
                if (!newId.Equals(currentId))
                {
                  currentId = newId;
                  task = FindTask(currentId);
                  if (task != null)
                  {
                    task.LoadNewDependencyItems();
                    dirtyTasks.Add(currentId);
                  }
                }
                if (task != null)
                {
                  task.DependencyItems.AddDependencyEntity(safeReader);
                }
              }
              foreach (TaskEntity tk in this.Where(tk => !dirtyTasks.Contains(tk.TaskId)))
              {
                tk.LoadNewDependencyItems();
              }
            }
          }
        }
      }
    }

    internal void DataPortal_Fetch(TaskTreeEntity.CriteriaGetTasksBybyChangedTasks criteria)
    {
      // Returns with nothing loaded when there are no changed task ids, because the procedure
      // would otherwise return all tasks.
      if (criteria == null || criteria.ProjectId == null || criteria.changedTasks == null || !criteria.changedTasks.Any()) //if there is no changed tasks we should not call get task since all tasks will be returned
        return;

      TaskEntity task = null;

      XElement rootElem = new XElement("root");
      SqlDatabase db = CPUtilities.CreateDatabase();

      // Builds compact XML such as <root><t id="..."/></root>, written without formatting and
      // passed as a string parameter.
      criteria.changedTasks.ToList().ForEach(x => rootElem.Add(new XElement("t", new XAttribute("id", x))));

      using (DbCommand cm = CPUtilities.GetStoredProcCommand(db, "dbo.GetTasksByChangedTasks"))
      {
        db.AddInParameter(cm, "@ResourceId", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
        db.AddInParameter(cm, "@ProjectId", DbType.Guid, criteria.ProjectId);
        db.AddInParameter(cm, "@UserInterface", DbType.String, criteria.UserInterface.ToString().ToUpper());
        db.AddInParameter(cm, "@ChangedTasks", DbType.String, rootElem.ToString(SaveOptions.DisableFormatting));
        using (CPSafeDataReader safeReader = new CPSafeDataReader(db.ExecuteReader(cm)))
        {
          while (safeReader.Read())
          {
            Guid currentId = safeReader.GetGuid("TaskId");
            task = DataPortal.FetchChild<TaskEntity>(safeReader);
            this.Add(task);
            TaskTreeEntity.SetBypassValidationChildrenList(task);
          }
          RaiseListChangedEvents = true;
          // Unlike the other fetches, the assignment and dependency result sets are always read
          // here, through ProcessTasks.
          safeReader.NextResult();
          ProcessTasks(safeReader, true);
          safeReader.NextResult();
          ProcessTasks(safeReader, false);
        }
      }
    }

    /// <summary>
    /// Returns the base DeletedList, where CSLA keeps items removed from the list until they are
    /// deleted on save.
    /// </summary>
    internal MobileList<TaskEntity> GetDeletedTasks()
    {
      return base.DeletedList;
    }

    /// <summary>
    /// Performs the grouping loop used inline by the other fetches on one result set. When
    /// addAssignmentEntity is true it fills assignment lists; otherwise it fills dependency lists.
    /// The reader must already be positioned at the start of that set.
    /// </summary>
    private void ProcessTasks(CPSafeDataReader reader, bool addAssignmentEntity)
    {
      Guid currentId;
      Guid newId;
      TaskEntity task = null;
      List<Guid> dirtyTasks = new List<Guid>();
      // A fresh Guid ensures the first row starts a new group, as in the inline loops.
      currentId = Guid.NewGuid();
      while (reader.Read())
      {
        newId = reader.GetGuid("TaskId");
        if (!newId.Equals(currentId))
        {
          currentId = newId;
          task = FindTask(currentId);
          if(task != null) 
          {
            if (addAssignmentEntity)
            {
              task.LoadNewAssignmnetList();
            }
            else
            {
              task.LoadNewDependencyItems();
            }
            dirtyTasks.Add(currentId);
          }
        }
        if (task != null)
        {
          if (addAssignmentEntity)
          {
            task.AssignmentEntityItems.AddAssignmentEntity(reader, false);
          }
          else
          {
            task.DependencyItems.AddDependencyEntity(reader);
          }
        }
      }

      // Every task not seen in this result set still gets a new empty list of the chosen kind.
      foreach (TaskEntity tk in this.Where(tk => !dirtyTasks.Contains(tk.TaskId)))
      {
        if (addAssignmentEntity)
        {
          tk.LoadNewAssignmnetList();
        }
        else
        {
          tk.LoadNewDependencyItems();
        }
      }
    }

    /// <summary>
    /// Fills _taskDefault from the parent's project at most once per list. The parent must be a
    /// TaskTreeEntity, because the cast below throws for any other type.
    /// </summary>
    private void PopulateTaskDefaultByProject()
    {
      if (_taskDefault != null || Parent == null)
      {
        return;
      }

      Guid projectId = ((TaskTreeEntity)Parent).ProjectId;
      // An empty project id means there is no project to read defaults from, so the defaults stay
      // null.
      if(projectId == Guid.Empty)
      {
        return;
      }
      // Inner joins require the project to have a customer and an engagement, or no row is
      // returned. The left joins allow the work code, category, location and group to be null. A
      // missing staffing workgroup yields an all-zero Guid and an empty name, ConversionToDay
      // falls back to 8, and MSP_ProjectID falls back to 0.
      string query = @"SELECT TOP 1 p.ProjectId, 
       p.NAME          AS ProjectName, 
       ISNULL(p.AlternateName,'') ProjectAltName, 
       ISNULL(p.fullname, '') ProjectFullName, 
       p.Billable, 
       ISNULL(p.ProjectStatus, '') ProjectStatus, 
	   c.CustomerId, 
	   c.NAME          AS CustomerName, 
       ISNULL(c.alternatename, '') AS CustomerAltName, 
       ISNULL(c.fullname,'')      AS CustomerFullName, 
       e.EngagementId, 
	   e.NAME          AS EngagementName, 
       ISNULL(e.alternatename, '') AS EngagementAltName, 
       ISNULL(e.fullname,'')      AS EngagementFullName, 
	   e.AllowProjectOveride, 
	   ISNULL(workgroup.WorkgroupId,CAST('00000000-0000-0000-0000-000000000000' AS uniqueidentifier))  as StaffingWorkgroupId, 
       ISNULL(workgroup.Name, '') AS StaffingWorkgroupName, 
       WG.NAME         AS WorkLocationGroupName, 
       WG.worklocationgroupid, 
       WL.NAME         AS WorkLocationName, 
       WL.worklocationid, 
       WCC.NAME        AS WorkCodeCategoryName, 
       WCC.workcodecategoryid, 
       WC.NAME         AS WorkCodeName, 
       WC.workcodeid, 
       ISNULL(workgroup.ConversionToDay, 8) as ConversionToDay, 
       ISNULL(p.MSP_ProjectID, CAST (0 AS INT))  MSP_ProjectID, 
       e.ForceFixedFeeSelection 
FROM   project p WITH (nolock) 
       INNER JOIN customer c WITH (nolock) 
               ON c.customerid = p.customerid 
       INNER JOIN engagement e WITH (nolock) 
               ON e.engagementid = p.engagementid 
       LEFT OUTER JOIN projectworkdefaults PW WITH (nolock) 
                    ON p.ProjectId = PW.ProjectId 
       LEFT OUTER JOIN worklocationgroups WG WITH (nolock) 
                    ON PW.worklocationgroupid = WG.worklocationgroupid 
                       AND WG.deleted = 0 
       LEFT OUTER JOIN worklocations WL WITH (nolock) 
                    ON PW.worklocationid = WL.worklocationid 
                       AND WL.deleted = 0 
       LEFT OUTER JOIN workcodecategories WCC WITH (nolock) 
                    ON pw.workcodecategoryid = WCC.workcodecategoryid 
                       AND WCC.deleted = 0 
       LEFT OUTER JOIN workcodes WC WITH (nolock) 
                    ON PW.workcodeid = WC.workcodeid 
                       AND WC.deleted = 0 
       LEFT OUTER JOIN Workgroup WITH (NOLOCK) ON e.AssociatedWorkgroup = workgroup.WorkgroupId  and workgroup.Deleted = 0x0
WHERE  P.Projectid = @ProjectId  and p.deleted = 0x0";
      SqlDatabase db = CPUtilities.CreateDatabase();
      using (DbCommand cm = CPUtilities.GetSqlStringCommand(db, query))
      {
        db.AddInParameter(cm, "@ProjectId", DbType.Guid, projectId);
        using(CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cm)))
        {
          // TOP 1 returns at most one row, so the loop sets the defaults once or not at all.
          while (reader.Read())
          {
            // The work-default fields use the nullable identity readers because their left joins
            // can produce nulls, while the staffing workgroup is read normally because the query
            // replaces its nulls.
            _taskDefault = new TaskDefaultEntity
            {
              Customer = reader.GetIdentityField("CustomerId", "CustomerName", "CustomerAltName", "CustomerFullName"),
              Engagement = reader.GetIdentityField("EngagementId", "EngagementName", "EngagementAltName", "EngagementFullName"),
              Project = reader.GetIdentityField("ProjectId", "ProjectName", "ProjectAltName", "ProjectFullName"),
              Billable = reader.GetBoolean("Billable"),
              AllowProjectOverride = reader.GetBoolean("AllowProjectOveride"),
              ProjectStatus = reader.GetString("ProjectStatus"),
              WorkCode = reader.GetNullableIdentityField("WorkcodeId", "WorkCodeName"),
              WorkCodeCategory = reader.GetNullableIdentityField("WorkCodecategoryId", "WorkCodeCategoryName"),
              WorkLocation = reader.GetNullableIdentityField("WorkLocationId", "WorkLocationName"),
              WorkLocationGroup = reader.GetNullableIdentityField("WorkLocationGroupId", "WorkLocationGroupName"),
              StaffingWorkgroup = reader.GetIdentityField("StaffingWorkgroupId", "StaffingWorkgroupName"),
              ConversionToDay = reader.GetDecimal("ConversionToDay"),
              MSPProjectId = reader.GetInt32("MSP_ProjectID"),
              ForceFixedFeeSelection = reader.GetBoolean("ForceFixedFeeSelection")
            };
          }      
        }
      }
    }

      
  }
}
