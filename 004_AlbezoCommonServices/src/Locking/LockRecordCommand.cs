/*
 * A CSLA command object that takes, releases or reads record locks by calling stored procedures
 * through the data portal. Each static Execute overload reads the logged-in user's id from the
 * global context, builds the command with the private constructor that matches the lock operation,
 * and passes it through DataPortal.Execute. DataPortal_Execute switches on CommandType to choose
 * the stored procedure and its parameters. For every case except General, it reads each returned
 * row into a RecordLockEntity added to TaskLocks. Lists of task ids go to the database as an XML
 * string built by ConvertToXML.
 */
using System;
using System.Collections.Generic;
using System.Xml.Linq;
using Csla;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using System.Data;
using System.Data.Common;
using Albezo.WebApi.Models;

namespace Albezo.CommonServices.Locking
{

	/// <summary>
	/// Serializable so the data portal can carry the command and its registered properties to
	/// wherever DataPortal_Execute runs and back again.
	/// </summary>
	[Serializable()]
    public class LockRecordCommand : CPCommandBase<LockRecordCommand>
    {
        #region Properties

        public static readonly PropertyInfo<string> RecordTypeProperty = RegisterProperty<string>(c => c.RecordType);
        public string RecordType
        {
            get { return ReadProperty(RecordTypeProperty); }
            set { LoadProperty(RecordTypeProperty, value); }
        }

        public static readonly PropertyInfo<Guid> RecordIdProperty = RegisterProperty<Guid>(c => c.RecordId);
        public Guid RecordId
        {
            get { return ReadProperty(RecordIdProperty); }
            set { LoadProperty(RecordIdProperty, value); }
        }

        /// <summary>
        /// Read only by the General case, which cuts it to 255 characters; it must not be null
        /// there, because its Length is read.
        /// </summary>
        public static readonly PropertyInfo<string> DescriptionProperty = RegisterProperty<string>(c => c.Description);
        public string Description
        {
            get { return ReadProperty(DescriptionProperty); }
            set { LoadProperty(DescriptionProperty, value); }
        }

        /// <summary>
        /// Never supplied by callers; every Execute overload fills it from the "LoggedInUser"
        /// global context entry.
        /// </summary>
        public static readonly PropertyInfo<Guid> CreatedByProperty = RegisterProperty<Guid>(c => c.CreatedBy);
        public Guid CreatedBy
        {
            get { return ReadProperty(CreatedByProperty); }
            set { LoadProperty(CreatedByProperty, value); }
        }

        public static readonly PropertyInfo<string> LockedFromProperty = RegisterProperty<string>(c => c.LockedFrom);
        public string LockedFrom
        {
            get { return ReadProperty(LockedFromProperty); }
            set { LoadProperty(LockedFromProperty, value); }
        }

        /// <summary>
        /// Chooses the stored procedure in DataPortal_Execute; a value that matches no case makes
        /// the command do nothing.
        /// </summary>
        public static readonly PropertyInfo<LockRecordCommandType> CommandTypeProperty = RegisterProperty<LockRecordCommandType>(c => c.CommandType);
        public LockRecordCommandType CommandType
        {
            get { return ReadProperty(CommandTypeProperty); }
            set { LoadProperty(CommandTypeProperty, value);}
        }

        /// <summary>
        /// Read only by the Tasks and UnlockTasks cases, which dereference it without a null check,
        /// so it must be set for those command types.
        /// </summary>
        static PropertyInfo<RecordLockModel> LockInformationProperty = RegisterProperty<RecordLockModel>(c => c.LockInformation);
        public RecordLockModel LockInformation
        {
            get { return ReadProperty(LockInformationProperty); }
            set { LoadProperty(LockInformationProperty, value); }
        }


        public static readonly PropertyInfo<List<Guid>> TaskIdsProperty = RegisterProperty<List<Guid>>(c => c.TaskIds);
        public List<Guid> TaskIds
        {
            get { return ReadProperty(TaskIdsProperty); }
            set { LoadProperty(TaskIdsProperty, value); }
        }



