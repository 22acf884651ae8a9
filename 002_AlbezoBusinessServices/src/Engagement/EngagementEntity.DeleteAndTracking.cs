/*
 * Deletes an engagement through a stored procedure and then publishes the deletion of each of its
 * projected resources as a demand change. It also offers static read helpers: one returns the
 * alphabetically first work location and work code pairs for a new engagement, and the others
 * return taxation DataSets. Property tracking works in two steps. SetupPropertyTracking snapshots
 * selected values into OriginalValues, and CreateTraceHistoryRecordForUpdate later compares them
 * with the current values to decide whether to add an audit entry with a pipe-delimited trace.
 * UpdateCustomerHistory writes a customer history row inside the caller's transaction when server
 * settings enable it, and child percentage or collection changes re-run business rules.
 */
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.Shared;
using Csla;
using Csla.Data;
using System;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Text;
using System.Web;
using Albezo.BusinessServices.Resource;
using Albezo.BusinessServices.Publishers;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.Framework;
using Microsoft.Practices.EnterpriseLibrary.Data;

using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

using System.Data.Common;

using MoreLinq;
using Albezo.BusinessServices.ResourceScheduling;
using Csla.Core;

namespace Albezo.BusinessServices.Engagement
{
    public partial class EngagementEntity : CPBusinessBase<EngagementEntity>, IChangeTracking, IPropertyTracking, IMetadata
    {
        #region Methods
        /// <summary>
        /// Publishes the demand changes after these specific operations are performed.
        /// </summary>
        private void PublishDemandChanges()
        {
            // If a context entry is missing or is not a Guid, TryParse yields Guid.Empty, so
            // publishing still goes ahead with empty ids instead of throwing.
            Guid.TryParse(ApplicationContext.GlobalContext["LoggedInUser"]?.ToString(), out Guid resourceId);
            Guid.TryParse(ApplicationContext.GlobalContext["SessionId"]?.ToString(), out Guid sessionId);
            // HttpContext.Current is null outside a web request, so the Url passes as null in that
            // case. DemandChanges is sent as it stands, marked as projected demand.
            DemandChangePublisher.PublishDemandChanges(resourceId, sessionId, HttpContext.Current?.Request.Url, DemandChanges, DemandType.Projected);
        }

        /// <summary>
        /// Required to delete a new object from the database.
        /// </summary>
        protected override void DataPortal_DeleteSelf()
        {
            // Wraps the engagement's own id in a criteria object so that self-deletion and
            // criteria deletion share one implementation.
            SingleCriteria<EngagementEntity, Guid> singleCriteria = new SingleCriteria<EngagementEntity, Guid>(this.ReadProperty(engagementIdProperty));
            this.DataPortal_Delete(singleCriteria);
        }

