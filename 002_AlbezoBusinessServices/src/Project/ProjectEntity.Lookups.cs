/*
 * Static lookups and maintenance commands for project data: each method gets a database from
 * CPUtilities.CreateDatabase and runs either inline parameterized SQL or a stored procedure, keyed
 * by a GUID parsed from a string argument. Reader-based methods map only the first row to a small
 * result object or a string, while the level queries and projected resources return a whole
 * DataSet. Most methods check the key's length first and return a default result, an empty string
 * or null without touching the database when it is empty; a null argument throws on that length
 * check. The two critical path methods open their own SqlConnection and run a non-query against
 * it, and no state is kept between calls.
 */
using System;
using Csla;
using System.Text;
using System.Data;
using System.Data.Common;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.SqlClient;
using Albezo.CommonServices.BO.DataTypes;
using Csla.Serialization;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Data;
namespace Albezo.BusinessServices.Project
{
	/// <summary>
	/// ProjectEntity Class.
	/// </summary>
	public partial class ProjectEntity : CPBusinessBase<ProjectEntity>, IPNDMetadata
	{
        #region Custom Methods

        /// <summary>
        /// get new project taxation
        /// </summary>
        /// <param name="sEngagementId"></param>
        public static NewProjectTaxationResult GetNewProjectTaxationResult(string sEngagementId)
        {    
            // Empty id skips the query and falls through to the all-default result below.
            if (sEngagementId.Length > 0)
            {
                SqlDatabase db = CPUtilities.CreateDatabase();
                StringBuilder commandString = new StringBuilder();
                // The query joins the engagement to its work defaults, location and work code; the
                // work code name is aliased as cname so it doesn't clash with the location's name
                // column, and the worklocations join carries no NOLOCK hint, unlike the other
                // tables.
                commandString.Append("select e.AllLocations, e.AllWorkCodes,w.worklocationid, w.name, wc.workcodeid, wc.name as cname, ");
                commandString.Append("w.worklocationGroupId, wc.WorkcodeCategoryid ");
                commandString.Append("from Engagement e WITH (NOLOCK) inner join engagementworkdefaults ed WITH (NOLOCK) ");
                commandString.Append("on e.engagementid=ed.engagementid inner join worklocations w on ");
                commandString.Append("w.worklocationid=ed.worklocationid inner join workcodes wc WITH (NOLOCK) on wc.workcodeid=ed.workcodeid ");
                commandString.Append("where e.Engagementid=@engagementId");
                using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, commandString.ToString()))
                {
                    // The Guid constructor throws a FormatException for any non-empty string that
                    // isn't a GUID, so callers must pass a real id or an empty string.
                    db.AddInParameter(dbCommand, "@engagementId", DbType.Guid, new Guid(sEngagementId));
                    using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
                    {
                        // Only the first row is read and there is no ORDER BY, so with several
                        // default rows for one engagement the row returned is whichever the server
                        // yields first.
                        if (rdr.Read())
                        {
                            return new NewProjectTaxationResult(rdr.GetBoolean("AllLocations"), rdr.GetBoolean("AllWorkCodes"), rdr.GetGuid("worklocationid"), rdr.GetString("name"), rdr.GetGuid("workcodeid"), rdr.GetString("cname"),rdr.GetGuid("worklocationGroupId"),rdr.GetGuid("WorkcodeCategoryid"));
                        }
                    }
                }
            }
            // Reached both for an empty id and for an engagement with no matching default rows:
            // both flags false, every GUID empty and both names empty.
            return new NewProjectTaxationResult(false, false, Guid.Empty, "", Guid.Empty, "",Guid.Empty,Guid.Empty);
        }

        /// <summary>
        /// get project taxation level1
        /// </summary>
        /// <param name="sEngagementId"></param>
        /// <param name="sProjectId"></param>
        /// <param name="sType"></param>
        public static DataSet GetProjectTaxLevI(string sEngagementId, string sProjectId, string sType)
        {
            // Returns null rather than an empty DataSet for an empty engagement id, so callers
            // must null-check the result.
            if (sEngagementId.Length > 0)
            {
                SqlDatabase db = CPUtilities.CreateDatabase();
                using (DbCommand dbCommand = CPUtilities.GetStoredProcCommand(db, "GetProjectTaxLevI"))
                {
                    db.AddInParameter(dbCommand, "@EngagementId", DbType.Guid, new Guid(sEngagementId));
                    // An empty project id leaves @ProjectId off the command entirely, so the
                    // procedure uses its own default for it if it declares one; SQL Server raises
                    // an error otherwise.
                    if (sProjectId.Length > 0)
                    {
                        db.AddInParameter(dbCommand, "@ProjectId", DbType.Guid, new Guid(sProjectId));
                    }
                    // The type string is passed unchecked; an empty string is sent as-is.
                    db.AddInParameter(dbCommand, "@Type", DbType.String, sType);
                    return db.ExecuteDataSet(dbCommand);
                }
            }
            return null;
        }

        /// <summary>
        /// get project taxation level2
        /// </summary>
        /// <param name="sEngagementId"></param>
        /// <param name="sProjectId"></param>
        /// <param name="sId"></param>
        /// <param name="sType"></param>
        public static DataSet GetProjectTaxLevII(string sEngagementId, string sProjectId,string sId, string sType)
        {
            if (sEngagementId.Length > 0)
            {
                SqlDatabase db = CPUtilities.CreateDatabase();
                using (DbCommand dbCommand = CPUtilities.GetStoredProcCommand(db, "GetProjectTaxLevII"))
                {
                    // Same engagement and optional project handling as GetProjectTaxLevI.
                    db.AddInParameter(dbCommand, "@EngagementId", DbType.Guid, new Guid(sEngagementId));
                    if (sProjectId.Length > 0)
                    {
                        db.AddInParameter(dbCommand, "@ProjectId", DbType.Guid, new Guid(sProjectId));
                    }
                    // sId has no length check, so an empty sId throws a FormatException here even
                    // when the engagement id is valid.
                    db.AddInParameter(dbCommand, "@WorkLocationGroupId", DbType.Guid, new Guid(sId));
                    db.AddInParameter(dbCommand, "@Type", DbType.String, sType);
                    return db.ExecuteDataSet(dbCommand);
                }
            }
            return null;
        }

        /// <summary>
        /// get engagement billing office
        /// </summary>
        /// <param name="sEngId"></param>
        public static EngBillingOfficeResult GetEngBillingOffice(string sEngId)
        {
            if (sEngId.Length > 0)
            {
                SqlDatabase db = CPUtilities.CreateDatabase();
                StringBuilder commandString = new StringBuilder();
                // The subquery picks the engagement's billing office; an unknown engagement makes
                // it NULL, nothing matches, and the default result below is returned.
                commandString.Append("SELECT BillingOfficeId, Description FROM BillingOffice  WITH (NOLOCK) WHERE BillingOfficeId");
                commandString.Append("=(SELECT BillingOfficeId FROM Engagement  WITH (NOLOCK) WHERE EngagementId=@engId)");
                using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, commandString.ToString()))
                {
                    db.AddInParameter(dbCommand, "@engId", DbType.Guid, new Guid(sEngId));
                    using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
                    {
                        if (rdr.Read())
                        {
                            return new EngBillingOfficeResult(rdr.GetGuid("BillingOfficeId"), rdr.GetString("Description"));
                        }
                    }
                }
            }
            // Default office result: empty GUID and empty description.
            return new EngBillingOfficeResult(Guid.Empty, "");
        }

        /// <summary>
        /// get projected resources
        /// </summary>
        /// <param name="sEngagementId"></param>
        public static DataSet GetProjectedResources(string sEngagementId)
        {
            // Unlike the other lookups, an empty id does not skip the query: it is replaced with
            // the all-zero GUID string so the procedure still runs.
            if (sEngagementId.Length == 0)
            {
                sEngagementId = Guid.Empty.ToString();
            }
            SqlDatabase db = CPUtilities.CreateDatabase();
            using (DbCommand dbCommand = CPUtilities.GetStoredProcCommand(db, "XML_GetProjectedResources"))
            {
                db.AddInParameter(dbCommand, "@EngagementId", DbType.Guid, new Guid(sEngagementId));
                // The logged-in user's id comes from the CSLA global context; a missing entry
                // makes ToString throw a NullReferenceException, and a value that isn't GUID text
                // throws a FormatException.
                db.AddInParameter(dbCommand, "@LoggedInUserId", DbType.Guid,new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                return db.ExecuteDataSet(dbCommand);
            }
        }

        /// <summary>
        /// get function id
        /// </summary>
        /// <param name="sBillingRoleId"></param>
        public static string GetFunctionId(string sBillingRoleId)
        {
            // Stays empty when no role id is given or no qualifying row is found.
            string sFunctionId = string.Empty;
            if (sBillingRoleId.Length > 0)
            {
                SqlDatabase db = CPUtilities.CreateDatabase();
                StringBuilder commandString = new StringBuilder();
                commandString.Append("SELECT FunctionId FROM BillingRole B  WITH (NOLOCK) ");
                // The EXISTS filter returns the role's function only if some non-deleted
                // FunctionDescription row exists for it, so a role whose function descriptions are
                // all deleted yields an empty string.
                commandString.Append("WHERE BillingRoleId = @BrId AND EXISTS(SELECT TOP 1 * FROM FunctionDescription WITH (NOLOCK) ");
                commandString.Append("WHERE FunctionId=B.FunctionId AND Deleted=0)");

                using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, commandString.ToString()))
                {
                    db.AddInParameter(dbCommand, "@BrId", DbType.Guid, new Guid(sBillingRoleId));
                    using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
                    {
                        if (rdr.Read())
                        {
                            // Converts the GUID to its default hyphenated text form, the same form
                            // the other methods accept back through new Guid.
                            sFunctionId = rdr.GetGuid(0).ToString();
                        }
                    }
                }
            }
            return sFunctionId;
        }

        /// <summary>
        /// get project type description
        /// </summary>
        /// <param name="Code"></param>
        public static string GetProjectTypeDesc(string Code)
        {
            // Returns an empty string for an empty code or an unknown code; the code is sent as a
            // string parameter, not parsed.
            string description = string.Empty;
            if (Code.Length > 0)
            {
                SqlDatabase db = CPUtilities.CreateDatabase();
                StringBuilder commandString = new StringBuilder();
                commandString.Append("SELECT Description FROM ProjectType WITH (NOLOCK) WHERE Code=@code");
                using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, commandString.ToString()))
                {
                    db.AddInParameter(dbCommand, "@code", DbType.String, Code);
                    using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
                    {
                        if (rdr.Read())
                        {
                            // Only the first matching description is used.
                            description = rdr.GetString(0);
                        }
                    }
                }
            }
            return description;

        }

        /// <summary>
        /// get project status description
        /// </summary>
        /// <param name="Code"></param>
        public static string GetProjectStatusDesc(string Code)
        {
            // Same shape as GetProjectTypeDesc, but reads the ProjectStatus table.
            string description = string.Empty;
            if (Code.Length > 0)
            {
                SqlDatabase db = CPUtilities.CreateDatabase();
                StringBuilder commandString = new StringBuilder();
                commandString.Append("SELECT Description FROM ProjectStatus WITH (NOLOCK) WHERE Code=@code");
                using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, commandString.ToString()))
                {
                    db.AddInParameter(dbCommand, "@code", DbType.String, Code);
                    using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
                    {
                        if (rdr.Read())
                        {
                            description = rdr.GetString(0);
                        }
                    }
                }
            }
            return description;

        }

        /// <summary>
        /// get engagement customer
        /// </summary>
        /// <param name="sEngId"></param>
        public static EngCustomerResult GetEngCustomer(string sEngId)
        {
            if (sEngId.Length > 0)
            {
                SqlDatabase db = CPUtilities.CreateDatabase();
                StringBuilder commandString = new StringBuilder();
                // Both joins are inner, so an engagement whose billing office has no
                // BillingOfficeInvoiceDefaults row returns nothing and the caller gets the default
                // with both flags false.
                commandString.Append("SELECT C.CustomerId, C.Name, B.ForceProjectStatus, E.SplitBilling FROM ");
                commandString.Append("Customer C WITH (NOLOCK) INNER JOIN Engagement E  WITH (NOLOCK) ON C.CustomerId = E.CustomerId ");
                commandString.Append("INNER JOIN BillingOfficeInvoiceDefaults B WITH (NOLOCK) ON E.BillingOfficeID = B.BillingOfficeID ");
                commandString.Append("where E.engagementId=@engId");
                using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, commandString.ToString()))
                {
                    db.AddInParameter(dbCommand, "@engId", DbType.Guid, new Guid(sEngId));
                    using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
                    {
                        if (rdr.Read())
                        {
                            return new EngCustomerResult(rdr.GetGuid("CustomerId"), rdr.GetString("Name"), rdr.GetBoolean("ForceProjectStatus"), rdr.GetBoolean("SplitBilling"));
                        }
                    }
                }
            }
            // Default customer result for an empty id or no joined row: empty GUID, empty name,
            // both flags false.
            return new EngCustomerResult(Guid.Empty, "", false, false);
        }

        /// <summary>
        /// Load object from resource request
        /// </summary>
        /// <param name="sReqId"></param>
        /// <returns></returns>
        public static LoadFromRequestResult LoadFromRequest(string sReqId)
        {
            if (sReqId.Length > 0)
            {
                SqlDatabase db = CPUtilities.CreateDatabase();
                StringBuilder commandString = new StringBuilder();
                // The query walks from the request to its engagement, then to the customer and the
                // billing office invoice defaults; the engagement name is aliased eName to keep it
                // apart from the customer's Name.
                commandString.Append("SELECT C.CustomerId, C.Name, E.EngagementId, E.name eName, B.ForceProjectStatus, E.SplitBilling FROM ");
                commandString.Append("Customer C WITH (NOLOCK) INNER JOIN Engagement E  WITH (NOLOCK) ON C.CustomerId = E.CustomerId ");
                commandString.Append("INNER JOIN BillingOfficeInvoiceDefaults B WITH (NOLOCK) ON E.BillingOfficeID = B.BillingOfficeID ");
                // All joins are inner, so a request whose engagement lacks a customer or
                // invoice-defaults row returns no row.
                commandString.Append("INNER JOIN Request R WITH (NOLOCK) on R.EngagementId=e.EngagementId WHERE R.requestId=@reqId");
                using (DbCommand dbCommand = CPUtilities.GetSqlStringCommand(db, commandString.ToString()))
                {
                    db.AddInParameter(dbCommand, "@reqId", DbType.Guid, new Guid(sReqId));
                    using (CPSafeDataReader rdr = new CPSafeDataReader(db.ExecuteReader(dbCommand)))
                    {
                        if (rdr.Read())
                        {
                            // Maps customer id and name, engagement id and name, and the two flags
                            // in the order the result constructor takes them.
                            return new LoadFromRequestResult(
                                rdr.GetGuid("CustomerId"), rdr.GetString("Name"),
                                rdr.GetGuid("EngagementId"), rdr.GetString("eName"),
                                rdr.GetBoolean("ForceProjectStatus"), rdr.GetBoolean("SplitBilling"));
                        }
                    }
                }
            }
            // Default for an empty request id or an unmatched request: empty GUIDs, empty names,
            // both flags false.
            return new LoadFromRequestResult(Guid.Empty, "", Guid.Empty, "", false, false);
        }

        /// <summary>
        /// Delete Critical Path Data
        /// </summary>
        /// <param name="projectId"></param>
        public static void DeleteCriticalPathData(string projectId)
        {
            // No length check here: an empty or malformed project id throws a FormatException when
            // the parameter is built, after the connection is already open; the using block still
            // disposes it.
            SqlDatabase database = CPUtilities.CreateDatabase();
            StringBuilder commandString = new StringBuilder();
            commandString.Append("DELETE FROM ProjectCriticalPath WHERE CriticalPathProjectId=@projectId");      

            // The command is run directly with ExecuteNonQuery rather than through the database
            // object, so a connection is created, opened and assigned to it by hand.
            using (SqlConnection cnnDatabase = database.CreateConnection() as SqlConnection)
            {
                cnnDatabase.Open();

                using (DbCommand cmdObj = CPUtilities.GetSqlStringCommand(database, commandString.ToString()))
                {
                    cmdObj.Connection = cnnDatabase;
                    database.AddInParameter(cmdObj, "@projectId", DbType.Guid, new Guid(projectId));
                    // Removes every critical path row for the project; a project with no rows is
                    // not an error.
                    cmdObj.ExecuteNonQuery();
                }
                // The using block's Dispose also closes the connection, including when the command
                // throws and this line is skipped.
                cnnDatabase.Close();
            }
        }

        /// <summary>
        /// Calculate the critical path for the project
        /// </summary>
        public static void CalculateCriticalPathData(string projectId)
        {
            SqlDatabase database = CPUtilities.CreateDatabase();

            // Opens its own connection, separate from DeleteCriticalPathData, so a delete and a
            // recalculation are not in one shared transaction here.
            using (SqlConnection cnnDatabase = database.CreateConnection() as SqlConnection)
            {
                cnnDatabase.Open();

                using (DbCommand calculateCriticalPathCommand =CPUtilities.GetStoredProcCommand(database,"CalculateCriticalPath"))
                {
                    calculateCriticalPathCommand.Connection = cnnDatabase;

                    // As in the delete, the project id is parsed without a length check and throws
                    // a FormatException on an empty or malformed string.
                    database.AddInParameter(calculateCriticalPathCommand, "@ProjectId", DbType.Guid, new Guid(projectId));
                 
                    // Runs the CalculateCriticalPath procedure and ignores its affected-row count.
                    calculateCriticalPathCommand.ExecuteNonQuery();
                }
                cnnDatabase.Close();
            }
        }
        #endregion
    }
}