        public static readonly PropertyInfo<bool> DiscardLocksProperty = RegisterProperty<bool>(c => c.DiscardLocks);
        public bool DiscardLocks
        {
            get { return ReadProperty(DiscardLocksProperty); }
            set { LoadProperty(DiscardLocksProperty, value); }
        }


        /// <summary>
        /// Receives one RecordLockEntity per row returned by the reader cases; the constructors
        /// used for those cases create it empty so Add can be called on it, while the General
        /// constructor leaves it unset.
        /// </summary>
        public static readonly PropertyInfo<List<RecordLockEntity>> TaskLocksProperty = RegisterProperty<List<RecordLockEntity>>(c => c.TaskLocks);
        public List<RecordLockEntity> TaskLocks
        {
            get { return ReadProperty(TaskLocksProperty); }
            set { LoadProperty(TaskLocksProperty, value); }
        }

        #endregion

        #region constructors 

        /// <summary>
        /// Leaves every property at its default; the factory methods build commands through the
        /// private constructors instead.
        /// </summary>
        public LockRecordCommand()
        {}

        // to get locks
        private LockRecordCommand(Guid projectId, Guid createdBy, LockRecordCommandType commandType = LockRecordCommandType.GetPPWProjectLocks)
        {
            // Reading locks needs only the project id and the user, so RecordType, Description and
            // LockInformation stay unset.
            RecordId = projectId;
            CreatedBy = createdBy;
            TaskLocks = new List<RecordLockEntity>();
            CommandType = commandType;
        }

        // to lock one 
        private LockRecordCommand(string recordType, Guid recordId, string description, Guid createdBy, string lockedFrom)
        {
            RecordType = recordType;
            RecordId = recordId;
            Description = description;
            CreatedBy = createdBy;
            LockedFrom = lockedFrom;
            // Fixes the command type to General whatever the caller wants, so a command built here
            // always runs the LockRecord procedure.
            CommandType = LockRecordCommandType.General;
        }

        // to lock or unlock tasks 
        private LockRecordCommand(string recordType, Guid projectId, RecordLockModel lockInformation, Guid createdBy, string lockedFrom, LockRecordCommandType commandType = LockRecordCommandType.General, bool discardLocks = false)
        {
            // Used for Tasks and UnlockTasks, the only cases that read LockInformation and
            // DiscardLocks.
            RecordType = recordType; 
            RecordId = projectId;
            CreatedBy = createdBy;
            LockedFrom = lockedFrom;
            CommandType = commandType;
            LockInformation = lockInformation;
            TaskLocks = new List<RecordLockEntity>();
            DiscardLocks = discardLocks;

        }


        // to lock summary tasks 
        private LockRecordCommand(string recordType, Guid projectId, Guid createdBy, string lockedFrom, LockRecordCommandType commandType = LockRecordCommandType.General)
        {
            // Carries no LockInformation, so it suits the LockSummaryTasks case, which needs only
            // the type, project, user and source.
            RecordType = recordType; 
            RecordId = projectId;
            CreatedBy = createdBy;
            LockedFrom = lockedFrom;
            CommandType = commandType;
            TaskLocks = new List<RecordLockEntity>();
        }


        #endregion

        #region factory
        /// <summary>
        /// Returns the command so the caller can read TaskLocks, which holds the project's current
        /// locks.
        /// </summary>
        public static LockRecordCommand Execute(Guid projectId)
        {
            // A missing "LoggedInUser" entry or text that is not a Guid makes this throw before
            // anything reaches the database.
            Guid createdBy = new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString());
            LockRecordCommand cmd = new LockRecordCommand(projectId, createdBy, LockRecordCommandType.GetPPWProjectLocks);
            cmd.BeforeServer();
            // DataPortal.Execute returns the command as it stands after running, so cmd is
            // reassigned to pick up the TaskLocks filled on the server side.
            cmd = DataPortal.Execute(cmd);
            cmd.AfterServer();

            return cmd;

        }

