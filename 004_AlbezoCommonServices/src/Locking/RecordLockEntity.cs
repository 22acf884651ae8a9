using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Text;
using Csla;
using Csla.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using System.Diagnostics;
using Albezo.WebApi.Models;

namespace Albezo.CommonServices.Locking
{
    /// <summary>
    /// Read-only lock snapshot. The getters expose values loaded by Fetch or DataPortal_Fetch, and
    /// the class declares no setters.
    /// </summary>
    [Serializable()]
    public class RecordLockEntity : CPBusinessBase<RecordLockEntity>
    {
        #region Static fields

        /// <summary>
        /// Static, so every instance shares it, and each Initialize call replaces it for all of
        /// them.
        /// </summary>
        private static PageContentNameValueList m_pageContent;

        #endregion

        #region Business Methods

        #region Record

        /// <summary>
        /// Identifier of the locked record. It is Guid.Empty when DataPortal_Fetch finds no lock
        /// row.
        /// </summary>
        public static readonly PropertyInfo<Guid> RecordIdProperty = RegisterProperty<Guid>(p => p.RecordId);
        public Guid RecordId
        {
            get { return GetProperty<Guid>(RecordIdProperty); }
        }

        public static readonly PropertyInfo<string> RecordTypeProperty = RegisterProperty<string>(p => p.RecordType);
        public string RecordType
        {
            get { return GetProperty<string>(RecordTypeProperty); }
        }

        public static readonly PropertyInfo<string> DescriptionProperty = RegisterProperty<string>(p => p.Description);
        public string Description
        {
            get { return GetProperty<string>(DescriptionProperty); }
        }

        /// <summary>
        /// Holds the id plus the name and alternate name read from the joined Resources row. It is
        /// null when no lock exists, so callers should check LockStatus before reading
        /// CreatedBy.Id.
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid>> CreatedByProperty = RegisterProperty<IdentityField<Guid>>(p => p.CreatedBy);
        public IdentityField<Guid> CreatedBy
        {
            get { return GetProperty<IdentityField<Guid>>(CreatedByProperty); }
        }

        /// <summary>
        /// Loaded from an empty Nullable&lt;DateTime&gt; when no lock row exists, giving an empty
        /// SmartDate.
        /// </summary>
        public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn);
        public SmartDate CreatedOn
        {
            get { return GetProperty<SmartDate>(CreatedOnProperty); }
        }

        /// <summary>
        /// Module that took the lock. DataPortal_Fetch reads it through ISNULL, so a stored NULL
        /// arrives here as an empty string.
        /// </summary>
        public static readonly PropertyInfo<string> LockedFromProperty = RegisterProperty<string>(p => p.LockedFrom);
        public string LockedFrom
        {
            get { return GetProperty<string>(LockedFromProperty); }
        }

        /// <summary>
        /// Derived by Fetch rather than stored, because it depends on who is asking and from which
        /// module.
        /// </summary>
        public static readonly PropertyInfo<LockStatus> LockStatusProperty = RegisterProperty<LockStatus>(p => p.LockStatus);
        public LockStatus LockStatus
        {
            get { return GetProperty<LockStatus>(LockStatusProperty); }
        }

        /// <summary>
        /// Runs as part of CSLA object initialization, so the shared page-content list is reloaded
        /// each time an instance is set up.
        /// </summary>
        protected override void Initialize()
        {
            base.Initialize();

            // Loads localized strings for four page-content keys into the shared static field.
            m_pageContent = PageContentNameValueList.GetStrings(
                "63179",
                "91630",
                "97664",
                "98771");

        }

        /// <summary>
        /// No rules are registered, so the CheckRules calls in this class have nothing to evaluate.
        /// </summary>
        protected override void AddBusinessRules()
        {
        }

        #endregion

        #region DataPortal Hooks

        public RecordLockEntity()
        {
            // Turns off CSLA's IEditableObject handling so that data-binding calls such as
            // BeginEdit do not start edit levels on this read-only object.
            DisableIEditableObject = true;
        }

        /// <summary>
        /// Builds an entity from a row that another query has already positioned. That row needs
        /// the same columns DataPortal_Fetch selects, including inLockedFrom whenever the ENI or
        /// REQ paths in Fetch read it.
        /// </summary>
        internal RecordLockEntity(CPSafeDataReader reader)
        {
            Fetch(reader);
        }

        /// <summary>
        /// Passes an empty module. For an ENI lock the current user took from some module, Fetch
        /// then compares that module with "" and reports LockFromOtherApplication.
        /// </summary>
        public static RecordLockEntity GetRecordLock(string recordType, Guid recordId)
        {
            return DataPortal.Fetch<RecordLockEntity>(new CriteriaGetRecordLock(recordType, recordId, string.Empty));
        }

        /// <summary>
        /// The lockFrom value is echoed back by the query as inLockedFrom, so it only affects the
        /// computed LockStatus and not which row is read.
        /// </summary>
        public static RecordLockEntity GetRecordLock(string recordType, Guid recordId, string lockFrom)
        {
            return DataPortal.Fetch<RecordLockEntity>(new CriteriaGetRecordLock(recordType, recordId, lockFrom));
        }

        /// <summary>
        /// Returns the TaskLocks list produced by LockRecordCommand for the project. Whether it can
        /// be null depends on that command.
        /// </summary>
        public static List<RecordLockEntity> GetPPWProjectLocks(Guid projectId)
        {
            var command = LockRecordCommand.Execute(projectId);
            return command.TaskLocks;
        }

        /// <summary>
        /// Selects the lock whose LockedFrom is "PPW", ignoring case, from the same command's
        /// TaskLocks.
        /// </summary>
        public static RecordLockEntity GetPPWRecordLock(Guid projectId)
        {
            var command = LockRecordCommand.Execute(projectId);
            var taskLocks = command.TaskLocks;
            // The null-conditional operator means a null TaskLocks list yields no match instead of
            // throwing.
            var recordLock = taskLocks?.FirstOrDefault(r => r.LockedFrom.Equals("PPW", StringComparison.OrdinalIgnoreCase));

            // Returns a new, unfetched instance instead of null, so callers get an object with
            // empty properties when there is no PPW lock.
            return recordLock ?? new RecordLockEntity();
        }

