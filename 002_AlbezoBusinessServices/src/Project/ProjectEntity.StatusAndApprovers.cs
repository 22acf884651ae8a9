/*
 * Persists project-level changes and answers approver and task lookups for the partial
 * ProjectEntity class. The private helpers each take the caller's DbTransaction, build one command
 * bound to that transaction's connection, and run inline SQL or a stored procedure keyed by
 * ProjectId and the audit properties. Several helpers cascade a setting to every other non-deleted
 * project whose OBS text contains this project's id string. ProcessTaskAssignmentStatusing
 * compares the stored project type with the in-memory one, so it only has an effect while the row
 * still holds the old type. The static helpers open their own connections and run outside any
 * transaction.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Text;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.BusinessServices.Resource;
using Albezo.BusinessServices.Timesheet;
using Albezo.BusinessServices.Customer;
using Albezo.BusinessServices.Engagement;
using Albezo.BusinessServices.Material;
using Albezo.BusinessServices.Expense;
using Albezo.BusinessServices.Task;

using BO = Albezo.CommonServices.BO;
using DF = Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Data;

namespace Albezo.BusinessServices.Project
{
    /// <summary>
    /// Albezo system object
    /// </summary>
    public partial class ProjectEntity : BO.CPBusinessBase<ProjectEntity>, BO.IPNDMetadata
    {
        #region Fields

        #endregion //Fields

        #region Properties

        #endregion //Properties

        #region Business Methods

        /// <summary>
        /// Compares the project type stored in the database with the in-memory ProjectType and
        /// flips StatusNotRequired on all of the project's tasks and task assignments when the type
        /// moves between "SR" and "SN". The transaction supplies the connection, so it must already
        /// be open.
        /// </summary>
        private void ProcessTaskAssignmentStatusing(DbTransaction tx)
        {
            // Holds the stored project type; the initial "SR" is always overwritten by the read
            // below or abandoned by the throw.
            string newPT = "SR";

            //Change UpdatedOn ProjectType
            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder SQL = new StringBuilder();
            // ISNULL turns a NULL type into an empty string, which matches neither branch below,
            // so nothing is updated.
            SQL.Append("SELECT  ISNULL(projecttype, '') projecttype ");
            SQL.Append("FROM     dbo.Project WITH (NOLOCK) ");
            SQL.Append("WHERE   ProjectId = @ProjectId ");
            DbCommand dc = CPUtilities.GetSqlStringCommand(db, SQL.ToString());
            dc.Connection = tx.Connection;
            db.AddInParameter(dc, "@ProjectId", DbType.Guid, ReadProperty(ProjectIdProperty));

            using (BO.Data.CPSafeDataReader sdr = new BO.Data.CPSafeDataReader(db.ExecuteReader(dc)))
            {
                dc.Dispose();
                if (sdr.Read())
                {
                    newPT = sdr.GetString("projecttype");
                }
                else
                {
                    // No row for this ProjectId means the project is not in the database, so the
                    // method stops here before any update runs.
                    throw new BO.RecordNotFoundException();
                }
            }

            //Set all the child Task and TaskAssignment for SR->SN Or SN->SR
            if (newPT == "SR" && ReadProperty(ProjectTypeProperty).Id == "SN")
            {
                // Stored "SR" changing to in-memory "SN": marks every task and task assignment of
                // the project as not requiring status. This runs regardless of
                // ChangeAllChildrenForStatusing.
                SQL = new StringBuilder();
                SQL.Append("UPDATE  dbo.Tasks ");
                SQL.Append("SET     StatusNotRequired = 1 ");
                SQL.Append("WHERE   ProjectId = @ProjectId ");
                SQL.Append("UPDATE  dbo.TaskAssignment ");
                SQL.Append("SET     StatusNotRequired = 1 ");
                // The batch holds two statements, so each gets its own parameter name bound to the
                // same ProjectId value.
                SQL.Append("WHERE   ProjectId = @ProjectId1 ");

                using (dc = CPUtilities.GetSqlStringCommand(db, SQL.ToString()))
                {
                    dc.Connection = tx.Connection;
                    dc.Transaction = tx;
                    db.AddInParameter(dc, "@ProjectId", DbType.Guid, ReadProperty(ProjectIdProperty));
                    db.AddInParameter(dc, "@ProjectId1", DbType.Guid, ReadProperty(ProjectIdProperty));
                    dc.ExecuteNonQuery();
                }
            }
            else if (newPT == "SN" && ReadProperty(ProjectTypeProperty).Id == "SR" && ReadProperty(ChangeAllChildrenForStatusingProperty))
            {
                // Stored "SN" changing to "SR" clears StatusNotRequired only when
                // ChangeAllChildrenForStatusing is set; without it, the children keep their
                // current flags.
                SQL = new StringBuilder();
                SQL.Append("UPDATE  dbo.Tasks ");
                SQL.Append("SET     StatusNotRequired = 0 ");
                SQL.Append("WHERE   ProjectId = @ProjectId ");
                SQL.Append("UPDATE  dbo.TaskAssignment ");
                SQL.Append("SET     StatusNotRequired = 0 ");
                SQL.Append("WHERE   ProjectId = @ProjectId1 ");

                using (dc = CPUtilities.GetSqlStringCommand(db, SQL.ToString()))
                {
                    dc.Connection = tx.Connection;
                    dc.Transaction = tx;
                    db.AddInParameter(dc, "@ProjectId", DbType.Guid, ReadProperty(ProjectIdProperty));
                    db.AddInParameter(dc, "@ProjectId1", DbType.Guid, ReadProperty(ProjectIdProperty));
                    dc.ExecuteNonQuery();
                }
            }
        }

        /// <summary>
        /// Sets DisplaySubProject = 1 on every other non-deleted project whose OBS text contains
        /// this project's id, and stamps UpdatedOn and UpdatedBy on those rows.
        /// </summary>
        private void UpdateDisplaySubProjects(DbTransaction tx)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder SQL = new StringBuilder();
            SQL.Append("UPDATE  dbo.Project ");
            SQL.Append("SET     DisplaySubProject = 1 ");
            SQL.Append("       ,UpdatedOn = GetDate() ");
            SQL.Append("       ,UpdatedBy = @UpdatedBy ");
            SQL.Append("WHERE   ProjectId In ");
            SQL.Append("       (SELECT   ProjectId FROM Project  WITH (NOLOCK) ");
            // The LIKE pattern needs the id as text, so @ProjectId is bound as a string. For
            // example, a project whose OBS contains this id anywhere in its text is selected.
            SQL.Append("        WHERE OBS LIKE '%' + @ProjectId + '%' ");
            // Excludes this project itself, whose own OBS would otherwise match its own id.
            SQL.Append("        AND ProjectId != @ProjectId2 AND Deleted = 0) ");

            using (DbCommand dc = CPUtilities.GetSqlStringCommand(db, SQL.ToString()))
            {
                dc.Connection = tx.Connection;
                dc.Transaction = tx;
                db.AddInParameter(dc, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                db.AddInParameter(dc, "@ProjectId", DbType.String, ReadProperty(ProjectIdProperty).ToString());
                // The same id is bound again as a Guid for the inequality test against the
                // ProjectId column.
                db.AddInParameter(dc, "@ProjectId2", DbType.Guid, ReadProperty(ProjectIdProperty));
                dc.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Hands the project's status code and the updating resource to the UpdateProjectStatus
        /// stored procedure within the caller's transaction.
        /// </summary>
        private void UpdateProjectStatus(DbTransaction tx)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            using (DbCommand dc = CPUtilities.GetStoredProcCommand(db, "UpdateProjectStatus"))
            {
                dc.Connection = tx.Connection;
                dc.Transaction = tx;
                db.AddInParameter(dc, "@ProjectId", DbType.Guid, ReadProperty(ProjectIdProperty));
                db.AddInParameter(dc, "@ProjectStatus", DbType.String, ReadProperty(ProjectStatusProperty).Id);
                db.AddInParameter(dc, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).Id);
                dc.ExecuteNonQuery();
            }
        }

        private void LockTasks(DbTransaction tx)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            using (DbCommand dc = CPUtilities.GetStoredProcCommand(db, "SetLockAllTask"))
            {
                dc.Connection = tx.Connection;
                dc.Transaction = tx;
                db.AddInParameter(dc, "@locked", DbType.Boolean, true);
                db.AddInParameter(dc, "@ResourceId", DbType.Guid, ReadProperty(UpdatedByProperty).Id);
                db.AddInParameter(dc, "@ProjectId", DbType.Guid, ReadProperty(ProjectIdProperty));
                dc.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Calls RollBackTaskBillableStatus for this project inside the caller's transaction.
        /// </summary>
        private void UpdateTaskBillableChangedDate(DbTransaction tx)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            using (DbCommand dc = CPUtilities.GetStoredProcCommand(db, "RollBackTaskBillableStatus"))
            {
                dc.Connection = tx.Connection;
                dc.Transaction = tx;
                db.AddInParameter(dc, "@ProjectId", DbType.Guid, ReadProperty(ProjectIdProperty));
				//Since we are rolling back and task is not changed, use this instead of UpdatedBy. Otherwise the resource (UpdatedBy) will have access to this task even
				//though he/she is not on a task assignment.
                db.AddInParameter(dc, "@ResourceId", DbType.Guid, ReadProperty(CreatedByProperty).Id);  
                dc.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Copies this project's IncludePlannedInRollup value to every other non-deleted project
        /// whose OBS contains its id. It then refreshes UpdatedOn and UpdatedBy on the affected
        /// tasks.
        /// </summary>
        private void UpdateProjectIncludePlanned(DbTransaction tx)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder SQL = new StringBuilder();
            SQL.Append("UPDATE  dbo.Project ");
            SQL.Append("SET     IncludePlannedInRollup = @IncludePlannedInRollup ");
            SQL.Append("       ,UpdatedOn = GetDate() ");
            SQL.Append("       ,UpdatedBy = @UpdatedBy ");
            SQL.Append("WHERE   ProjectId In ");
            SQL.Append("       (SELECT   ProjectId FROM Project  WITH (NOLOCK) ");
            SQL.Append("        WHERE OBS LIKE '%' + @OBS + '%' ");
            // The self-exclusion applies only to the Project update; the Tasks update below has no
            // such filter.
            SQL.Append("        AND ProjectId != @ProjectId AND Deleted = 0) ");
            // Touches only the audit columns of tasks that belong to a non-deleted project whose
            // OBS contains the id and that have a SubProject row. This includes this project's own
            // tasks, since its own OBS is not excluded here.
            SQL.Append("UPDATE  dbo.Tasks ");
            SQL.Append("SET     UpdatedOn = GetDate() ");
            SQL.Append("       ,UpdatedBy = @UpdatedBy ");
            SQL.Append("WHERE   TaskId In ");
            SQL.Append("       (SELECT   T.TaskId FROM Tasks T  WITH (NOLOCK) ");
            SQL.Append("       INNER JOIN Project P  WITH (NOLOCK) ON T.ProjectId = P.ProjectId AND P.Deleted =0 ");
            SQL.Append("       AND P.OBS LIKE '%' + @OBS + '%' ");
            SQL.Append("       INNER JOIN SubProject SP  WITH (NOLOCK) ON T.TaskId = SP.TaskId) ");

            using (DbCommand dc = CPUtilities.GetSqlStringCommand(db, SQL.ToString()))
            {
                dc.Connection = tx.Connection;
                dc.Transaction = tx;
                db.AddInParameter(dc, "@IncludePlannedInRollup", DbType.Boolean, ReadProperty(IncludePlannedInRollupProperty));
                db.AddInParameter(dc, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                // @OBS carries the project id as text for the LIKE patterns, while @ProjectId
                // carries it as a Guid for the inequality.
                db.AddInParameter(dc, "@OBS", DbType.String, ReadProperty(ProjectIdProperty).ToString());
                db.AddInParameter(dc, "@ProjectId", DbType.Guid, ReadProperty(ProjectIdProperty));
                dc.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Copies this project's AllowSBLWOUppTSK value to every other non-deleted project whose
        /// OBS contains its id, with the same matching and audit stamping as
        /// UpdateProjectIncludePlanned but without touching tasks.
        /// </summary>
        private void UpdateProjectAllowSBLWOUppTSK(DbTransaction tx)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder SQL = new StringBuilder();
            SQL.Append("UPDATE  dbo.Project ");
            SQL.Append("SET     AllowSBLWOUppTSK = @AllowSBLWOUppTSK ");
            SQL.Append("       ,UpdatedOn = GetDate() ");
            SQL.Append("       ,UpdatedBy = @UpdatedBy ");
            SQL.Append("WHERE   ProjectId In ");
            SQL.Append("       (SELECT   ProjectId FROM Project  WITH (NOLOCK) ");
            SQL.Append("        WHERE OBS LIKE '%' + @OBS + '%' ");
            SQL.Append("        AND ProjectId != @ProjectId AND Deleted = 0) ");

            using (DbCommand dc = CPUtilities.GetSqlStringCommand(db, SQL.ToString()))
            {
                dc.Connection = tx.Connection;
                dc.Transaction = tx;
                db.AddInParameter(dc, "@AllowSBLWOUppTSK", DbType.Boolean, ReadProperty(AllowSblwoUppTskProperty));
                db.AddInParameter(dc, "@UpdatedBy", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                db.AddInParameter(dc, "@OBS", DbType.String, ReadProperty(ProjectIdProperty).ToString());
                db.AddInParameter(dc, "@ProjectId", DbType.Guid, ReadProperty(ProjectIdProperty));
                dc.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Runs UpdateSubProjectInheritance with the updating resource, this project and its
        /// InheritProjectManager flag inside the caller's transaction.
        /// </summary>
        private void UpdateInheritManagers(DbTransaction tx)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            using (DbCommand dc = CPUtilities.GetStoredProcCommand(db, "UpdateSubProjectInheritance"))
            {
                dc.Connection = tx.Connection;
                dc.Transaction = tx;
                db.AddInParameter(dc, "@ResourceId", DbType.Guid, ReadProperty(UpdatedByProperty).Id);
                db.AddInParameter(dc, "@ProjectId", DbType.Guid, ReadProperty(ProjectIdProperty));
                db.AddInParameter(dc, "@InheritManagers", DbType.Boolean, ReadProperty(InheritProjectManagerProperty));
                // @OldManagerId is only added when ManagerId is not empty. Otherwise the procedure
                // is called without that parameter. The value sent is the ManagerId id.
                if (!ManagerId.Id.Equals(Guid.Empty))
                    db.AddInParameter(dc, "@OldManagerId", DbType.Guid, ManagerId.Id);
                dc.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Writes one StatusNotRequired value to all of the project's tasks and task assignments,
        /// and only when ChangeAllChildrenForStatusing is set. Otherwise it issues no SQL at all.
        /// </summary>
        private void SetChildrenStatusNotRquired(DbTransaction tx)
        {
            if (ReadProperty(ChangeAllChildrenForStatusingProperty))
            {
                // True only for project type "SN"; any other type, "SR" included, writes false to
                // every child.
                var statusNotRequired = (ReadProperty(ProjectTypeProperty).Id == "SN");

                SqlDatabase db = CPUtilities.CreateDatabase();
                StringBuilder SQL = new StringBuilder();
                SQL.Append("UPDATE  dbo.tasks ");
                SQL.Append("SET     statusnotrequired = @StatusNotRequired ");
                SQL.Append("WHERE   ProjectId = @ProjectId ");
                SQL.Append("UPDATE  dbo.taskassignment ");
                SQL.Append("SET     statusnotrequired = @StatusNotRequired1 ");
                SQL.Append("WHERE   ProjectId = @ProjectId1 ");

                using (DbCommand dc = CPUtilities.GetSqlStringCommand(db, SQL.ToString()))
                {
                    dc.Connection = tx.Connection;
                    dc.Transaction = tx;
                    db.AddInParameter(dc, "@StatusNotRequired", DbType.Boolean, statusNotRequired);
                    db.AddInParameter(dc, "@ProjectId", DbType.Guid, ReadProperty(ProjectIdProperty));
                    db.AddInParameter(dc, "@StatusNotRequired1", DbType.Boolean, statusNotRequired);
                    db.AddInParameter(dc, "@ProjectId1", DbType.Guid, ReadProperty(ProjectIdProperty));
                    dc.ExecuteNonQuery();
                }
            }
        }
        #endregion //Business Methods



        /// <summary>
        /// Get resource information.
        /// </summary>
        private static ResourceInfo GetResourceInfo(Guid resourceId) {
            // Stays null when GetActiveResource throws, because the catch below discards the
            // exception; callers get null rather than an error.
            ResourceInfo resource = null;
            try {
                resource = ResourceInfo.GetActiveResource(resourceId);
            }
            catch (Exception) {

            }
            return resource;
        }

        /// <summary>
        /// check if a product exist in the system
        /// </summary>
        /// <returns>TRUE - exist. FALSE - not exist</returns>
        public static bool CheckProductExist() {
            // Returns true when at least one non-deleted product in a non-deleted category is open
            // today and is shown on engagements or opportunities.
            bool productExist = false;
            SqlDatabase db = CPUtilities.CreateDatabase();

            StringBuilder SQL = new StringBuilder();
            SQL.Append("SELECT Top 1 1 FROM Product p  WITH (NOLOCK) INNER JOIN ProductCategory pc  WITH (NOLOCK) ON p.ProductCategoryId=pc.ProductCategoryId ");
            SQL.Append("WHERE(p.deleted = 0 And pc.deleted = 0) ");
            SQL.Append("AND  ((p.ProductOpenDate IS NULL AND p.ProductCloseDate IS NULL) ");
            // The date checks work in whole days relative to GETDATE(). For example, an open date
            // of yesterday gives -1 (<= 0) and a close date of tomorrow gives 1 (>= 0), so the
            // product matches; a close date of today gives 0 and still matches.
            SQL.Append("OR (p.ProductOpenDate IS NULL AND DATEDIFF(DAY, GETDATE(), p.ProductCloseDate) >= 0 ) ");
            SQL.Append("OR (p.ProductCloseDate IS NULL AND DATEDIFF(DAY, GETDATE(), p.ProductOpenDate) <= 0 ) ");
            SQL.Append("OR (p.ProductOpenDate IS NOT NULL AND p.ProductCloseDate IS NOT NULL ");
            SQL.Append("AND DATEDIFF(DAY, GETDATE(), p.ProductOpenDate) <= 0 AND DATEDIFF(DAY, GETDATE(), p.ProductCloseDate) >= 0)) ");
            // SELECT TOP 1 1 returns at most one row, so reading any row is enough to answer the
            // question.
            SQL.Append("AND (showonEng=1 OR showonOpp=1)");

            using (DbCommand dc = CPUtilities.GetSqlStringCommand(db, SQL.ToString()))
            using (BO.Data.CPSafeDataReader sdr = new BO.Data.CPSafeDataReader(db.ExecuteReader(dc))) {
                if (sdr.Read()) {
                    productExist = true;
                }
            }

            return productExist;
        }


        /// <summary>
        /// Clears delegated time approvers on one project using its own connection, outside any
        /// transaction. iActionType 0 clears both delegates unconditionally, 1 handles only the
        /// primary delegate, and 2 handles only the alternate.
        /// </summary>
        public static void ClearProjectDelegateApprover(int iActionType, string projectId) {
            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder SQL = new StringBuilder();

            if (iActionType == 0) {
                SQL.Append("UPDATE Project SET DelegateTimeApproverId = NULL, DelegateAltTimeApproverId = NULL, TimeApprovalDelegated = 0, AltTimeApproverDelegated = 0 WHERE ProjectId = @projectId");
            }
            else if (iActionType == 1) {
                // Clears the primary delegate only when the project has one and that delegate's
                // ResourceApproval rows do not name the project's SecondLevelApprovalId as their
                // time or alternate time delegate.
                SQL.Append("UPDATE Project SET DelegateTimeApproverId = NULL, TimeApprovalDelegated = 0 ");
                SQL.Append("FROM Project p WHERE p.ProjectId = @projectId AND p.DelegateTimeApproverId IS NOT NULL ");
                SQL.Append("AND NOT EXISTS(SELECT TOP 1 1 FROM ResourceApproval WITH (NOLOCK) WHERE ResourceId = p.DelegateTimeApproverId ");
                SQL.Append("AND (myTimeDelegateId = p.SecondLevelApprovalId OR MyAltTimeDelegateId = p.SecondLevelApprovalId))");
            }
            else if (iActionType == 2) {
                // Mirrors case 1 for the alternate delegate, checking against
                // AltSecondLevelApprovalId instead.
                SQL.Append("UPDATE Project SET DelegateAltTimeApproverId = NULL, AltTimeApproverDelegated = 0 ");
                SQL.Append("FROM Project p WHERE p.ProjectId = @projectId AND p.DelegateAltTimeApproverId IS NOT NULL ");
                SQL.Append("AND NOT EXISTS(SELECT TOP 1 1 FROM ResourceApproval WITH (NOLOCK) WHERE ResourceId = p.DelegateAltTimeApproverId ");
                SQL.Append("AND (myTimeDelegateId = p.AltSecondLevelApprovalId OR MyAltTimeDelegateId = p.AltSecondLevelApprovalId))");
            }
            using (SqlConnection conn = (SqlConnection)db.CreateConnection()) {
                conn.Open();
                using (DbCommand dc = CPUtilities.GetSqlStringCommand(db, SQL.ToString())) {
                    dc.Connection = conn;
                    // new Guid throws FormatException if projectId is not valid Guid text; this
                    // happens before any update runs.
                    db.AddInParameter(dc, "@projectId", DbType.Guid, new Guid(projectId));
                    dc.ExecuteNonQuery();
                }
                conn.Close();
            }
        }

        /// <summary>
        /// Looks up a resource's alternate time delegate in ResourceApproval and returns it as Guid
        /// text. When the resource id is empty, equals the starting all-zero text, or has no
        /// delegate row, the starting all-zero text is returned instead.
        /// </summary>
        public static string GetAltDelegatedTimeApprover(string resourceId) {
            string delegateAltApproverId = "00000000-0000-0000-0000-000000000000";
            string originalDelegateAltApproverId = "00000000-0000-0000-0000-000000000000";

            // resourceId must not be null, since .Length is read first. ToUpper makes the
            // comparison ignore letter case.
            if (resourceId.Length > 0 && resourceId.ToUpper() != delegateAltApproverId) {
                SqlDatabase db = CPUtilities.CreateDatabase();
                StringBuilder SQL = new StringBuilder();

                SQL.Append("SELECT MyAltTimeDelegateId FROM ResourceApproval WITH (NOLOCK) WHERE resourceId = @resourceId AND MyAltTimeDelegateId IS NOT NULL");
                using (DbCommand dc = CPUtilities.GetSqlStringCommand(db, SQL.ToString())) {
                    db.AddInParameter(dc, "@resourceId", DbType.Guid, new Guid(resourceId));

                    using (BO.Data.CPSafeDataReader sdr = new BO.Data.CPSafeDataReader(db.ExecuteReader(dc))) {
                        // Only the first returned row is used if the resource has several
                        // ResourceApproval rows.
                        if (sdr.Read()) {
                            if (sdr.GetGuid(0).ToString().Length > 0) {
                                if (sdr.GetGuid(0).ToString().ToUpper() != delegateAltApproverId) {
                                    // Guid.ToString() yields lower-case hyphenated text, so the
                                    // returned value may differ in case from the id passed in.
                                    originalDelegateAltApproverId = sdr.GetGuid(0).ToString();
                                }
                            }
                        }
                    }
                }
            }

            return originalDelegateAltApproverId;
        }

        /// <summary>
        /// Same lookup as GetAltDelegatedTimeApprover, but it reads myTimeDelegateId, the primary
        /// time delegate, instead of the alternate one.
        /// </summary>
        public static string GetDelegatedTimeApprover(string resourceId) {
            string delegateApproverId = "00000000-0000-0000-0000-000000000000";
            string originalDelegateApproverId = "00000000-0000-0000-0000-000000000000";

            if (resourceId.Length > 0 && resourceId.ToUpper() != delegateApproverId) {
                SqlDatabase db = CPUtilities.CreateDatabase();
                StringBuilder SQL = new StringBuilder();

                SQL.Append("SELECT myTimeDelegateId FROM ResourceApproval WITH (NOLOCK) WHERE resourceId = @resourceId AND myTimeDelegateId IS NOT NULL");
                using (DbCommand dc = CPUtilities.GetSqlStringCommand(db, SQL.ToString())) {
                    db.AddInParameter(dc, "@resourceId", DbType.Guid, new Guid(resourceId));

                    using (BO.Data.CPSafeDataReader sdr = new BO.Data.CPSafeDataReader(db.ExecuteReader(dc))) {
                        if (sdr.Read()) {
                            if (sdr.GetGuid(0).ToString().Length > 0) {
                                if (sdr.GetGuid(0).ToString().ToUpper() != delegateApproverId) {
                                    originalDelegateApproverId = sdr.GetGuid(0).ToString();
                                }
                            }
                        }
                    }
                }
            }

            return originalDelegateApproverId;
        }

        /// <summary>
        /// Finds the resource's non-deleted assignment on a task, together with its customer,
        /// engagement, billing office ForceProjectStatus flag and SplitBilling. It returns a
        /// default TaskAssignmentResult when taskId is empty or no row matches.
        /// </summary>
        public static TaskAssignmentResult GetTaskAssignmentId(string taskId, string resourceId) {
            TaskAssignmentResult ret = new TaskAssignmentResult();
            if (taskId.Length > 0) {
                SqlDatabase db = CPUtilities.CreateDatabase();
                StringBuilder SQL = new StringBuilder();

                SQL.Append("SELECT C.CustomerId, C.Name, E.EngagementId, e.Name eName, TaskAssignmentId, B.ForceProjectStatus, E.SplitBilling ");
                SQL.Append("FROM TaskAssignment TA  WITH (NOLOCK) ");
                SQL.Append("INNER JOIN Engagement E  WITH (NOLOCK) On TA.EngagementId = E.EngagementId ");
                SQL.Append("INNER JOIN Customer C  WITH (NOLOCK) ON TA.CustomerId = C.CustomerId ");
                // The inner joins drop any assignment whose engagement, customer or billing office
                // invoice defaults row is missing, so such assignments also yield the default
                // result.
                SQL.Append("INNER JOIN BillingOfficeInvoiceDefaults B WITH (NOLOCK) ON E.BillingOfficeID = B.BillingOfficeID ");
                SQL.Append("WHERE TA.TaskID = @taskId AND TA.ResourceId = @resourceId AND TA.Deleted = 0");
                using (DbCommand dc = CPUtilities.GetSqlStringCommand(db, SQL.ToString())) {
                    db.AddInParameter(dc, "@taskId", DbType.Guid, new Guid(taskId));
                    // resourceId is parsed only when taskId is non-empty. Invalid Guid text in
                    // either id throws FormatException.
                    db.AddInParameter(dc, "@resourceId", DbType.Guid, new Guid(resourceId));
                    using (BO.Data.CPSafeDataReader sdr = new BO.Data.CPSafeDataReader(db.ExecuteReader(dc))) {
                        if (sdr.Read()) {
                            // Only the first matching row is used.
                            ret = new TaskAssignmentResult(sdr.GetGuid("customerId"), sdr.GetString("Name"), sdr.GetGuid("EngagementId"), sdr.GetString("eName"), sdr.GetGuid("TaskAssignmentId"), sdr.GetBoolean("ForceProjectStatus"), sdr.GetBoolean("SplitBilling"));
                        }
                    }
                }
            }
            return ret;
        }

        /// <summary>
        /// Returns the count of non-deleted tasks on a project, or 0 when projectId is an empty
        /// string.
        /// </summary>
        public static int GetTasksNumber(string projectId) {
            int ret = 0;
            if (projectId.Length > 0) {
                SqlDatabase db = CPUtilities.CreateDatabase();
                StringBuilder SQL = new StringBuilder();

                SQL.Append("select count(*) from tasks WITH (NOLOCK) where projectid = @projectId and deleted=0");
                using (DbCommand dc = CPUtilities.GetSqlStringCommand(db, SQL.ToString())) {
                    db.AddInParameter(dc, "@projectId", DbType.Guid, new Guid(projectId));
                    using (BO.Data.CPSafeDataReader sdr = new BO.Data.CPSafeDataReader(db.ExecuteReader(dc))) {
                        if (sdr.Read()) {
                            // COUNT(*) always returns one row, so this read supplies the count
                            // even when it is zero.
                            ret = sdr.GetInt32(0);
                        }
                    }
                }
            }
            return ret;
        }
    }
}