        /// <summary>
        /// Returns nothing, so the caller learns of a failed lock only through an exception.
        /// </summary>
        public static void Execute(string recordType, Guid recordId, string description, string lockedFrom, LockRecordCommandType commandType = LockRecordCommandType.General)
        {
            Guid createdBy = new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString());
            LockRecordCommand cmd = new LockRecordCommand(recordType, recordId, description, createdBy, lockedFrom);
            cmd.BeforeServer();
            cmd = DataPortal.Execute(cmd);
            cmd.AfterServer();

        }

        /// <summary>
        /// Defaults to locking tasks from "PPW" without discarding locks; passing UnlockTasks with
        /// the same lock information releases them instead.
        /// </summary>
        public static LockRecordCommand Execute(string recordType, Guid recordId, RecordLockModel lockInformation, LockRecordCommandType commandType = LockRecordCommandType.Tasks, string lockedFrom = "PPW", bool discardLocks = false)
        {
            Guid createdBy = new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString());
            LockRecordCommand cmd = new LockRecordCommand(recordType, recordId, lockInformation, createdBy, lockedFrom, commandType, discardLocks);
            cmd.BeforeServer();
            cmd = DataPortal.Execute(cmd);
            cmd.AfterServer();
            return cmd;

        }
         
        /// <summary>
        /// A call with only a record type and a project id resolves to this overload and locks
        /// summary tasks.
        /// </summary>
        public static LockRecordCommand Execute(string recordType, Guid projectId, LockRecordCommandType commandType = LockRecordCommandType.LockSummaryTasks, string lockedFrom = "PPW")
        {
            Guid createdBy = new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString());
            LockRecordCommand cmd = new LockRecordCommand(recordType, projectId, createdBy, lockedFrom, commandType);
            cmd.BeforeServer();
            cmd = DataPortal.Execute(cmd);
            cmd.AfterServer();
            return cmd;

        }

        #endregion


        /// <summary>
        /// Called before every DataPortal.Execute in the factory methods; with an empty body it has
        /// no effect.
        /// </summary>
        private void BeforeServer()
        {}

        /// <summary>
        /// Called after every DataPortal.Execute in the factory methods; it is empty as well.
        /// </summary>
        private void AfterServer()
        {}

        /// <summary>
        /// Two ids give a "tasks" root with two "task" children that each carry a "taskid"
        /// attribute; a null or empty list gives "&lt;tasks /&gt;", so the procedures always
        /// receive well-formed XML.
        /// </summary>
        private string ConvertToXML(List<Guid> taskIds)
        {
            XElement xml = new XElement("tasks");
            XElement sub = null;

            if (taskIds != null && taskIds.Count > 0)
            {
                foreach(Guid id in taskIds)
                {
                    sub = new XElement("task");
                    sub.SetAttributeValue("taskid", id);
                    xml.Add(sub);
                }
            }

            return xml.ToString();
        }
     
        protected override void DataPortal_Execute()
        {

            // A new database object is created on each run, so nothing is shared between command
            // executions.
            var db = CPUtilities.CreateDatabase();
            DbCommand cmd = null;


            switch (CommandType)
            {
                case LockRecordCommandType.General:
                    // The using block disposes the command after the non-query runs; this case
                    // reads no rows and leaves TaskLocks untouched.
                    using (cmd = CPUtilities.GetStoredProcCommand(db, "LockRecord"))
                    {
                        db.AddInParameter(cmd, "@RecordType", DbType.String, RecordType);
                        db.AddInParameter(cmd, "@RecordId", DbType.Guid, RecordId);
                        // A 300-character description is sent as its first 255 characters; one of
                        // 255 or fewer is sent unchanged.
                        db.AddInParameter(cmd, "@Description", DbType.String, Description.Length > 255 ? Description.Substring(0, 255) : Description);
                        db.AddInParameter(cmd, "@CreatedBy", DbType.Guid, CreatedBy);
                        db.AddInParameter(cmd, "@LockedFrom", DbType.String, LockedFrom);

                        db.ExecuteNonQuery(cmd);
                    }
                    break;
                case LockRecordCommandType.Tasks:
                    using (cmd = CPUtilities.GetStoredProcCommand(db, "PPW_LockTasks"))
                    {
                        db.AddInParameter(cmd, "@RecordType", DbType.String, RecordType);
                        db.AddInParameter(cmd, "@ProjectId", DbType.Guid, RecordId);
                        // True only for a summary task manager who is neither project manager nor
                        // editor; an editor who is also a summary task manager sends false here
                        // and true for @LockProject.
                        db.AddInParameter(cmd, "@SummaryTaskManager", DbType.Boolean, (!LockInformation.IsProjectManager && !LockInformation.IsProjectEditor && LockInformation.IsSummaryTaskManager));
                        db.AddInParameter(cmd, "@TaskIdsXML", DbType.Xml, ConvertToXML(LockInformation.TaskIds));
                        db.AddInParameter(cmd, "@CreatedBy", DbType.Guid, CreatedBy);
                        db.AddInParameter(cmd, "@LockedFrom", DbType.String, LockedFrom);
                        db.AddInParameter(cmd, "@DiscardLocks", DbType.Boolean, DiscardLocks);
                        // Managers and editors send true here, so their request covers the project
                        // as well as the listed tasks.
                        db.AddInParameter(cmd, "@LockProject", DbType.Boolean, (LockInformation.IsProjectManager || LockInformation.IsProjectEditor));

                        // Each row the procedure returns becomes a RecordLockEntity in TaskLocks;
                        // the wrapping reader is disposed when the loop ends.
                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            while (dr.Read())
                            {
                                RecordLockEntity e = new RecordLockEntity(dr);
                                TaskLocks.Add(e);
                            }

                        }

                    }
                    
                    break;
                case LockRecordCommandType.UnlockTasks:
                    using (cmd = CPUtilities.GetStoredProcCommand(db, "PPW_UnlockTasks"))
                    {
                        db.AddInParameter(cmd, "@RecordType", DbType.String, RecordType);
                        db.AddInParameter(cmd, "@ProjectId", DbType.Guid, RecordId);
                        // The same XML form as in the locking case, so an empty task list still
                        // sends "<tasks />".
                        db.AddInParameter(cmd, "@TaskIdsXML", DbType.Xml, ConvertToXML(LockInformation.TaskIds));
                        db.AddInParameter(cmd, "@CreatedBy", DbType.Guid, CreatedBy);
                        db.AddInParameter(cmd, "@LockedFrom", DbType.String, LockedFrom);
                        // Taken from the lock information rather than derived from roles, unlike
                        // @LockProject in the locking case.
                        db.AddInParameter(cmd, "@UnlockProject", DbType.Boolean, LockInformation.UnlockProject);

                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            while (dr.Read())
                            {
                                RecordLockEntity e = new RecordLockEntity(dr);
                                TaskLocks.Add(e);
                            }

                        }
                    }

                    break;
                case LockRecordCommandType.LockSummaryTasks:
                    using (cmd = CPUtilities.GetStoredProcCommand(db, "PPW_LockSummaryTasks"))
                    {
                        db.AddInParameter(cmd, "@RecordType", DbType.String, RecordType);
                        db.AddInParameter(cmd, "@ProjectId", DbType.Guid, RecordId);
                        db.AddInParameter(cmd, "@CreatedBy", DbType.Guid, CreatedBy);
                        db.AddInParameter(cmd, "@LockedFrom", DbType.String, LockedFrom);

                        // The rows returned by the summary task procedure are collected into
                        // TaskLocks the same way as in the other reader cases.
                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            while (dr.Read())
                            {
                                RecordLockEntity e = new RecordLockEntity(dr);
                                TaskLocks.Add(e);
                            }

                        }
                    }

                    break;
                case LockRecordCommandType.GetPPWProjectLocks:
                    using (cmd = CPUtilities.GetStoredProcCommand(db, "PPW_GetProjectLocks"))
                    {
                        // Only the project id is passed; each row read back is an existing lock on
                        // that project.
                        db.AddInParameter(cmd, "@ProjectId", DbType.Guid, RecordId);


                        using (CPSafeDataReader dr = new CPSafeDataReader(db.ExecuteReader(cmd)))
                        {
                            while (dr.Read())
                            {
                                RecordLockEntity e = new RecordLockEntity(dr);
                                TaskLocks.Add(e);
                            }

                        }
                    }
                    break;
             
            }
        }




    }
}