        /// <summary>
        /// Lock target record
        /// </summary>
        public static RecordLockEntity LockRecord(string recordType, Guid recordId, string description, string lockedFrom)
        {
            // Issues the lock through the command and then re-reads it. The returned LockStatus is
            // therefore computed for the current user and lockedFrom, which tells the caller
            // whether the lock ended up being theirs.
            LockRecordCommand.Execute(recordType, recordId, description, lockedFrom, LockRecordCommandType.General);
            return GetRecordLock(recordType, recordId, lockedFrom);
        }

        /// <summary>
        /// Lock target record
        /// </summary>
        public static RecordLockEntity LockRecord(string recordType, Guid recordId, string description)
        {
            // Same as the overload above with an empty module, so both the command and the re-read
            // use "".
            LockRecordCommand.Execute(recordType, recordId, description, string.Empty, LockRecordCommandType.General);
            return GetRecordLock(recordType, recordId, string.Empty);
        }

        /// <summary>
        /// Lock target tasks
        /// </summary>
        public static List<RecordLockEntity> LockTasks(
            string recordType, Guid recordId, RecordLockModel lockInformation, string lockedFrom, bool discardLocks = false)
        {
            // TaskLocks carries the per-task lock entities the command returns for the supplied
            // RecordLockModel.
            var command = LockRecordCommand.Execute(recordType, recordId, lockInformation, LockRecordCommandType.Tasks, lockedFrom, discardLocks);
            return command.TaskLocks;
        }

        /// <summary>
        /// Lock summary tasks.
        /// </summary>
        public static List<RecordLockEntity> LockSummaryTasks(string recordType, Guid projectId, string lockedFrom)
        {
            // Asks the command to lock the project's summary tasks and returns the resulting task
            // locks.
            var command = LockRecordCommand.Execute(recordType, projectId, LockRecordCommandType.LockSummaryTasks, lockedFrom);
            return command.TaskLocks;
        }

        /// <summary>
        /// Unlock target tasks
        /// </summary>
        public static List<RecordLockEntity> UnlockTasks(
            string recordType, Guid recordId, RecordLockModel lockInformation, string lockedFrom, bool discardLocks = false)
        {
            // Uses the UnlockTasks command type with the same model and module that LockTasks
            // accepts.
            var command = LockRecordCommand.Execute(recordType, recordId, lockInformation, LockRecordCommandType.UnlockTasks, lockedFrom, false);
            return command.TaskLocks;
        }