        /// <summary>
        /// Deletes the EngagementEntity object from the database.
        /// </summary>
        protected void DataPortal_Delete(SingleCriteria<EngagementEntity, Guid> criteria)
        {
            // Unlike PublishDemandChanges, this throws when LoggedInUser is missing
            // (NullReferenceException) or is not a Guid (FormatException). It is loaded before the
            // call because the procedure reads it as @ResourceId.
            this.LoadProperty(EngagementEntity.updatedByProperty, new IdentityField<Guid?>(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            SqlDatabase sqlDatabase = CPUtilities.CreateDatabase();
            // The connection is opened explicitly because the command is bound to it by hand. The
            // using blocks close both before any publishing starts.
            using (SqlConnection sqlConnection = (SqlConnection)sqlDatabase.CreateConnection())
            {
                sqlConnection.Open();
                using (DbCommand storedProcCommand = CPUtilities.GetStoredProcCommand(sqlDatabase, "DeleteEngagement"))
                {
                    storedProcCommand.Connection = sqlConnection;
                    sqlDatabase.AddInParameter(storedProcCommand, "@EngagementId", DbType.Guid, criteria.Value);
                    sqlDatabase.AddInParameter(storedProcCommand, "@ResourceId", DbType.Guid, this.ReadProperty(EngagementEntity.updatedByProperty).DBValue);
                    // The output flag is declared with size 1 and read back once the procedure has
                    // run.
                    sqlDatabase.AddOutParameter(storedProcCommand, "@Deleted", DbType.Boolean, 1);
                    storedProcCommand.ExecuteNonQuery();
                    bool flag = Convert.ToBoolean(sqlDatabase.GetParameterValue(storedProcCommand, "@Deleted"));
                }
            }

            // Publishes those projected deletions.
            if (ProjectedResource != null && ProjectedResource.Any())
            {
                // Clearing first means the publish carries only this engagement's projected
                // deletions, one Deleted change per ProjectedResourceID. The whole block is
                // skipped when ProjectedResource is null or empty.
                DemandChanges.Clear();
                foreach (var projectedResource in ProjectedResource)
                {
                    DemandChanges.Add(new DemandChange(ChangeType.Deleted, projectedResource.ProjectedResourceID));
                }
                // Publishing happens only after the delete command has run and its connection has
                // been disposed.
                PublishDemandChanges();
            }
        }

        /// <summary>
        ///  Gets the tax level I and II for a new engagement
        /// </summary>
        /// <returns></returns>
        public static NewEngagementTaxationResult GetNewEngagementTaxationResult()
        {
            // Any part that finds no row keeps its default values, so a caller can get an empty
            // location pair, an empty code pair, or both.
            NewEngagementTaxationResult taxLevelResult = new NewEngagementTaxationResult();
            SqlDatabase db = CPUtilities.CreateDatabase();
            // getting first worklocation group+worklocation combination
            StringBuilder sbQuery = new StringBuilder();
            // TOP 1 with ORDER BY group name then location name picks the alphabetically first
            // pair in which neither side is deleted. For example, groups "East" and "West" with
            // locations "A" and "B" under "East" give East/A.
            sbQuery.Append("SELECT TOP 1 WLG.WorkLocationGroupId,WLG.name as WorkLocationGroup,  WL.WorkLocationId, ");
            sbQuery.Append("WL.name as WorkLocation ");
            sbQuery.Append("FROM WorkLocationGroups WLG  WITH (NOLOCK) INNER JOIN ");
            sbQuery.Append("WorkLocations WL  WITH (NOLOCK) ON WLG.WorkLocationGroupId = WL.WorkLocationGroupId ");
            sbQuery.Append("AND WLG.Deleted = 0 AND WL.Deleted = 0 ");
            sbQuery.Append("ORDER BY WLG.Name, WL.Name ");
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sbQuery.ToString()))
            {
                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    // Only the first row is read; a group with no live locations never appears
                    // because of the inner join.
                    if (reader.Read())
                    {
                        taxLevelResult.worklocationGroupId = reader.GetGuid("WorkLocationGroupId");
                        taxLevelResult.worklocationGroup = reader.GetString("WorkLocationGroup");
                        taxLevelResult.worklocationid = reader.GetGuid("WorkLocationId");
                        taxLevelResult.worklocation = reader.GetString("WorkLocation");
                    }
                }
            }
            // The builder is emptied and reused, so the second query does not carry text from the
            // first.
            sbQuery.Clear();
            // Same selection rule as the location query: the first category by name, then the
            // first code by name, with both not deleted.
            sbQuery.Append("SELECT TOP 1 WCC.WorkCodeCategoryId, WCC.Name as WorkCodeCategory, W.WorkCodeId,  w.name as WorkCode ");
            sbQuery.Append("FROM workCodeCategories WCC  WITH (NOLOCK) INNER JOIN ");
            sbQuery.Append("workCodes W  WITH (NOLOCK) ON WCC.WorkCodeCategoryId = W.WorkCodeCategoryId ");
            sbQuery.Append("AND WCC.Deleted = 0 AND W.Deleted = 0 ");
            sbQuery.Append("ORDER BY WCC.Name, W.Name ");
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sbQuery.ToString()))
            {
                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    if (reader.Read())
                    {
                        taxLevelResult.WorkcodeCategoryid = reader.GetGuid("WorkCodeCategoryId");
                        taxLevelResult.WorkcodeCategory = reader.GetString("WorkCodeCategory");
                        taxLevelResult.workcodeid = reader.GetGuid("WorkCodeId");
                        taxLevelResult.workcode = reader.GetString("WorkCode");
                    }
                }
            }

            return taxLevelResult;
        }

        /// <summary>
        /// Returns the Engagement Tax Levels I
        /// </summary>
        /// <param name="sType">l for worklocation, c for workcode</param>
        /// <returns>Fetches a list of worklocationgroup names if sType==l, otherwise a list of workcodecategory names</returns>
        public static DataSet GetEngagementTaxLevI(string sType)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
           
            StringBuilder sbTaxLevI = new StringBuilder();
            // The comparison is exact and case-sensitive, so any value other than "l" (including
            // "L", "c" or null) selects work code categories.
            if (sType == "l")
            {
                sbTaxLevI.Append("select w.worklocationgroupid, w.Name as WorkLocationGroup, w.Description ");
                sbTaxLevI.Append("from WorklocationGroups w  WITH (NOLOCK) where w.deleted= 0 order by name");
            }
            else
            {
                sbTaxLevI.Append("select w.workCodeCategoryid, w.Name, w.Description  ");
                sbTaxLevI.Append("from WorkCodeCategories w  WITH (NOLOCK) where w.deleted= 0 order by name ");
            }

            // The DataSet is returned from inside the using block, so the command is disposed
            // after the query has run.
            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sbTaxLevI.ToString()))
            {
                //executing the SQL Query and return result
                return db.ExecuteDataSet(cmd);
            }
        }

        /// <summary>
        /// Returns the Engagement Tax Levels II
        /// </summary>
        /// <param name="sId">
        /// if sType == l sId is worklocationgroupid, otherwise it is workcodecategoryid
        /// </param>
        /// <param name="sType">l for locations, c for codes</param>
        /// <returns>Fetches a list of worklocation names or workcode names</returns>
        public static DataSet GetEngagementTaxLevII(string sEngagementId, string sId, string sType)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "GetEngagementWorkLocations"))
            {
                // new Guid throws FormatException for text that is not a Guid, and
                // ArgumentNullException for null, before any database work. sType is passed to the
                // procedure unchanged.
                db.AddInParameter(cmd, "@EngagementId", DbType.Guid, new Guid(sEngagementId));
                db.AddInParameter(cmd, "@Id", DbType.Guid, new Guid(sId));
                db.AddInParameter(cmd, "@Type", DbType.String, sType);
                //executing the Stored Procedure and return result
                return db.ExecuteDataSet(cmd);
            }
        }

        /// <summary>
        /// Returns the Engagement Taxations
        /// </summary>
        /// <param name="sEngagementId">
        /// Id of the engagement to get taxations for
        /// </param>
        /// <param name="sType">l for locations, c for codes or  all for both types</param>
        /// <returns>Fetches a list of taxations based on type</returns>
        public static DataSet GetEngagementTaxations(string sEngagementId, string sType)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();

            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "API_GetEngWorkLocations"))
            {
                // The parameter name @sEngagementId differs from the @EngagementId used by the
                // other procedures and must match this procedure's declaration.
                db.AddInParameter(cmd, "@sEngagementId", DbType.Guid, new Guid(sEngagementId));
                db.AddInParameter(cmd, "@Type", DbType.String, sType);
                //executing the stored procedure and return result
                return db.ExecuteDataSet(cmd);
            }
        }

        /// <summary>
        /// Returns the Engagement Default Taxations
        /// </summary>
        /// <param name="sEngagementId">
        /// Id of the engagement to get taxations for
        /// </param>
        /// <returns>Fetches the default taxations of the engagement</returns>
        public static DataSet GetEngagementDefaultTaxations(string sEngagementId)
        {
            SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder sbtaxdefaults = new StringBuilder();
            // All columns of the defaults table are returned, so the DataSet's shape follows that
            // table's schema.
            sbtaxdefaults.Append("SELECT ew.* ");
            sbtaxdefaults.Append("FROM   engagementworkdefaults ew WITH (NOLOCK) ");
            sbtaxdefaults.Append("       INNER JOIN engagement e ");
            sbtaxdefaults.Append("         ON e.engagementid = ew.engagementid ");
            // The join on a non-deleted engagement makes a deleted engagement return an empty
            // table even if its defaults rows still exist.
            sbtaxdefaults.Append("            AND e.deleted = Cast(0 AS BIT) ");
            sbtaxdefaults.Append("WHERE  e.engagementid = @EngagementId");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sbtaxdefaults.ToString()))
            {
                // The engagement id is bound as a parameter rather than concatenated, and a
                // malformed id throws here before the query runs.
                db.AddInParameter(cmd, "@EngagementId", DbType.Guid, new Guid(sEngagementId));
                //executing the SQL Query and return result
                return db.ExecuteDataSet(cmd);
            }
        }

        #region Property Tracking

        /// <summary>
        /// Original values of the tracked properties, saved through SetupPropertyTracking()
        /// and compared when the trace history record is created.
        /// </summary>
        public MobileDictionary<string, IDataField> OriginalValues { get; set; }

        /// <summary>
        /// Adds the tracked managed properties of this business object to the
        /// originalValues collection which are then checked when the business object is saved.
        /// </summary>
        public void SetupPropertyTracking()
        {
            // Each call replaces the previous snapshot, so the values compared later are those
            // present at the most recent call.
            OriginalValues = new MobileDictionary<string, IDataField>();

            DataField<decimal?> ContractAmountDF = new DataField<decimal?>(ReadProperty(contractAmountProperty));
            OriginalValues.Add("ContractAmount", ContractAmountDF);

            DataField<string> ContractNumberDF = new DataField<string>(ReadProperty(contractNumberProperty));
            OriginalValues.Add("ContractNumber", ContractNumberDF);

            DataField<IdentityField<Guid?>> ContractTypeDF;
            // A null contract type is stored as an IdentityField holding Guid.Empty, so the later
            // cast and .Id access in the update comparison never meet a null.
            if (ReadProperty(contractTypeProperty) == null)
            {
                ContractTypeDF = new DataField<IdentityField<Guid?>>(new IdentityField<Guid?>(Guid.Empty));
            }
            else
            {
                ContractTypeDF = new DataField<IdentityField<Guid?>>(ReadProperty(contractTypeProperty));
            }
            OriginalValues.Add("ContractType", ContractTypeDF);

            DataField<SmartDate> EffectiveDateDF = new DataField<SmartDate>(ReadProperty(effectiveDateProperty));
            OriginalValues.Add("EffectiveDate", EffectiveDateDF);

            DataField<SmartDate> ContractEndDateDF = new DataField<SmartDate>(ReadProperty(contractEndDateProperty));
            OriginalValues.Add("ContractEndDate", ContractEndDateDF);

            // UseAddress is one-based when set and null when no address is chosen; the snapshot
            // keeps the null.
            DataField<int?> UseAddressDF = new DataField<int?>(ReadProperty(useAddressProperty));
            OriginalValues.Add("UseAddress", UseAddressDF);

            DataField<IdentityField<Guid?>> MainContactDF;
            if (ReadProperty(mainContactProperty) == null)
            {
                // Main contact gets the same null-to-Guid.Empty substitution as contract type.
                MainContactDF = new DataField<IdentityField<Guid?>>(new IdentityField<Guid?>(Guid.Empty));
            }
            else
            {
                MainContactDF = new DataField<IdentityField<Guid?>>(ReadProperty(mainContactProperty));
            }
            OriginalValues.Add("MainContact", MainContactDF);

            DataField<string> UpdatesDF = new DataField<string>(ReadProperty(UpdatesProperty));
            OriginalValues.Add("Updates", UpdatesDF);

            // Stored under the key "TaxOnRecord" from taxOnRecordDateProperty, and compared later
            // with TaxOnRecordDate.
            DataField<bool> TaxOnRecordDF = new DataField<bool>(ReadProperty(taxOnRecordDateProperty));
            OriginalValues.Add("TaxOnRecord", TaxOnRecordDF);

            // This snapshot is taken, but the update comparison decides on split billing through
            // SplitBillingChanged instead.
            DataField<bool> SplitBillingDF = new DataField<bool>(ReadProperty(splitBillingProperty));
            OriginalValues.Add("SplitBilling", SplitBillingDF);
        }

        public void CreateTraceHistoryRecordForInsert()
        {
            // Builds an audit item with the insert-format trace and the current amount, dates,
            // split change date and Updates text as its details.
            EngagementAuditEntity audit = EngagementAudit.NewItem();
            audit.Trace = GenerateTraceForInsert();
            audit.Details = Updates;
            audit.ContractAmount = ContractAmount;
            audit.EffectiveDate = EffectiveDate;
            audit.ContractEndDate = ContractEndDate;
            audit.SplitChangeDate = SplitChangeDate;
        }

        public String GenerateTraceForInsert()
        {
            // The trace fields are, in order: contract number, contract type, main contact,
            // address index, address block and tax flag, separated by "|".
            StringBuilder sbTraceHistoryResult = new StringBuilder();
            sbTraceHistoryResult.Append(this.ContractNumber);
            sbTraceHistoryResult.Append("|");

            sbTraceHistoryResult.Append(Albezo.CommonServices.Utility.FormatGuid(this.ContractType.DBValue.ToString(), false));
            sbTraceHistoryResult.Append("|");

            sbTraceHistoryResult.Append(Albezo.CommonServices.Utility.FormatGuid(this.MainContact.DBValue.ToString(), false));
            sbTraceHistoryResult.Append("|");

            // The stored index is one less than UseAddress, for example UseAddress 2 gives "1".
            // When UseAddress is null the boxed null appends nothing, which leaves an empty field.
            sbTraceHistoryResult.Append(this.UseAddress == null ? null : this.UseAddress - 1);
            sbTraceHistoryResult.Append("|");

            if (this.UseAddress != null)
            {
                CheckCommand checkCommand;

                // With no main contact, the address is looked up by customer alone, passing a null
                // contact id.
                if (this.MainContact.IsEmpty)
                {
                    checkCommand = CheckCommand.GetAddress((Guid?)this.CustomerId.DBValue, null, ((int)this.UseAddress) - (1), true);
                }
                else
                {
                    checkCommand = CheckCommand.GetAddress((Guid?)this.CustomerId.DBValue, (Guid?)this.MainContact.DBValue, (int)this.UseAddress - (1), true);
                }

                // An empty address is replaced by 12 pipes, and the following "|" makes 13. That
                // is the same count as the branch with no address, so later fields keep their
                // positions.
                if (checkCommand.Address != "")
                {
                    sbTraceHistoryResult.Append(checkCommand.Address);
                }
                else
                {
                    sbTraceHistoryResult.Append("||||||||||||");
                }

                sbTraceHistoryResult.Append("|");
            }
            else
            {
                sbTraceHistoryResult.Append("|||||||||||||");
            }

            // The final field is "2" when tax is on record date and "1" otherwise.
            if (TaxOnRecordDate)
            {
                sbTraceHistoryResult.Append("2");
            }
            else
            {
                sbTraceHistoryResult.Append("1");
            }
            return sbTraceHistoryResult.ToString();
        }
        public void CreateTraceHistoryRecordForUpdate()
        {
            //1 - edit description
            // 2 - edit expense

            MobileList<string> contList = new MobileList<string>();
            contList.Add("96095"); //desc_change
            contList.Add("96096"); //exp_change

            // The page content strings are loaded before the comparison, so this lookup runs even
            // when no audit record is added.
            BusinessRulesLoaderCommand pageCont = BusinessRulesLoaderCommand.Execute(contList, "EngagementEntity");

            //If ANY of these properties have changed then add in a trace history record normally. Otherwise don't add one.
            //CONTRACT AMOUNT
            //EFFECTIVE DATE
            //CONTRACT NUMBER
            //CONTRACT TYPE
            //UPDATES - Changes to the Address Detail control
            //CONTRACT END DATE
            //ADDRESS DETIAL FOR CONTRACT ADDRESS
            //MAIN CONTACT
            //SPLIT BILLING
            //TAX ON REC DATE


            if (
                //CONTRACT AMOUNT
                (decimal?)(this.OriginalValues["ContractAmount"].Value) == this.ContractAmount &&

                //CONTRACT NUMBER
                string.Equals((string)(this.OriginalValues["ContractNumber"].Value), this.ContractNumber) &&

                //CONTRACT TYPE
                ((this.ContractType.IsEmpty &&
                (((IdentityField<Guid?>)this.OriginalValues["ContractType"].Value).Id.ToString() == NULLID)
                    ||
                ((IdentityField<Guid?>)this.OriginalValues["ContractType"].Value).Id.Equals(this.ContractType.DBValue))) &&

                //EFFECTIVE DATE
                (((SmartDate)this.OriginalValues["EffectiveDate"].Value) == this.EffectiveDate) &&

                //CONTRACT END DATE
                (((SmartDate)this.OriginalValues["ContractEndDate"].Value) == this.ContractEndDate) &&
                //ADDRESS DETIAL FOR CONTRACT ADDRESS
                //UPDATES - Changes to the Address Detail control
                ((int?)(this.OriginalValues["UseAddress"].Value) == this.UseAddress) &&
                //MAIN CONTACT
                (((IdentityField<Guid?>)this.OriginalValues["MainContact"].Value).Id.Equals(this.MainContact.DBValue))  && 
                //UPDATES - Changes to the Address Detail control
                ((string)this.OriginalValues["Updates"].Value == this.Updates) &&
                //SPLIT BILLING
                !(this.SplitBillingChanged) &&
                //TAX ON REC DATE
                (bool)this.OriginalValues["TaxOnRecord"].Value == this.TaxOnRecordDate
            )
            {
                //DON'T ADD A TRACE HISTORY RECORD
                //DO NOTHING
            }
            else
            {
                //ADD A NEW TRACE HISTORY RECORD
                EngagementAuditEntity audit = EngagementAudit.NewItem();
                // Reaching this branch means at least one tracked value differs from its snapshot.
                // Contract type counts as unchanged when it is empty now and its snapshot id
                // equals NULLID, or when the ids are equal. The casts read OriginalValues by key,
                // so SetupPropertyTracking must have run first, or a null or missing-key exception
                // is thrown.
                audit.Trace = GenerateTraceForUpdate();
                if (this.SplitBillingChanged)
                {
                    // The current split billing value chooses the prefix: page content "96095"
                    // when it is now on, "96096" when it is off. The Updates text is appended
                    // after it.
                    if (this.ReadProperty(splitBillingProperty))
                    {
                        audit.Details = pageCont.PageContent.GetPageContentValue("96095") + this.Updates;
                    }
                    else
                    {
                        audit.Details = pageCont.PageContent.GetPageContentValue("96096") + this.Updates;
                    }
                }
                else
                {
                    audit.Details = this.Updates;
                }
                // The audit keeps the current, post-change values, not the snapshot values.
                audit.ContractAmount = ContractAmount;
                audit.EffectiveDate = EffectiveDate;
                audit.ContractEndDate = ContractEndDate;
                audit.SplitChangeDate = SplitChangeDate;
                // The audit entry joins the EngagementAudit collection only on this branch.
                EngagementAudit.Add(audit);
            }
        }

        public String GenerateTraceForUpdate()
        {
            /*
             * The two methods GenerateTraceForInsert(), GenerateTraceForUpdate are the same as of now, so GenerateTraceForInsert() is called from here.
             */
            return GenerateTraceForInsert();
        }
        #endregion

        /// <summary>
        /// Update the CustomerHistory table for a given Engagement
        /// </summary>
        private void UpdateCustomerHistory(DbTransaction tx)
        {
            string resName = string.Empty;
            StringBuilder creation = new StringBuilder();
            // Each part reuses the caller's transaction connection; the settings query simply
            // checks whether any server settings row has customer history tracking switched on.
            SqlDatabase sqldb = CPUtilities.CreateDatabase();
            StringBuilder sb = new StringBuilder();
            sb.Append("SELECT  * ");
            sb.Append("FROM    dbo.ServerSettings WITH (NOLOCK) ");
            sb.Append("WHERE   CustomerHistoryTracking = 1 ");
            DbCommand servercmd = CPUtilities.GetSqlStringCommand(sqldb, sb.ToString());
            servercmd.Connection = tx.Connection;
            using (CPSafeDataReader servreader = new CPSafeDataReader(sqldb.ExecuteReader(servercmd)))
            {
                servercmd.Dispose();
                // With no matching settings row, nothing is written and the method returns
                // silently.
                if (servreader.Read())
                {
                    // Two page content strings are loaded as the labels for the trace segments.
                    PageContentNameValueList pagecont = PageContentNameValueList.GetStrings(new string[2] { "64466", "64370" });
                    //Get the ResourceID
                    Guid loggedInUserId = new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString());
                    // GetResourceInfo returns null on any failure. In that case the resource name
                    // stays empty and CreatedBy falls back to the logged-in user id.
                    ResourceInfo res = GetResourceInfo(loggedInUserId);
                    if (res != null)
                    {
                        resName = res.Name;
                    }
                    // Each segment has the form "label|2||value|1||". For example, label "X" and
                    // engagement name "Alpha" give "X|2||Alpha|1||", and the resource segment
                    // follows it directly.
                    creation.AppendFormat("{0}|2||{1}|1||", pagecont.GetPageContentValue("64370"), Name);
                    creation.AppendFormat("{0}|2||{1}|1||", pagecont.GetPageContentValue("64466"), resName);

                    //make sql call here to save to customer history, string without join tables
                    sb = new StringBuilder();
                    sb.Append("INSERT INTO dbo.CustomerHistory (");
                    sb.Append("            CustomerId ");
                    sb.Append("            ,HistoryId ");
                    // The ReferenceId column, its value placeholder and its parameter are each
                    // added only when an opportunity id is present. All three checks must stay in
                    // step, or the column and value counts will not match.
                    if (!ReadProperty(opportunityIdProperty).IsEmpty)
                    {
                        sb.Append("            ,ReferenceId ");
                    }
                    sb.Append("            ,CustomerHistoryType ");
                    sb.Append("            ,Filter ");
                    sb.Append("            ,Trace ");
                    sb.Append("            ,Comments ");
                    sb.Append("            ,CreatedBy) ");
                    sb.Append("VALUES      (");
                    sb.Append("            @CustomerId ");
                    // HistoryId is generated by the database, and Filter is always inserted as 0.
                    sb.Append("            ,newId() ");
                    if (!ReadProperty(opportunityIdProperty).IsEmpty)
                    {
                        sb.Append("            ,@ReferenceId ");
                    }
                    sb.Append("            ,@CustomerHistoryType ");
                    sb.Append("            ,0 ");
                    sb.Append("            ,@Trace ");
                    sb.Append("            ,@Comments ");
                    sb.Append("            ,@CreatedBy) ");

                    using (DbCommand cmd = CPUtilities.GetSqlStringCommand(sqldb, sb.ToString()))
                    {
                        // Enlisting in the caller's transaction makes the history row commit or
                        // roll back together with the rest of that save.
                        cmd.Connection = tx.Connection;
                        cmd.Transaction = tx;
                        sqldb.AddInParameter(cmd, "@CustomerId", DbType.Guid, ReadProperty(customerIdProperty).Id);
                        if (!ReadProperty(opportunityIdProperty).IsEmpty)
                        {
                            sqldb.AddInParameter(cmd, "@ReferenceId", DbType.Guid, ReadProperty(opportunityIdProperty).Id);
                        }
                        sqldb.AddInParameter(cmd, "@CustomerHistoryType", DbType.String, "Engagement");
                        sqldb.AddInParameter(cmd, "@Trace", DbType.String, creation.ToString());
                        sqldb.AddInParameter(cmd, "@Comments", DbType.String, String.Empty);
                        // Casting one branch to object gives the conditional a common type, so
                        // either the resource id or the logged-in id can be bound.
                        sqldb.AddInParameter(cmd, "@CreatedBy", DbType.Guid, res != null ? (object)res.ResourceId : loggedInUserId);
                        cmd.ExecuteNonQuery();
                    }
                }
            }
        }

        private static ResourceInfo GetResourceInfo(Guid resourceId)
        {
            ResourceInfo resourceInfo = null;
            try
            {
                // Any exception from the lookup is swallowed and leaves the result null, so
                // callers must handle null rather than catch errors.
                resourceInfo = ResourceInfo.GetActiveResource(resourceId);
            }
            catch (Exception)
            {
            }

            return resourceInfo;
        }
        protected override void OnChildChanged(ChildChangedEventArgs e)
        {
            // Only a child change to "Percentage", or an item being added to or removed from a
            // child collection, re-runs this object's rules. Other collection actions such as
            // Replace or Reset are compared by their enum names and do not match.
            if (e.PropertyChangedArgs != null && e.PropertyChangedArgs.PropertyName == "Percentage")
            {
                BusinessRules.CheckRules();
            }
            else if (e.CollectionChangedArgs != null)
            {
                if (e.CollectionChangedArgs.Action.ToString() == "Remove" || e.CollectionChangedArgs.Action.ToString() == "Add")
                {
                    BusinessRules.CheckRules();
                }
            }

            // The base handler runs on every change, whether or not the rules were re-checked.
            base.OnChildChanged(e);
        }

        #endregion
    }
}
