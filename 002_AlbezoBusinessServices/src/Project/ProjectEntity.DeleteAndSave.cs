/*
 * Writes a project's dependent data and deletes projects, using stored procedures and inline SQL.
 * The save helpers take the caller's DbTransaction and run their writes on its connection and
 * transaction, so those writes commit or roll back as one unit. The delete path opens its own
 * connection instead. The shared _demandChanges list links the two sides: AddDemandChangeToPublish
 * fills it while a project team is saved, DataPortal_Delete fills it with one Delete entry per
 * loaded team, and PublishDemandChanges sends out whatever the list holds at that moment.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Transactions;
using System.Web;
using System.Xml;
using System.Xml.Linq;
using Albezo.BusinessServices.Budget;
using Albezo.BusinessServices.Customer;
using Albezo.BusinessServices.Publishers;
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.CommonServices;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Framework;
using Csla;
using Csla.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.Project
{
    /// <summary>
    ///     Business entity to represent a project
    /// </summary>
    public partial class ProjectEntity : CPBusinessBase<ProjectEntity>
    {
        #region Methods
        /// <summary>
        /// if an update to budgets for a engagement occurs, this updates all the project pre-invoiced rows,
        /// and project expenses that need to be recalculated due to the way billing groups are defined
        /// </summary>
        private void calculatePreInvoicedTables(DbTransaction tx)
        {
            // Recalculates the pre-invoiced and expense rows for this project and its engagement
            // by calling one stored procedure inside the caller's transaction.
            var oCat = CPUtilities.CreateDatabase();
            using (var command = CPUtilities.GetStoredProcCommand(oCat, "daProjectSplitBillOverride_UpdatePreInvoicedAndExpense"))
            {
                // SqlClient refuses to run a command on a connection that has a pending local
                // transaction unless Transaction is set as well, so both assignments are needed.
                command.Connection = tx.Connection;
                command.Transaction = tx;

                //project id
                oCat.AddInParameter(command, "@ProjectId", DbType.Guid, ReadProperty(ProjectIdProperty));
                // The engagement is stored as an identity field, so its Id is passed rather than
                // the field itself.
                oCat.AddInParameter(command, "@EngagementId", DbType.Guid, ReadProperty(EngagementIdProperty).Id);

                command.ExecuteNonQuery();
            }
        }
        
        #region DataPortal_Delete

        /// <summary>
        /// Override to Delete the root object
        /// </summary>
        protected override void DataPortal_DeleteSelf()
        {
            // Deleting an already loaded root goes through the criteria overload, with the
            // criteria built from the current ProjectId.
            DataPortal_Delete(new SingleCriteria<ProjectEntity, Guid>(ProjectId));
        }

        /// <summary>
        /// Override to Delete the root object
        /// </summary>
        protected void DataPortal_Delete(SingleCriteria<ProjectEntity, Guid> criteria)
        {
            // Records the logged-in user as the updater before any database work. If the context
            // value is not a Guid string, the Guid constructor throws and nothing is deleted.
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), true));

            var oCat = CPUtilities.CreateDatabase();
            // The delete uses its own connection with no transaction, so it is not rolled back
            // with any save work and commits as soon as the procedure returns.
            using(var conn = (SqlConnection)oCat.CreateConnection())
            {
                conn.Open();
                using (var command = CPUtilities.GetStoredProcCommand(oCat, "DeleteProject"))
                {
                    command.Connection = conn;
                    oCat.AddInParameter(command, "@projectid", DbType.Guid, criteria.Value); 
                    oCat.AddInParameter(command, "@ResourceId", DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                    // The procedure reports its outcome through @deleted. Only zero counts as
                    // success.
                    oCat.AddOutParameter(command, "@deleted", DbType.Int16, 1);
                    command.ExecuteNonQuery(); 

                    // Any nonzero result aborts the method with the raw code as the exception
                    // text. For example, @deleted = 3 throws a GeneralException whose message is
                    // "3", and no demand changes are published.
                    if (Convert.ToInt32(oCat.GetParameterValue(command, "@deleted")) != 0)
                    {
                            throw new GeneralException(oCat.GetParameterValue(command, "@deleted").ToString());
                    }
                }
            }

            // Runs only after a successful delete. It uses the ProjectTeams already loaded on this
            // object, and the list is cleared first so that leftover entries from a save are not
            // published.
            if (ProjectTeams != null && ProjectTeams.Any())
            {
                _demandChanges.Clear();
                foreach (var projectTeam in ProjectTeams)
                {
                    _demandChanges.Add(new DemandChange(ChangeType.Delete, projectTeam.ProjectTeamId));
                }
                PublishDemandChanges();
            }
        }

        #endregion //DataPortal_Delete

        #region UpdateComplete

        /// <summary>
        /// Saves the project team XML and its qualifications in the caller's transaction. Nothing
        /// happens when the team XML is blank, even if qualification XML is present.
        /// </summary>
        private void SaveProjectTeam(DbTransaction tx)
        {
            bool hasQualification = !string.IsNullOrWhiteSpace(ReadProperty(ProjectTeamXmlProperty));

            if(!hasQualification) { return; }

            // Qualifications are written before the team rows, on the same transaction.
            if (!string.IsNullOrWhiteSpace(ReadProperty(QualificationXmlProperty)))
            {
                UpdateQualification(tx);
            }

            // Demand changes must be worked out before the procedure runs, because they compare
            // the incoming XML with the team state loaded in memory. This call only collects the
            // changes; publishing them is left to PublishDemandChanges.
            AddDemandChangeToPublish();

            var oCat = CPUtilities.CreateDatabase();
            using (var command = CPUtilities.GetStoredProcCommand(oCat, "SaveProjectTeam"))
            {
                command.Connection = tx.Connection;
                command.Transaction = tx;

                //project id
                oCat.AddInParameter(command, "@ProjectId", DbType.Guid, ReadProperty(ProjectIdProperty));
                // A new entity is attributed to its creator and an existing one to its last
                // updater.
                oCat.AddInParameter(command, "@ResourceId", DbType.Guid, IsNew ? ReadProperty(CreatedByProperty).DBValue : ReadProperty(UpdatedByProperty).DBValue);
                oCat.AddInParameter(command, "@STRXML", DbType.String, ReadProperty(ProjectTeamXmlProperty));
                oCat.AddInParameter(command, "@SessionRequestId", DbType.Guid, ReadProperty(SessionRequestIdProperty));
                command.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Fills _demandChanges from ProjectTeamXML by comparing each team row in the XML with the
        /// matching loaded ProjectTeam. Rows that are new in the XML have no loaded match and
        /// produce no change.
        /// </summary>
        private void AddDemandChangeToPublish()
        {
            // The list is cleared on every call, including early returns, so an earlier save's
            // changes cannot leak into this one.
            _demandChanges.Clear();

            if (string.IsNullOrWhiteSpace(ProjectTeamXML) || ProjectTeams == null || !ProjectTeams.Any())
            {
                return;
            }
            XElement doc;
            // XML that does not parse yields an empty change list instead of failing the save.
            try
            {
                doc = XElement.Parse(ProjectTeamXML);
            }
            catch (XmlException)
            {
                return;
            }

            if (!doc.HasElements)
            {
                return;
            }

            // Only direct ProjectTeam children of the root element are examined.
            foreach (var projectTeamXml in doc.Elements("ProjectTeam"))
            {
                Guid projectTeamId;
                // Rows with a missing or non-Guid ProjectTeamId are skipped.
                if (!Guid.TryParse(projectTeamXml.Element("ProjectTeamId")?.Value, out projectTeamId))
                {
                    continue;
                }

                // SingleOrDefault throws if two loaded teams share this id. An id that is not
                // loaded skips the row.
                var projectTeam = ProjectTeams.SingleOrDefault(x => x.ProjectTeamId == projectTeamId);
                if (projectTeam == null)
                {
                    continue;
                }

                // "2" yields a Delete change and "1" a possible Modify. Any other value, or no
                // iUpdate element at all, adds nothing.
                var iUpdate = projectTeamXml.Element("iUpdate")?.Value;
                switch (iUpdate)
                {
                    case "2":
                        _demandChanges.Add(new DemandChange(ChangeType.Delete, projectTeamId));
                        break;
                    case "1":
                        DateTime startDate;
                        // The dates are parsed with the current culture, but the hours use the
                        // invariant culture. If any of these three values is missing or does not
                        // parse, the row is skipped without a change.
                        if (!DateTime.TryParse(projectTeamXml.Element("StartDate")?.Value, out startDate)) { continue; }
                        DateTime finishDate;
                        if (!DateTime.TryParse(projectTeamXml.Element("FinishDate")?.Value, out finishDate)) { continue; }
                        decimal estimatedHours;
                        if (!decimal.TryParse(projectTeamXml.Element("EstimatedHrs")?.Value, NumberStyles.Number, CultureInfo.InvariantCulture, out estimatedHours)) { continue; }
                        Guid requestedResourceId;
                        // Resource ids that are missing or unparseable end up as Guid.Empty.
                        // Below, a null Id on the loaded team is also treated as Guid.Empty, so a
                        // resource absent on both sides counts as unchanged.
                        Guid.TryParse(projectTeamXml.Element("PTRequestedResourceId")?.Value, out requestedResourceId);
                        Guid resourceId;
                        Guid.TryParse(projectTeamXml.Element("ResourceId")?.Value, out resourceId);

                        bool demandChanged;
                        // Loaded dates are cut to their date part before comparing, so a parsed
                        // midnight date matches a stored value with a time of day on the same day.
                        // Decimal equality ignores scale, so an XML value of "12.50" equals a
                        // loaded 12.5 and adds nothing.
                        if (startDate != projectTeam.StartDate.Date
                            ||
                            finishDate != projectTeam.FinishDate.Date
                            ||
                            estimatedHours != projectTeam.EstimatedHours
                            ||
                            requestedResourceId != (projectTeam.RequestedResourceId.Id ?? Guid.Empty)
                            ||
                            resourceId != (projectTeam.ResourceId.Id ?? Guid.Empty)
                        )
                        {
                            demandChanged = true;
                        }
                        else
                        {
                            demandChanged = false;
                        }

                        if (demandChanged)
                        {
                            // One Modify entry per changed team, however many of the five fields
                            // differ.
                            _demandChanges.Add(new DemandChange(ChangeType.Modify, projectTeamId));
                        }
                        break;
                }
            }
        }

        /// <summary>
        /// Sends whatever _demandChanges currently holds, so the caller must fill the list first.
        /// </summary>
        private void PublishDemandChanges()
        {
            // A missing or malformed user or session id becomes Guid.Empty rather than throwing.
            Guid.TryParse(ApplicationContext.GlobalContext["LoggedInUser"]?.ToString(), out var employee);
            Guid.TryParse(ApplicationContext.GlobalContext["SessionId"]?.ToString(), out var sessionId);

            // Outside an HTTP request HttpContext.Current is null, so a null URL is passed.
            DemandChangePublisher.PublishDemandChanges(employee, sessionId, HttpContext.Current?.Request.Url, _demandChanges, DemandType.ProjectTeam);
        }
        
        /// <summary>
        /// Saves all qualifications from QualificationXml in the caller's transaction. The only
        /// caller has already checked that the XML is not blank.
        /// </summary>
        private void UpdateQualification(DbTransaction tx)
        {
            if (ReadProperty(QualificationXmlProperty).Length > 0)
            {
                var oCat = CPUtilities.CreateDatabase();
                using (var command = CPUtilities.GetStoredProcCommand(oCat, "Qualification_SaveAll"))
                {
                    command.Connection = tx.Connection;
                    command.Transaction = tx;

                    oCat.AddInParameter(command, "@UpdatedBy", DbType.Guid, ReadProperty(CreatedByProperty).Id);
                    oCat.AddInParameter(command, "@STRXML", DbType.String, ReadProperty(QualificationXmlProperty));
                    command.ExecuteNonQuery();
                }
            }
        }

        /// <summary>
        /// Update objectives, editors, and viewers.
        /// </summary>
        private void UpdateProjectEntities(DbTransaction tx, string EntityType)
        {
            var oCat = CPUtilities.CreateDatabase();

            // An unknown code leaves this empty, so the method returns at the length check without
            // calling the database.
            var strXML = string.Empty;
            switch(EntityType)
            {
                case "OBJ": /* Objectives */
                    strXML = ReadProperty(ObjectivesXmlProperty);
                    break;
                case "EDT": /* Editors   */
                    strXML = ReadProperty(EditorsXmlProperty);
                    break;
                case "VEW": /* Viewers   */
                    strXML = ReadProperty(ViewersXmlProperty);
                    break;
                case "EXP":/* Expenses   */
                    strXML = ReadProperty(ExpenseResourceXmlProperty);
                    break;
                case "MAN":/* Manager   */
                     break;
            }

            // List codes with empty XML are skipped. For example, "EDT" with empty EditorsXml
            // makes no call. MAN always runs.
            if (EntityType != "MAN" && strXML.Length ==0)
            {
                return;
            }

            using (var command = CPUtilities.GetStoredProcCommand(oCat, "UpdateProjectEntities"))
            {
                command.Connection = tx.Connection;
                command.Transaction = tx;

                //project id
                oCat.AddInParameter(command, "@ProjectId", DbType.Guid, ReadProperty(ProjectIdProperty));
                //entity type
                oCat.AddInParameter(command, "@EntityType", DbType.String, EntityType);

                //creator
                if (EntityType=="MAN")
                    oCat.AddInParameter(command, "@CreatedBy", DbType.Guid, ReadProperty(ManagerIdProperty).Id);
                else
                    oCat.AddInParameter(command, "@CreatedBy", DbType.Guid, ReadProperty(CreatedByProperty).Id);

                // Empty XML, which only MAN can reach here, is sent as DBNull rather than an empty
                // string.
                if(strXML.Length > 0)
                {
                    //XML
                    oCat.AddInParameter(command, "@XML", DbType.String, strXML != null ? strXML : (object)DBNull.Value);
                }
                else
                {
                    //XML
                    oCat.AddInParameter(command, "@XML", DbType.String, DBNull.Value);
                }
                command.ExecuteNonQuery();
            }
        }

        private void UpdateFPBillingOfficeId(DbTransaction tx, bool bNew)
        {
            var oCat = CPUtilities.CreateDatabase();

            var sql = new StringBuilder();

            // An existing project whose office id is the empty Guid loses its stored row. A new
            // project with that value falls through to the lookup, finds no row and inserts
            // nothing.
            if (FPBillingOfficeId.Equals(new Guid()) && !bNew)
            {
                //delete the record.
                using (var command = CPUtilities.GetStoredProcCommand(oCat, "UpdateProjectFiscalOffice"))
                {
                    command.Connection = tx.Connection;
                    command.Transaction = tx;
                    oCat.AddInParameter(command, "@ProjectId", DbType.Guid, ReadProperty(ProjectIdProperty));
                    oCat.AddInParameter(command, "@Action", DbType.Byte, 2); //delete
                    command.ExecuteNonQuery();
                }
            }
            else
            { 
                sql.Append("SELECT  FPBillingOfficeId ");
                sql.Append("FROM    dbo.ProjectFiscalOffice WITH (NOLOCK) ");
                sql.Append("WHERE   ProjectId = @ProjectId ");

                // Looks up the currently stored office on the transaction's connection so the code
                // can choose between update and insert.
                var command = CPUtilities.GetSqlStringCommand(oCat, sql.ToString());
                command.Connection = tx.Connection;
                oCat.AddInParameter(command, "@ProjectId", DbType.Guid, ReadProperty(ProjectIdProperty));

                using (var dr = new CPSafeDataReader(oCat.ExecuteReader(command)))
                {
                    command.Dispose();

                    sql = new StringBuilder();

                    // Only the first returned row is considered.
                    if (dr.Read())
                    {
                        // matching record found
                        if (!dr.GetGuid("FPBillingOfficeId").Equals(FPBillingOfficeId))
                        {
                            using (command = CPUtilities.GetStoredProcCommand(oCat, "UpdateProjectFiscalOffice"))
                            {
                                command.Connection = tx.Connection;
                                command.Transaction = tx;
                                oCat.AddInParameter(command, "@ProjectId", DbType.Guid, ReadProperty(ProjectIdProperty));
                                oCat.AddInParameter(command, "@FPBillingOfficeId", DbType.Guid, ReadProperty(FPBillingOfficeIdProperty));
                                oCat.AddInParameter(command, "@Action", DbType.Byte, 0); //UPDATE
                                command.ExecuteNonQuery();
                            }
                        }
                    }
                    else
                    {
                        // With no stored row, a row is inserted only when an office id is actually
                        // set.
                        if (!FPBillingOfficeId.Equals(new Guid()))
                        {
                            //insert a record
                            using (command = CPUtilities.GetStoredProcCommand(oCat, "UpdateProjectFiscalOffice"))
                            {
                                command.Connection = tx.Connection;
                                command.Transaction = tx;
                                oCat.AddInParameter(command, "@ProjectId", DbType.Guid, ReadProperty(ProjectIdProperty));
                                oCat.AddInParameter(command, "@FPBillingOfficeId", DbType.Guid, ReadProperty(FPBillingOfficeIdProperty));
                                oCat.AddInParameter(command, "@Action", DbType.Byte, 1); //INSERT
                                command.ExecuteNonQuery();
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Adds a "Project" entry to the customer's history, but only when at least one
        /// ServerSettings row has CustomerHistoryTracking set to 1.
        /// </summary>
        private void UpdateCustomerHistory(DbTransaction tx)
        {
            #region save the customer history

            var loRes = string.Empty;

            var loTrace = new StringBuilder();
            var oCat = CPUtilities.CreateDatabase();
            var sql = new StringBuilder();

            sql.Append("SELECT  * ");
            sql.Append("FROM    dbo.ServerSettings WITH (NOLOCK) ");
            sql.Append("WHERE   CustomerHistoryTracking = 1 ");

            var command = CPUtilities.GetSqlStringCommand(oCat, sql.ToString());

            command.Connection = tx.Connection;

            using (var dr = new CPSafeDataReader(oCat.ExecuteReader(command)))
            {
                command.Dispose();
                if (dr.Read())
                {
                    //get the details for the trace
                    var lookupResults = PageContentNameValueList.GetStrings(new[] { "64466", "91968" });

                    // The user's name goes into the trace, and their ResourceId is used as
                    // CreatedBy below. If resourceInfo is null, the name stays empty and the
                    // logged-in user id is used as CreatedBy instead.
                    var resourceInfo = GetResourceInfo(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                    // The name lookup uses the logged-in user, whose id must parse as a Guid or
                    // the constructor throws.
                    if (resourceInfo != null)
                        loRes = resourceInfo.Name;

                    // The trace is a pipe-delimited series of two label/value segments. For a
                    // label L and project name N, the first segment is "L|2||N|1||", followed by
                    // the same shape for the user's name.
                    loTrace.AppendFormat("{0}|2||{1}|1||", lookupResults.GetPageContentValue("91968"), Name);
                    loTrace.AppendFormat("{0}|2||{1}|1||", lookupResults.GetPageContentValue("64466"), loRes);

                    sql = new StringBuilder();
                    sql.Append("INSERT INTO dbo.CustomerHistory (");
                    sql.Append("            CustomerId ");
                    sql.Append("            ,HistoryId ");
                    sql.Append("            ,ReferenceId ");
                    sql.Append("            ,CustomerHistoryType ");
                    sql.Append("            ,Filter ");
                    sql.Append("            ,Trace ");
                    sql.Append("            ,Comments ");
                    sql.Append("            ,CreatedBy) ");
                    sql.Append("VALUES      (");
                    sql.Append("            @CustomerId ");
                    // The history row's id is generated by the database, and Filter is always
                    // written as 0.
                    sql.Append("            ,newId() ");
                    sql.Append("            ,@ReferenceId ");
                    sql.Append("            ,@CustomerHistoryType ");
                    sql.Append("            ,0 ");
                    sql.Append("            ,@Trace ");
                    sql.Append("            ,@Comments ");
                    sql.Append("            ,@CreatedBy) ");

                    using (command = CPUtilities.GetSqlStringCommand(oCat, sql.ToString()))
                    {
                        command.Connection = tx.Connection;
                        command.Transaction = tx;

                        oCat.AddInParameter(command, "@CustomerId", DbType.Guid, ReadProperty(CustomerIdProperty).Id);
                        oCat.AddInParameter(command, "@ReferenceId", DbType.Guid, ReadProperty(ProjectIdProperty));
                        oCat.AddInParameter(command, "@CustomerHistoryType", DbType.String, "Project");
                        oCat.AddInParameter(command, "@Trace", DbType.String, loTrace.ToString());
                        oCat.AddInParameter(command, "@Comments", DbType.String, "");
                        // Falls back to the raw logged-in user id when no resource info was found,
                        // as the comment above describes.
                        oCat.AddInParameter(command, "@CreatedBy", DbType.Guid, resourceInfo != null ? (object)resourceInfo.ResourceId : new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                        command.ExecuteNonQuery();
                    }
                }
            }
            #endregion save the customer history
        }

        #endregion

        /// <summary>
        /// Links this project to the RequestId through the AddRequestEntity procedure, with type
        /// "P" and action "C", in the caller's transaction.
        /// </summary>
        private void AddRequestEntity(DbTransaction tx)
        {
            var oCat = CPUtilities.CreateDatabase();

            using (var command = CPUtilities.GetStoredProcCommand(oCat, "AddRequestEntity"))
            {
                command.Connection = tx.Connection;
                command.Transaction = tx;
                oCat.AddInParameter(command, "@RequestId", DbType.Guid, ReadProperty(RequestIdProperty));
                oCat.AddInParameter(command, "@type", DbType.String, "P");
                oCat.AddInParameter(command, "@EntityId", DbType.Guid, ReadProperty(ProjectIdProperty));
                oCat.AddInParameter(command, "@action", DbType.String, "C");

                command.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Registers this project as a subproject under the parent task assignment and then fills
        /// ProjectSubProjects, all in one SQL batch inside the caller's transaction.
        /// </summary>
        private void CreateSubproject(DbTransaction tx)
        {
            var oCat = CPUtilities.CreateDatabase();

            var sql = new StringBuilder();
            sql.Append("INSERT INTO dbo.SubProject (");
            sql.Append("            CustomerId ");
            sql.Append("            ,EngagementId ");
            sql.Append("            ,ProjectId ");
            sql.Append("            ,TaskId ");
            sql.Append("            ,SubProjectId ");
            sql.Append("            ,TaskAssignmentId) ");
            // The project and task ids are copied from the parent TaskAssignment row. If that
            // assignment id matches no row, no SubProject row is inserted, although the rest of
            // the batch still runs.
            sql.Append("SELECT      @CustomerId ");
            sql.Append("            ,@EngagementId ");
            sql.Append("            ,ta.ProjectId ");
            sql.Append("            ,ta.TaskId ");
            sql.Append("            ,@SubProjectId ");
            sql.Append("            ,@TaskAssignmentId ");
            sql.Append("FROM        TaskAssignment ta WITH (NOLOCK) ");
            sql.Append("WHERE       TaskAssignmentId=@TaskAssignmentId1; ");
            sql.Append("DECLARE  @MainProjectOBS  VARCHAR(37); ");
            // The first 37 characters of this project's OBS become a prefix. Every non-deleted
            // project whose OBS begins with that prefix followed by a dot is processed below.
            sql.Append("SELECT  @MainProjectOBS =  SUBSTRING(OBS,1 ,37) FROM Project with (NOLOCK) WHERE ProjectId = @SubProjectId; ");
            sql.Append("INSERT INTO ProjectSubProjects (ProjectSubProjectID, ProjectID, SubProjectID, ProjectLevel) ");
            // Each OBS is split on dots. Segments starting with "p" have their last 36 characters
            // cast to a uniqueidentifier, giving a parent project, and the level comes from the
            // function's list position column.
            sql.Append("SELECT\tNEWID(), CAST( RIGHT( t.[str], 36 ) AS UNIQUEIDENTIFIER), p.Projectid, t.listpos ");
            sql.Append("FROM (\tSELECT p.Projectid, p.OBS FROM Project p WITH (NOLOCK) WHERE Deleted = 0x0  AND p.OBS LIKE @MainProjectOBS +'.%' ) AS p ");
            sql.Append("CROSS APPLY dbo.FT_DelimitedTextToTable( p.OBS , '.') AS t ");
            sql.Append("WHERE\t\t[str] LIKE 'p%' ");
            // A project is not linked to itself. Projects that already appear as a SubProjectID
            // are skipped entirely, so rerunning the batch does not duplicate their rows.
            sql.Append("AND CAST( RIGHT( t.[str], 36 ) AS UNIQUEIDENTIFIER) <>  p.Projectid ");
            sql.Append("AND NOT EXISTS(SELECT TOP 1 1 FROM  ProjectSubProjects ps WITH(NOLOCK) WHERE ps.SubProjectID = p.Projectid); ");


            using (var command = CPUtilities.GetSqlStringCommand(oCat, sql.ToString()))
            {
                command.Connection = tx.Connection;
                command.Transaction = tx;

                oCat.AddInParameter(command, "@CustomerId", DbType.Guid, ReadProperty(CustomerIdProperty).Id);
                oCat.AddInParameter(command, "@EngagementId", DbType.Guid, ReadProperty(EngagementIdProperty).Id);
                oCat.AddInParameter(command, "@SubProjectId", DbType.Guid, ReadProperty(ProjectIdProperty));
                oCat.AddInParameter(command, "@TaskAssignmentId", DbType.Guid, ReadProperty(ParentTaskTaskAssignmentIdProperty));
                // The same parent assignment id is bound twice because the batch uses two
                // parameter names for it.
                oCat.AddInParameter(command, "@TaskAssignmentId1", DbType.Guid, ReadProperty(ParentTaskTaskAssignmentIdProperty));
                command.ExecuteNonQuery();
            }
        }

        private void InheritProjectManagers(DbTransaction tx)
        {
            var oCat = CPUtilities.CreateDatabase(); 
            using (var command = CPUtilities.GetStoredProcCommand(oCat, "InheritProjectManagers"))
            {
                command.Connection = tx.Connection;
                command.Transaction = tx; 
                oCat.AddInParameter(command, "@ProjectId", DbType.Guid, ReadProperty(ProjectIdProperty));
                oCat.AddInParameter(command, "@ResourceId", DbType.Guid, ReadProperty(CreatedByProperty).Id);
                command.ExecuteNonQuery();
            }
        }
    }
    #endregion //methods
}