        /// <summary>
        /// Unlock record
        /// </summary>
        public static void UnLockRecord(string recordType, Guid recordId, string lockedFrom = "", bool discardLock = false)
        {
            // The owner comes from GlobalContext["LoggedInUser"]. If that entry is missing,
            // ToString throws a NullReferenceException, and if it is not a GUID string, the Guid
            // constructor throws a FormatException. Most delete branches only remove rows created
            // by this user.
            var createdBy = new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString());
            DataPortal.Delete<RecordLockEntity>(
                new CriteriaDeleteRecordLock(recordType, recordId, createdBy, lockedFrom, discardLock));
        }

        /// <summary>
        /// Unlock record
        /// </summary>
        public static void UnLockRecords(string recordType, Guid recordId, string taskIds, string lockedFrom = "", bool discardLock = false)
        {
            // Builds the same delete criteria as UnLockRecord, so the result is the same delete.
            var createdBy = new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString());
            DataPortal.Delete<RecordLockEntity>(
                new CriteriaDeleteRecordLock(recordType, recordId, createdBy, lockedFrom, discardLock));
        }

        /// <summary>
        /// Prepares the IdentityField-typed properties before rules run in DataPortal_Create.
        /// </summary>
        protected void InitializeReferenceTypeProperties()
        {
            InitializeIdentityFields();
        }

        /// <summary>
        /// RunLocal makes CSLA run this create on the calling side without a trip through the data
        /// portal server.
        /// </summary>
        [RunLocal]
        protected void DataPortal_Create(SingleCriteria<RecordLockEntity, Guid> criteria)
        {
            InitializeReferenceTypeProperties();
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Copies one RecordLock row into the properties and then computes LockStatus from the
        /// current user, the stored LockedFrom and the requested module in the inLockedFrom column.
        /// All string comparisons are done in lower case.
        /// </summary>
        private void Fetch(CPSafeDataReader reader)
        {
            this.LoadProperty<string>(RecordTypeProperty, reader.GetString(RecordTypeProperty.Name));
            this.LoadProperty<Guid>(RecordIdProperty, reader.GetGuid(RecordIdProperty.Name));
            this.LoadProperty<string>(DescriptionProperty, reader.GetString(DescriptionProperty.Name));
            // The name columns are looked up as CreatedByName and CreatedByAlternateName, which
            // match the aliases in DataPortal_Fetch's SELECT.
            this.LoadProperty<IdentityField<Guid>>(CreatedByProperty, reader.GetIdentityField(CreatedByProperty.Name, CreatedByProperty.Name + "Name", CreatedByProperty.Name + "AlternateName"));
            this.LoadProperty<SmartDate>(CreatedOnProperty, reader.GetSmartDate(CreatedOnProperty.Name));
            this.LoadProperty<string>(LockedFromProperty, reader.GetString(LockedFromProperty.Name));

            // Needs the same GlobalContext entry as UnLockRecord, and fails the same way if it is
            // missing or malformed.
            Guid userID = new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString());
            // This branch handles the current user's own lock. A lock from the "sc" module is sent
            // to the else branch even when the current user owns it, so it is not reported as
            // LockedBySelf.
            if (ReadProperty<IdentityField<Guid>>(CreatedByProperty).Id.Equals(userID) &&
                (reader.GetString(LockedFromProperty.Name).ToLower() != "sc"))  // The selfserve locks can be stolen by oe module.
            {
                // For engagements, an own lock counts as the caller's only when the modules match.
                // For example, stored "PPW" with requested "" gives LockFromOtherApplication,
                // while stored "" with requested "" gives LockedBySelf.
                if (RecordType == "ENI" &&
                    reader.GetString(LockedFromProperty.Name).ToLower() != reader.GetString("inLockedFrom").ToLower())
                {
                    this.LoadProperty<LockStatus>(LockStatusProperty, LockStatus.LockFromOtherApplication);
                }
                else
                {
                    this.LoadProperty<LockStatus>(LockStatusProperty, LockStatus.LockedBySelf);
                }
            }
            else
            {
                // This branch is reached for another user's lock or for the current user's "sc"
                // lock. For requests only, a module mismatch is examined further.
                if (RecordType == "REQ" &&
                    reader.GetString(LockedFromProperty.Name).ToLower() != reader.GetString("inLockedFrom").ToLower())
                {
                    // Example: the current user holds a REQ lock from "SC" and asks with module
                    // "". The modules differ and the owner matches, so the result is
                    // LockFromOtherApplication. With requested "sc", this path is skipped and the
                    // result is LockedByOtherUser.
                    if (ReadProperty<IdentityField<Guid>>(CreatedByProperty).Id.Equals(userID) &&
                        (reader.GetString(LockedFromProperty.Name).ToLower() == "sc"))
                    {
                        this.LoadProperty<LockStatus>(LockStatusProperty, LockStatus.LockFromOtherApplication);
                    }
                    else
                    {
                        this.LoadProperty<LockStatus>(LockStatusProperty, LockStatus.LockedByOtherUser);
                    }

                }
                else
                {
                    // Covers every other record type, plus REQ locks whose module equals the
                    // requested one.
                    this.LoadProperty<LockStatus>(LockStatusProperty, LockStatus.LockedByOtherUser);
                }
            }

        }


        /// <summary>
        /// Loads at most one lock for the type and id. It passes the requested module back out as a
        /// constant column so that Fetch can compare it with the stored one.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetRecordLock criteria)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            var queryString = new StringBuilder();
            // ISNULL turns a NULL LockedFrom into "", so the string comparisons in Fetch and the
            // module checks elsewhere treat NULL and empty as the same.
            queryString.Append("SELECT RL.RecordId, RL.RecordType,RL.Description,RL.CreatedBy,RL.CreatedOn, ISNULL(RL.LockedFrom,'') LockedFrom, ");
            queryString.Append("       CB.Name CreatedByName, ");
            queryString.Append("       CB.AlternateName CreatedByAlternateName, @lockedFrom as inLockedFrom ");
            // NOLOCK reads without shared locks, so the result can include uncommitted rows from
            // other transactions.
            queryString.Append("FROM   RecordLock RL WITH (NOLOCK) ");
            // A LEFT join keeps the lock row even when the creator has no Resources row. In that
            // case the name columns come back NULL.
            queryString.Append("       LEFT OUTER JOIN Resources CB WITH (NOLOCK) ");
            queryString.Append("         ON RL.CreatedBy = CB.ResourceId ");
            queryString.Append("WHERE  RL.RecordType = @RecordType ");
            queryString.Append("       AND RL.RecordId = @RecordId");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, queryString.ToString()))
            {
                db.AddInParameter(cmd, "@RecordType", DbType.String, criteria.RecordType);
                db.AddInParameter(cmd, "@RecordId", DbType.Guid, criteria.RecordId);
                db.AddInParameter(cmd, "@lockedFrom", DbType.String, criteria.LockedFrom);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    // Only the first row is used. The query has no ORDER BY, so if several rows
                    // match, which one is returned is not fixed.
                    if (reader.Read())
                    {
                        Fetch(reader);
                    }
                    else
                    {
                        // With no row, every property is reset and LockStatus becomes NoLock.
                        // RecordId is Guid.Empty and CreatedBy is null.
                        this.LoadProperty<string>(RecordTypeProperty, string.Empty);
                        this.LoadProperty<Guid>(RecordIdProperty, Guid.Empty);
                        this.LoadProperty<string>(DescriptionProperty, string.Empty);
                        this.LoadProperty<IdentityField<Guid>>(CreatedByProperty, null);
                        this.LoadProperty<SmartDate>(CreatedOnProperty, new Nullable<DateTime>());
                        this.LoadProperty<string>(LockedFromProperty, string.Empty);
                        this.LoadProperty<LockStatus>(LockStatusProperty, LockStatus.NoLock);
                    }
                }
            }

            // No business rules are registered, so this evaluates nothing.
            this.BusinessRules.CheckRules();
        }

        /// <summary>
        /// Removes locks for one record together with related child locks, choosing the SQL by
        /// RecordType. Where CreatedBy is filtered, only the calling user's rows are deleted.
        /// Deleting zero rows is not an error.
        /// </summary>
        private void DataPortal_Delete(CriteriaDeleteRecordLock criteria)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder queryString = new StringBuilder();
            switch (criteria.RecordType)
            {
                // A request releases the user's REQ and FSO locks on the id, plus the user's RED
                // locks on that request's demand rows, but only the RED locks with a blank module.
                case "REQ":
                    queryString.Append("DELETE RecordLock ");
                    queryString.Append("WHERE  (RecordType IN ('REQ','FSO') ");
                    queryString.Append("        AND RecordId = @RecordId ");
                    queryString.Append("        AND CreatedBy = @CreatedBy) ");
                    queryString.Append("        OR (RecordType = 'RED' ");
                    queryString.Append("            AND RecordId IN (SELECT rd.RequestDemandId ");
                    queryString.Append("                             FROM   RequestDemand rd ");
                    queryString.Append("                             WHERE  rd.RequestId = @RecordId ) ");
                    queryString.Append("        AND CreatedBy = @CreatedBy AND ISNULL(LockedFrom,'')='' )");
                    break;

                // An opportunity releases the user's lock on the id under the passed type, the
                // user's blank-module OPS locks on its services, and the user's FSA lock on the
                // same id whose module is "OPE".
                case "OPP":
                    queryString.Append("DELETE RecordLock ");
                    queryString.Append("WHERE  (RecordType = @RecordType ");
                    queryString.Append("        AND RecordId = @RecordId ");
                    queryString.Append("        AND CreatedBy = @CreatedBy) ");
                    queryString.Append("        OR (RecordType = 'OPS' ");
                    queryString.Append("            AND RecordId IN (SELECT OpportunityServiceId ");
                    queryString.Append("                             FROM   OpportunityWrkServices ");
                    queryString.Append("                             WHERE  OpportunityId = @RecordId) ");
                    queryString.Append("        AND ISNULL(LockedFrom, '') = '' ");
                    queryString.Append("        AND CreatedBy = @CreatedBy)");

                    queryString.Append("        OR (RecordType = 'FSA' ");
                    queryString.Append("            AND RecordId = @RecordId ");
                    queryString.Append("        AND ISNULL(LockedFrom, '') = 'OPE' ");
                    queryString.Append("        AND CreatedBy = @CreatedBy)");
                    break;

                // An engagement releases the user's lock and the user's PRR locks on its projected
                // resources. Both are filtered by @lockedFrom, so only locks from the given module
                // are removed.
                case "ENI":
                    queryString.Append("DELETE RecordLock ");
                    queryString.Append("WHERE  (RecordType = @RecordType ");
                    queryString.Append("       AND RecordId = @RecordId ");
                    queryString.Append("       AND CreatedBy = @CreatedBy AND ISNULL(LockedFrom,'')=@lockedFrom) ");
                    queryString.Append("        OR (RecordType = 'PRR' ");
                    queryString.Append("            AND RecordId IN (SELECT pr.ProjectedResourceId ");
                    queryString.Append("                             FROM   ProjectedResources pr ");
                    queryString.Append("                             WHERE  pr.EngagementId = @RecordId ) ");
                    queryString.Append("        AND CreatedBy = @CreatedBy AND ISNULL(LockedFrom,'')=@lockedFrom)");
                    break;

                // A project releases the user's PRJ lock and the user's blank-module PRT locks on
                // its team rows.
                case "PRJ":
                    queryString.Append("DELETE RecordLock ");
                    queryString.Append("WHERE  (RecordType = 'PRJ' ");
                    queryString.Append("       AND RecordId = @RecordId ");
                    queryString.Append("       AND CreatedBy = @CreatedBy) ");
                    queryString.Append("        OR (RecordType = 'PRT' ");
                    queryString.Append("            AND RecordId IN (SELECT pt.ProjectTeamId ");
                    queryString.Append("                             FROM   ProjectTeam pt WITH (NOLOCk) ");
                    queryString.Append("                             WHERE  pt.ProjectId = @RecordId ) ");
                    queryString.Append("        AND CreatedBy = @CreatedBy AND ISNULL(LockedFrom,'')='' )");
                    break;

                case "PPW":
                    // DiscardLock runs a multi-statement batch that, for this project, clears
                    // other users' PPW locks and every MSP, PRJ, TSK, ASG and PRT lock regardless
                    // of owner.
                    if (criteria.DiscardLock)
                    {
                        //Discard PPW locks to avoid resource concurrent issue when start a PPW thread.
                        queryString.Append("DELETE RecordLock ");
                        queryString.Append("WHERE  RecordType = 'PPW' ");
                        // The caller's own PPW lock is kept, because only rows with a different
                        // CreatedBy are deleted.
                        queryString.Append("       AND RecordId = @RecordId AND CreatedBy <> @CreatedBy; ");
                        queryString.Append("DELETE RecordLock ");
                        queryString.Append("WHERE  RecordType = 'MSP' ");
                        queryString.Append("       AND RecordId = @RecordId; ");
                        queryString.Append("DELETE RecordLock ");
                        queryString.Append("WHERE  RecordType = 'PRJ' ");
                        queryString.Append("       AND RecordId = @RecordId; ");
                        // TSK and ASG locks are found by joining the lock's RecordId to the
                        // project's tasks and assignments.
                        queryString.Append("DELETE RecordLock ");
                        queryString.Append("FROM RecordLock rl ");
                        queryString.Append("INNER JOIN Tasks t WITH (NOLOCK) ON t.TaskId = rl.RecordId ");
                        queryString.Append("WHERE  RecordType = 'TSK' ");
                        queryString.Append("AND t.ProjectId = @RecordId; ");
                        queryString.Append("DELETE RecordLock ");
                        queryString.Append("FROM RecordLock rl ");
                        queryString.Append("INNER JOIN TaskAssignment ta WITH (NOLOCK) ON ta.TaskAssignmentId = rl.RecordId ");
                        queryString.Append("WHERE  RecordType = 'ASG' ");
                        queryString.Append("AND ta.ProjectId = @RecordId; ");
                        queryString.Append("DELETE RecordLock ");
                        queryString.Append("WHERE RecordId IN (SELECT pt.ProjectTeamId FROM ProjectTeam pt WITH (NOLOCK) WHERE pt.ProjectId = @RecordId) ");
                        queryString.Append("AND RecordType = 'PRT'; ");
                    }
                    else
                    {
                        //Release the task and team locks of the current user, then the worksheet lock.
                        queryString.Append("DELETE RecordLock ");
                        // Without DiscardLock, only the caller's TSK and PRT locks from the given
                        // module are removed, and after them the worksheet lock itself.
                        queryString.Append("FROM RecordLock rl ");
                        queryString.Append("INNER JOIN Tasks t WITH (NOLOCK) ON t.TaskId = rl.RecordId ");
                        queryString.Append("WHERE  RecordType = 'TSK' ");
                        queryString.Append("AND t.ProjectId = @RecordId ");
                        queryString.Append("AND ISNULL(rl.LockedFrom,'') = @lockedFrom ");
                        queryString.Append("AND rl.CreatedBy = @CreatedBy;");
                        queryString.Append("DELETE RecordLock ");
                        queryString.Append("WHERE RecordId IN (SELECT pt.ProjectTeamId FROM ProjectTeam pt WITH (NOLOCK) WHERE pt.ProjectId = @RecordId) ");
                        queryString.Append("AND RecordType = 'PRT' ");
                        queryString.Append("AND ISNULL(LockedFrom,'') = @lockedFrom ");
                        queryString.Append("AND CreatedBy = @CreatedBy;");
                        queryString.Append("DELETE RecordLock ");
                        // @RecordType is "PPW" here, so this statement removes the caller's
                        // worksheet lock on the project.
                        queryString.Append("WHERE  RecordType = @RecordType ");
                        queryString.Append("       AND RecordId = @RecordId ");

                        // A blank module matches rows with a NULL or empty LockedFrom, and any
                        // other module must match exactly.
                        if (!String.IsNullOrEmpty(criteria.LockedFrom))
                        {
                            queryString.Append("       AND CreatedBy = @CreatedBy AND ISNULL(LockedFrom,'') = @lockedFrom ");
                        }
                        else
                        {
                            queryString.Append("       AND CreatedBy = @CreatedBy AND ISNULL(LockedFrom,'') = '' ");
                        }
                    }
                    break;

                // Any other type deletes the caller's single lock on the id. The module filter
                // uses "" when LockedFrom is blank or the type is TSKPW, and @lockedFrom
                // otherwise.
                default:
                    queryString.Append("DELETE RecordLock ");
                    queryString.Append("WHERE  RecordType = @RecordType ");
                    queryString.Append("       AND RecordId = @RecordId ");

                    if (String.IsNullOrWhiteSpace(criteria.LockedFrom) ||
                        String.Compare(criteria.RecordType, "TSKPW", StringComparison.OrdinalIgnoreCase) == 0)
                    {
                        queryString.Append("       AND CreatedBy = @CreatedBy AND ISNULL(LockedFrom,'')='' ");
                    }
                    else
                    {
                        queryString.Append("       AND CreatedBy = @CreatedBy AND ISNULL(LockedFrom,'')=@lockedFrom ");
                    }

                    // TSKPW is rewritten after the SQL is built but before parameters are bound. A
                    // TSKPW unlock therefore deletes the caller's TSK row with a blank module. For
                    // example, type "tskpw" binds @RecordType as "TSK".
                    if (String.Compare(criteria.RecordType, "TSKPW", StringComparison.OrdinalIgnoreCase) == 0)
                    {
                        criteria.RecordType = "TSK";
                    }

                    break;
            }

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, queryString.ToString()))
            {
                // Binds the possibly rewritten RecordType from the criteria.
                db.AddInParameter(cmd, "@RecordType", DbType.String, criteria.RecordType);
                db.AddInParameter(cmd, "@RecordId", DbType.Guid, criteria.RecordId);
                db.AddInParameter(cmd, "@CreatedBy", DbType.Guid, criteria.CreatedBy);

                // @lockedFrom is bound only for engagements, worksheets or a non-blank module.
                // Branches that reference it in SQL rely on one of these holding.
                if (criteria.RecordType == "ENI" || criteria.RecordType == "PPW"
                        || !string.IsNullOrWhiteSpace(criteria.LockedFrom))
                    db.AddInParameter(cmd, "@lockedFrom", DbType.String, criteria.LockedFrom);

                // The whole batch runs in one ExecuteNonQuery call, including the several DELETE
                // statements of the PPW discard path.
                db.ExecuteNonQuery(cmd);
            }

        }

        #endregion


        #region Check Lock
        /// <summary>
        /// True when any RED lock on one of the request's demand rows is held by another user or
        /// carries a module. The caller's own blank-module demand locks do not count.
        /// </summary>
        public static bool IsRequestDemandLocked(Guid requestId, Guid userId)
        {
            bool returnValue = false;

            SqlDatabase db = CPUtilities.CreateDatabase();
            var queryString = new StringBuilder();
            queryString.Append("SELECT RL.RecordId ");
            queryString.Append("FROM   RecordLock RL WITH (NOLOCK) ");
            queryString.Append("INNER JOIN RequestDemand RD WITH (NOLOCK) ON RD.RequestDemandId = RL.RecordId AND rd.RequestId = @RecordId ");
            // A row with a non-blank LockedFrom matches even when CreatedBy equals @userId.
            queryString.Append("WHERE  RL.RecordType = 'RED' AND (ISNULL(RL.LockedFrom,'') <> '' OR RL.CreatedBy <> @userId ) ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, queryString.ToString()))
            {
                db.AddInParameter(cmd, "@userId", DbType.Guid, userId);
                db.AddInParameter(cmd, "@RecordId", DbType.Guid, requestId);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    if (reader.Read())
                    {
                        returnValue = true;
                    }
                }
            }
            return returnValue;
        }

        /// <summary>
        /// True when a PRR lock on any of the engagement's projected resources has a different
        /// module from lockedFrom or a different owner from userId.
        /// </summary>
        public static bool IsProjectedResourceLocked(Guid engagementId, Guid userId, string lockedFrom)
        {
            bool returnValue = false;

            SqlDatabase db = CPUtilities.CreateDatabase();
            var queryString = new StringBuilder();
            queryString.Append("SELECT RL.RecordId ");
            queryString.Append("FROM   RecordLock RL WITH (NOLOCK) ");
            queryString.Append("INNER JOIN ProjectedResources PR WITH (NOLOCK) ON PR.ProjectedResourceId = RL.RecordId AND PR.EngagementId = @RecordId ");
            // ISNULL makes a NULL stored module equal "", so passing "" matches blank-module
            // locks.
            queryString.Append("WHERE  RL.RecordType = 'PRR' AND (ISNULL(RL.LockedFrom,'') <> @lockedFrom OR RL.CreatedBy <> @userId ) ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, queryString.ToString()))
            {
                db.AddInParameter(cmd, "@userId", DbType.Guid, userId);
                db.AddInParameter(cmd, "@RecordId", DbType.Guid, engagementId);
                db.AddInParameter(cmd, "@lockedFrom", DbType.String, lockedFrom);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    if (reader.Read())
                    {
                        returnValue = true;
                    }
                }
            }
            return returnValue;
        }

        /// <summary>
        /// Returns true if any of the UNION branches yields a row. An exception is logged and
        /// leaves the result false.
        /// </summary>
        public static bool IsProjectLocked(Guid projectId, Guid resourceId)
        {
            bool returnValue = false;

            SqlDatabase db = CPUtilities.CreateDatabase();
            try
            {
                var queryString = new StringBuilder(256);
                queryString.Append(" SELECT RL.RecordId ");
                queryString.Append(" FROM   RecordLock RL WITH (NOLOCK) ");
                // Only another user's worksheet lock counts, so the caller's own PPW lock does not
                // make the project locked.
                queryString.Append(" WHERE  RL.RecordType = 'PPW' AND rl.RecordId = @ProjectId AND rl.CreatedBy <> @ResourceId ");
                queryString.Append(" UNION ");
                queryString.Append(" SELECT RL.RecordId ");
                queryString.Append(" FROM   RecordLock RL WITH (NOLOCK) ");
                // Any MSP lock on the project counts, whoever holds it.
                queryString.Append(" WHERE  RL.RecordType = 'MSP' AND rl.RecordId = @ProjectId ");
                queryString.Append(" UNION ");
                // A project linked through a non-NULL, non-zero MSP_ProjectId is treated as locked
                // even with no lock row.
                queryString.Append(" SELECT @ProjectId ");
                queryString.Append(" FROM   Project p WITH (NOLOCK) ");
                queryString.Append(" WHERE  p.ProjectId = @ProjectId AND ISNULL(p.MSP_ProjectId, 0) != 0 ");
                queryString.Append(" UNION ");
                // Any TSK or ASG lock in the project counts, including the caller's own.
                queryString.Append(" SELECT rl.RecordId  ");
                queryString.Append(" FROM   RecordLock rl WITH (NOLOCK)  ");
                queryString.Append(" INNER JOIN Tasks t WITH (NOLOCK) ON t.TaskId = rl.RecordId ");
                queryString.Append(" WHERE rl.RecordType ='TSK' AND t.ProjectId =  @ProjectId ");
                queryString.Append(" UNION ");
                queryString.Append(" SELECT rl.RecordId  ");
                queryString.Append(" FROM   RecordLock rl WITH (NOLOCK)  ");
                queryString.Append(" INNER JOIN TaskAssignment ta WITH (NOLOCK) ON ta.TaskAssignmentId = rl.RecordId ");
                queryString.Append(" WHERE rl.RecordType ='ASG' AND ta.ProjectId =  @ProjectId ");

                using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, queryString.ToString()))
                {
                    db.AddInParameter(cmd, "@ProjectId", DbType.Guid, projectId);
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);
                    using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                    {
                        if (reader.Read())
                        {
                            returnValue = true;
                        }
                    }
                }
            }
            catch (Exception err)
            {
                // Errors are logged to the event log and swallowed, so a failed query reports
                // false, which callers read as not locked.
                Utility.RaiseErrorToEventLog(Utility.CPEventSource.RalteTra, EventLogEntryType.Error, err);
            }
            finally
            {
                db = null;
            }

            return returnValue;
        }

        /// <summary>
        /// The result is the negation of dbo.F_IsSummaryTaskAvailable. A null scalar becomes false
        /// in Convert.ToBoolean and so yields true. A DBNull result makes Convert.ToBoolean throw,
        /// which is caught and leaves false.
        /// </summary>
        public static bool IsSummaryTasksLocked(Guid projectId, Guid resourceId)
        {
            bool returnValue = false;

            SqlDatabase db = CPUtilities.CreateDatabase();
            try
            {
                using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, "SELECT dbo.F_IsSummaryTaskAvailable(@ProjectId, @ResourceId)"))
                {
                    db.AddInParameter(cmd, "@ProjectId", DbType.Guid, projectId);
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);
                    if (cmd != null)
                    {
                        returnValue = !Convert.ToBoolean(db.ExecuteScalar(cmd));
                    }
                }
            }
            catch (Exception err)
            {
                Utility.RaiseErrorToEventLog(Utility.CPEventSource.RalteTra, EventLogEntryType.Error, err);
            }
            finally
            {
                db = null;
            }

            return returnValue;
        }

        /// <summary>
        /// Returns the boolean from dbo.F_IsPPWLockAcquired for the project and resource. An
        /// exception is logged and leaves false.
        /// </summary>
        public static bool IsPPWLockAcquired(Guid projectId, Guid resourceId)
        {
            bool returnValue = false;

            SqlDatabase db = CPUtilities.CreateDatabase();
            try
            {
                using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, "SELECT dbo.F_IsPPWLockAcquired(@ProjectId, @ResourceId)"))
                {
                    db.AddInParameter(cmd, "@ProjectId", DbType.Guid, projectId);
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);
                    if (cmd != null)
                    {
                        returnValue = Convert.ToBoolean(db.ExecuteScalar(cmd));
                    }
                }
            }
            catch (Exception err)
            {
                Utility.RaiseErrorToEventLog(Utility.CPEventSource.RalteTra, EventLogEntryType.Error, err);
            }
            finally
            {
                db = null;
            }

            return returnValue;
        }

        /// <summary>
        /// Check whether project or tasks are locked, this method filter the tasks that will be edit at this transaction.
        /// </summary>
        /// <param name="projectId">Project Id</param>
        /// <param name="resourceId">Editor Id</param>
        /// <param name="taskIds">task Id collection</param>
        public static bool IsProjectOrTasksLocked(Guid projectId, Guid resourceId, List<Guid> taskIds)
        {
            // Unlike IsProjectLocked, any PPW lock counts here, including the caller's. Task locks
            // are counted only for the listed task ids.
            bool returnValue = false;

            SqlDatabase db = CPUtilities.CreateDatabase();
            // Turns the id list into a quoted SQL list. For example, ids a and b become 'a', 'b'
            // using Guid.ToString's hyphenated form. A null list throws here, before the try
            // block.
            string taskList = $"'{string.Join(",", taskIds).Replace(",", "', '")}'";
            try
            {
                var queryString = new StringBuilder(256);
                queryString.Append(" SELECT RL.RecordId ");
                queryString.Append(" FROM   RecordLock RL WITH (NOLOCK) ");
                queryString.Append(" WHERE  RL.RecordType = 'PPW' AND rl.RecordId = @ProjectId ");
                queryString.Append(" UNION ");
                queryString.Append(" SELECT rl.RecordId  ");
                queryString.Append(" FROM   RecordLock rl WITH (NOLOCK)  ");
                queryString.Append(" INNER JOIN Tasks t WITH (NOLOCK) ON t.TaskId = rl.RecordId ");
                queryString.Append(" WHERE rl.RecordType ='TSK' AND t.ProjectId =  @ProjectId ");
                // The caller's own task lock is ignored only when its LockedFrom is exactly "PPW".
                // A NULL LockedFrom makes the <> comparison unknown, so such a row is not counted.
                queryString.Append("        AND (rl.CreatedBy <> @ResourceId ");
                queryString.Append("            OR rl.LockedFrom <> 'PPW') ");
                // The list is spliced into the SQL text rather than passed as a parameter.
                queryString.Append($"        AND t.TaskId IN ( {taskList} ) ");

                using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, queryString.ToString()))
                {
                    db.AddInParameter(cmd, "@ProjectId", DbType.Guid, projectId);
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);
                    using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                    {
                        if (reader.Read())
                        {
                            returnValue = true;
                        }
                    }
                }
            }
            catch (Exception err)
            {
                Utility.RaiseErrorToEventLog(Utility.CPEventSource.RalteTra, EventLogEntryType.Error, err);
            }
            finally
            {
                db = null;
            }

            return returnValue;

        }

        /// <summary>
        /// Check whether the project or its tasks are linked to MSP.
        /// </summary>
        public static bool IsProjectLinkedToMSP(Guid projectId)
        {
            // Returns true for an MSP lock on the project, a task lock whose module is "MSP", or a
            // non-NULL MSP_ProjectId.
            var returnValue = false;

            var db = CPUtilities.CreateDatabase();
            try
            {
                var queryString = new StringBuilder(256);
                queryString.Append(" SELECT rl.RecordId ");
                queryString.Append(" FROM   RecordLock rl WITH (NOLOCK) ");
                queryString.Append(" WHERE  rl.RecordType = 'MSP' AND rl.RecordId = @ProjectId ");
                queryString.Append(" UNION ");
                queryString.Append(" SELECT rl.RecordId  ");
                queryString.Append(" FROM   RecordLock rl WITH (NOLOCK)  ");
                queryString.Append(" INNER JOIN Tasks t WITH (NOLOCK) ON t.TaskId = rl.RecordId ");
                queryString.Append(" WHERE rl.RecordType ='TSK' AND t.ProjectId =  @ProjectId AND rl.LockedFrom = 'MSP' ");
                queryString.Append(" UNION ");
                queryString.Append(" SELECT @ProjectId ");
                queryString.Append(" FROM   Project p WITH (NOLOCK) ");
                // This check is IS NOT NULL, so an MSP_ProjectId of 0 counts as linked here,
                // whereas IsProjectLocked treats 0 as unlinked.
                queryString.Append(" WHERE  p.ProjectId = @ProjectId AND p.MSP_ProjectId IS NOT NULL ");

                using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, queryString.ToString()))
                {
                    db.AddInParameter(cmd, "@ProjectId", DbType.Guid, projectId);
                    using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                    {
                        if (reader.Read())
                        {
                            returnValue = true;
                        }
                    }
                }
            }
            catch (Exception err)
            {
                Utility.RaiseErrorToEventLog(Utility.CPEventSource.RalteTra, EventLogEntryType.Error, err);
            }
            finally
            {
                db = null;
            }

            return returnValue;

        }

        /// <summary>
        /// True when the resource appears in ManageMember or CoManageMember for the project.
        /// </summary>
        public static bool IsProjectManagerOrEditor(Guid projectId, Guid resourceId)
        {
            bool returnValue = false;

            SqlDatabase db = CPUtilities.CreateDatabase();
            try
            {
                var queryString = new StringBuilder(256);
                queryString.Append(" SELECT ProjectId ");
                queryString.Append(" FROM   ManageMember WITH (NOLOCK) ");
                queryString.Append(" WHERE  ProjectId = @ProjectId AND ResourceId = @ResourceId ");
                queryString.Append(" UNION ");
                queryString.Append(" SELECT ProjectId ");
                queryString.Append(" FROM   CoManageMember WITH (NOLOCK) ");
                queryString.Append(" WHERE  ProjectId = @ProjectId AND ResourceId = @ResourceId ");

                using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, queryString.ToString()))
                {
                    db.AddInParameter(cmd, "@ProjectId", DbType.Guid, projectId);
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);
                    // ExecuteScalar returns the first column of the first row, or null when the
                    // UNION yields no rows, so any match gives true.
                    if (cmd != null && db.ExecuteScalar(cmd) != null)
                    {
                        returnValue = true;
                    }
                }
            }
            catch (Exception err)
            {
                Utility.RaiseErrorToEventLog(Utility.CPEventSource.RalteTra, EventLogEntryType.Error, err);
            }
            finally
            {
                db = null;
            }

            return returnValue;

        }

        /// <summary>
        /// True when the resource manages or co-manages the project, or else holds the MTK feature
        /// and is assigned to a task in the project that has at least one subtask.
        /// </summary>
        public static bool CouldUserLockProject(Guid projectId, Guid resourceId)
        {
            bool returnValue = false;

            SqlDatabase db = CPUtilities.CreateDatabase();
            try
            {
                var queryString = new StringBuilder(1000);
                // The table variable collects a marker row from whichever check succeeds, and the
                // final SELECT returns it.
                queryString.Append(" DECLARE @T TABLE (CNT   TINYINT) ");
                queryString.Append("INSERT INTO @T(CNT) ");
                queryString.Append("SELECT 1  FROM   ManageMember WITH (NOLOCK) WHERE  ProjectId = @ProjectId AND ResourceId = @ResourceId ");
                queryString.Append("UNION ");
                queryString.Append("SELECT 1 FROM   CoManageMember WITH (NOLOCK) WHERE  ProjectId = @ProjectId AND ResourceId = @ResourceId ");
                // The feature and task checks run only when neither membership table returned a
                // row.
                queryString.Append("IF NOT EXISTS(SELECT TOP  1 1 FROM @t) ");
                queryString.Append("BEGIN ");
                queryString.Append("IF (SELECT dbo.F_FindResourceFeature(@ResourceId,'MTK'))=0x1 ");
                queryString.Append("INSERT INTO @T(CNT) ");
                queryString.Append("SELECT TOP 1 1 FROM Tasks t  WITH (NOLOCK) ");
                queryString.Append("INNER JOIN  Tasks t2 WITH (NOLOCK) ON t.ProjectId=@ProjectId AND t.Deleted=0x0 AND t2.ProjectId =@ProjectId AND (t2.Deleted=0x0  OR  t2.Draft=0x1) ");
                // A task t qualifies when another row t2's wbs starts with t's wbs plus a dot. For
                // example, "1.2" matches "1.2.3" because LEFT of 4 gives "1.2.", but it does not
                // match "1.20". The assignment of t to the resource must not be deleted.
                queryString.Append("AND t.wbs+ N'.'=LEFT(t2.wbs,LEN(t.wbs) +1) WHERE EXISTS(SELECT TOP 1 1 FROM TaskAssignment ta WITH (NOLOCK) WHERE t.TaskId=ta.TaskId AND ta.ResourceId=@ResourceId AND ta.Deleted=0x0) ");
                queryString.Append("END ");
                queryString.Append("SELECT * FROM @T ");
                using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, queryString.ToString()))
                {
                    db.AddInParameter(cmd, "@ProjectId", DbType.Guid, projectId);
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);
                    // Any row left in @T makes ExecuteScalar non-null and the result true.
                    if (cmd != null && db.ExecuteScalar(cmd) != null)
                    {
                        returnValue = true;
                    }
                }
            }
            catch (Exception err)
            {
                Utility.RaiseErrorToEventLog(Utility.CPEventSource.RalteTra, EventLogEntryType.Error, err);
            }
            finally
            {
                db = null;
            }

            return returnValue;

        }

        /// <summary>
        /// True only for the resource's own ENI lock with a blank module. Locks the resource took
        /// from a named module do not count.
        /// </summary>
        public static bool IsEngagementLockedByMe(Guid engagementId, Guid resourceId)
        {
            bool returnValue = false;
            try
            {
                // The connection is created inside the try block, so a failure to create it is
                // also logged and returns false.
                var db = CPUtilities.CreateDatabase();
                var queryString = new StringBuilder(256);
                queryString.Append(" SELECT RL.RecordId ");
                queryString.Append(" FROM   RecordLock RL WITH (NOLOCK) ");
                queryString.Append(" WHERE  RL.RecordType = 'ENI' AND rl.RecordId = @EngagementId AND rl.CreatedBy = @ResourceId AND ISNULL(LockedFrom, '') = ''");

                using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, queryString.ToString()))
                {
                    db.AddInParameter(cmd, "@EngagementId", DbType.Guid, engagementId);
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, resourceId);
                    using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                    {
                        if (reader.Read())
                        {
                            returnValue = true;
                        }
                    }
                }
            }
            catch (Exception err)
            {
                Utility.RaiseErrorToEventLog(Utility.CPEventSource.RalteTra, EventLogEntryType.Error, err);
            }

            return returnValue;
        }

        #endregion

        #endregion

        #region Criteria

        /// <summary>
        /// Carries the type, id and requested module through DataPortal.Fetch to DataPortal_Fetch.
        /// It is serializable so it can cross the data portal.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetRecordLock : CPCriteriaBase<CriteriaGetRecordLock>
        {
            public static readonly PropertyInfo<string> RecordTypeProperty = RegisterProperty<string>(c => c.RecordType);
            internal string RecordType
            {
                get { return ReadProperty<string>(RecordTypeProperty); }
                set { LoadProperty<string>(RecordTypeProperty, value); }
            }

            public static readonly PropertyInfo<Guid> RecordIdProperty = RegisterProperty<Guid>(c => c.RecordId);
            internal Guid RecordId
            {
                get { return ReadProperty<Guid>(RecordIdProperty); }
                set { LoadProperty<Guid>(RecordIdProperty, value); }
            }

            public static readonly PropertyInfo<string> LockedFromProperty = RegisterProperty<string>(c => c.LockedFrom);
            /// <summary>
            /// Requested module. It is echoed back as inLockedFrom and does not filter the rows
            /// read.
            /// </summary>
            internal string LockedFrom
            {
                get { return ReadProperty<string>(LockedFromProperty); }
                set { LoadProperty<string>(LockedFromProperty, value); }
            }


            /// <summary>
            /// Parameterless constructor alongside the initializing constructor below.
            /// </summary>
            internal CriteriaGetRecordLock() { }

            internal CriteriaGetRecordLock(string recordType, Guid recordId, string lockedFrom)
            {
                this.RecordType = recordType;
                this.RecordId = recordId;
                this.LockedFrom = lockedFrom;
            }
        }

        /// <summary>
        /// Carries everything DataPortal_Delete needs. The owner is filled in by the static unlock
        /// methods from the logged-in user.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaDeleteRecordLock : CPCriteriaBase<CriteriaDeleteRecordLock>
        {
            public static readonly PropertyInfo<string> RecordTypeProperty = RegisterProperty<string>(c => c.RecordType);
            /// <summary>
            /// Has a setter because DataPortal_Delete rewrites TSKPW to TSK before binding
            /// parameters.
            /// </summary>
            internal string RecordType
            {
                get { return ReadProperty<string>(RecordTypeProperty); }
                set { LoadProperty<string>(RecordTypeProperty, value); }
            }

            public static readonly PropertyInfo<Guid> RecordIdProperty = RegisterProperty<Guid>(c => c.RecordId);
            internal Guid RecordId
            {
                get { return ReadProperty<Guid>(RecordIdProperty); }
                set { LoadProperty<Guid>(RecordIdProperty, value); }
            }

            public static readonly PropertyInfo<string> LockedFromProperty = RegisterProperty<string>(c => c.LockedFrom);
            internal string LockedFrom
            {
                get { return ReadProperty<string>(LockedFromProperty); }
                set { LoadProperty<string>(LockedFromProperty, value); }
            }

            public static readonly PropertyInfo<Guid> CreatedByProperty = RegisterProperty<Guid>(c => c.CreatedBy);
            internal Guid CreatedBy
            {
                get { return ReadProperty<Guid>(CreatedByProperty); }
                set { LoadProperty(CreatedByProperty, value); }
            }

            public static readonly PropertyInfo<bool> DiscardLockProperty = RegisterProperty<bool>(c => c.DiscardLock);
            /// <summary>
            /// Selects the PPW batch that clears every lock on the project instead of just the
            /// caller's own.
            /// </summary>
            internal bool DiscardLock
            {
                get { return ReadProperty(DiscardLockProperty); }
                set { LoadProperty<bool>(DiscardLockProperty, value); }
            }

            internal CriteriaDeleteRecordLock() { }

            /// <summary>
            /// Values are stored as given. Null or blank module strings are interpreted later by
            /// DataPortal_Delete.
            /// </summary>
            internal CriteriaDeleteRecordLock(string recordType, Guid recordId, Guid createdBy, string lockedFrom, bool discardLock)
            {
                RecordType = recordType;
                RecordId = recordId;
                CreatedBy = createdBy;
                LockedFrom = lockedFrom;
                DiscardLock = discardLock;
            }
        }

        #endregion
    }
}
