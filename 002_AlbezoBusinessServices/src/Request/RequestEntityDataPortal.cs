/*
 * Writes a request entity, or a request template, back to the database for CSLA save and delete,
 * using stored procedures on one shared SqlConnection. Updating a request runs daRequest_Update,
 * then applies the demand XML through UpdateXml, writes a trace history record, saves child
 * objects on the same connection, may send a push notification and finally publishes the collected
 * DemandChanges. Deleting a request removes it by id and queues a delete change for every loaded
 * demand before publishing. Templates take a shorter path with their own procedures and no demand
 * handling, children or publishing. The IsRequestTemplate flag read from the object's current
 * state picks the path in both update and delete.
 */
using System;
using System.Xml;
using Csla;
using Csla.Core;
using System.Data;
using System.Data.SqlClient;
using System.Data.Common;
using System.Linq;
using System.Xml.Linq;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.Shared;
using Albezo.BusinessServices.Publishers;
using Albezo.CommonServices.Framework;
using Albezo.BusinessServices.ResourceScheduling;
using System.Web;

namespace Albezo.BusinessServices.Request
{
    public partial class RequestEntity : CPBusinessBase<RequestEntity>
    {
        /// <summary>
        /// Field values as they were before editing, keyed by name; DataPortal_Update reads the
        /// "AssignmentId" entry, so the dictionary must be set and hold that key before a request
        /// (non-template) is saved.
        /// </summary>
        public MobileDictionary<string, IDataField> OriginalValues { get; set; }

        /// <summary>
        /// Overrides method in CPBusinessBase
        /// </summary>
        protected override void DataPortal_Update()
        {
            //if there is an exception on the child save or something, we want
            //to ensure we won't publish demand changes twice for a single Save operation
            DemandChanges.Clear();

            // When the creator's Id prints as empty text, UpdatedBy is taken from the logged-in
            // user in GlobalContext; that entry must then hold text in Guid format or the Guid
            // constructor throws before any database work.
            if (ReadProperty(CreatedByProperty).Id.ToString() == string.Empty)
            {
                LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            }
            // The one connection opened here is passed to UpdateXml and to the child updates, so
            // every command of this save runs on it.
            var db = CPUtilities.CreateDatabase();
            using (SqlConnection connection = (SqlConnection)db.CreateConnection())
            {
                connection.Open();

                // Requests and templates share this object but are stored by different procedures
                // with different parameter sets.
                if (!ReadProperty(IsRequestTemplateProperty))
                {
                    using (DbCommand actualCommand = CPUtilities.GetStoredProcCommand(db, "daRequest_Update"))
                    {
                        actualCommand.Connection = connection;
                        db.AddInParameter(actualCommand, "@RequestId", System.Data.DbType.Guid, ReadProperty(RequestIdProperty));
                        db.AddInParameter(actualCommand, "@RequestType", System.Data.DbType.String, ReadProperty(RequestTypeProperty).Id);
                        db.AddInParameter(actualCommand, "@RequestPriority", System.Data.DbType.Guid, ReadProperty(RequestPriorityProperty).Id);
                        db.AddInParameter(actualCommand, "@RequestStatus", System.Data.DbType.String, ReadProperty(RequestStatusProperty).Id);
                        db.AddInParameter(actualCommand, "@HelpDeskId", System.Data.DbType.Guid, ReadProperty(HelpDeskIdProperty).Id);
                        // DBValue is used for the optional links (resource, queue, category,
                        // parent and so on), while Id is passed for the others.
                        db.AddInParameter(actualCommand, "@ResourceId", System.Data.DbType.Guid, ReadProperty(ResourceIdProperty).DBValue);
                        db.AddInParameter(actualCommand, "@QueueId", System.Data.DbType.Guid, ReadProperty(QueueIdProperty).DBValue);
                        db.AddInParameter(actualCommand, "@Product", System.Data.DbType.Guid, ReadProperty(ProductProperty).Id);
                        db.AddInParameter(actualCommand, "@Quantity", System.Data.DbType.Int16, ReadProperty(QuantityProperty));
                        db.AddInParameter(actualCommand, "@RequestCategory", System.Data.DbType.Guid, ReadProperty(RequestCategoryProperty).DBValue);
                        db.AddInParameter(actualCommand, "@RequestSubCategory", System.Data.DbType.Guid, ReadProperty(RequestSubCategoryProperty).DBValue);
                        db.AddInParameter(actualCommand, "@Description", System.Data.DbType.String, ReadProperty(DescriptionProperty));
                        db.AddInParameter(actualCommand, "@Details", System.Data.DbType.String, ReadProperty(DetailsProperty));
                        db.AddInParameter(actualCommand, "@Cause", System.Data.DbType.String, ReadProperty(CauseProperty));
                        db.AddInParameter(actualCommand, "@Solution", System.Data.DbType.String, ReadProperty(SolutionProperty));
                        db.AddInParameter(actualCommand, "@DateRequired", System.Data.DbType.Date, DateRequired.DBValue);
                        db.AddInParameter(actualCommand, "@Suspend", System.Data.DbType.Byte, ReadProperty(SuspendProperty));
                        db.AddInParameter(actualCommand, "@CreatedTimezone", System.Data.DbType.String, ReadProperty(CreatedTimezoneProperty));
                        db.AddInParameter(actualCommand, "@ParentRequestId", System.Data.DbType.Guid, ReadProperty(ParentRequestIdProperty).DBValue);
                        db.AddInParameter(actualCommand, "@ReferenceNumber", System.Data.DbType.String, ReadProperty(ReferenceNumberProperty));
                        db.AddInParameter(actualCommand, "@Responsible", System.Data.DbType.Guid, ReadProperty(ResponsibleProperty).Id);
                        db.AddInParameter(actualCommand, "@EstimatedHours", System.Data.DbType.Decimal, ReadProperty(EstimatedHoursProperty));
                        db.AddInParameter(actualCommand, "@ServicesCost", System.Data.DbType.Decimal, ReadProperty(ServicesCostProperty));
                        db.AddInParameter(actualCommand, "@ExpenseCost", System.Data.DbType.Decimal, ReadProperty(ExpenseCostProperty));
                        db.AddInParameter(actualCommand, "@ProductCost", System.Data.DbType.Decimal, ReadProperty(ProductCostProperty));
                        // Same test as the one above: with no creator id the UpdatedBy value
                        // loaded from GlobalContext is sent; otherwise the creator's Id is sent as
                        // @UpdatedBy.
                        if(ReadProperty(CreatedByProperty).Id.ToString() == string.Empty)
                        {
                            db.AddInParameter(actualCommand, "@UpdatedBy", System.Data.DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                        }
                        else {
                            db.AddInParameter(actualCommand, "@UpdatedBy", System.Data.DbType.Guid, ReadProperty(CreatedByProperty).Id);
                        }
                        db.AddInParameter(actualCommand, "@ProjectId", System.Data.DbType.Guid, ReadProperty(ProjectIdProperty).Id);
                        // Output parameter filled by the procedure; its value is copied into
                        // CanBookTime once the command has run.
                        db.AddOutParameter(actualCommand, "@CanBookTime", System.Data.DbType.Boolean, 100);

                        actualCommand.ExecuteNonQuery();
                        // Convert.ToBoolean turns the returned value into the CanBookTime
                        // property.
                        LoadProperty(CanBookTimeProperty, Convert.ToBoolean(db.GetParameterValue(actualCommand, "@CanBookTime")));
                    }

                    // Demand XML is handled only when some text is present; UpdateXml also copes
                    // with text that does not parse.
                    if (ReadProperty(DemandsXMLProperty) != string.Empty)
                    {
                        // Passing "update" makes UpdateXml send UpdatedBy, not CreatedBy, as the
                        // acting resource.
                        UpdateXml(connection, "update");
                    }

                    this.CreateTraceHistoryRecordForUpdate();

                    // Child objects are saved after the parent row and on the same connection, so
                    // they see the parent's updated state.
                    FieldManager.UpdateChildren(connection);

                    // A push notification is sent when the original assignment was null, or when a
                    // resource id is now set and its text differs from the original one; for
                    // example, an original of null always notifies, and a resource changing from
                    // one Guid to another does too.
                    if (OriginalValues["AssignmentId"].Value == null || (ReadProperty(ResourceIdProperty) != null && ReadProperty(ResourceIdProperty).Id.HasValue && ReadProperty(ResourceIdProperty).Id.ToString() != OriginalValues["AssignmentId"].Value.ToString()))
                        CreatePushNotification();

                    // Publishes whatever UpdateXml and the steps before it added to DemandChanges;
                    // the list was cleared at the start of this method, so only this save's
                    // changes go out.
                    PublishDemandChanges();
                }
                else
                {
                    // The template path skips demand XML, trace history, children, notifications
                    // and publishing.
                    using (DbCommand actualCommand = CPUtilities.GetStoredProcCommand(db, "daRequestTemplate_Update"))
                    {
                        actualCommand.Connection = connection;
                        db.AddInParameter(actualCommand, "@RequestTemplateId", System.Data.DbType.Guid, ReadProperty(RequestIdProperty));
                        db.AddInParameter(actualCommand, "@RequestType", System.Data.DbType.String, ReadProperty(RequestTypeProperty).Id);
                        db.AddInParameter(actualCommand, "@RequestPriority", System.Data.DbType.Guid, ReadProperty(RequestPriorityProperty).Id);
                        db.AddInParameter(actualCommand, "@HelpDeskId", System.Data.DbType.Guid, ReadProperty(HelpDeskIdProperty).Id);
                        db.AddInParameter(actualCommand, "@ResourceId", System.Data.DbType.Guid, ReadProperty(ResourceIdProperty).DBValue);
                        db.AddInParameter(actualCommand, "@QueueId", System.Data.DbType.Guid, ReadProperty(QueueIdProperty).DBValue);
                        db.AddInParameter(actualCommand, "@Product", System.Data.DbType.Guid, ReadProperty(ProductProperty).Id);
                        db.AddInParameter(actualCommand, "@Quantity", System.Data.DbType.Int16, ReadProperty(QuantityProperty));
                        db.AddInParameter(actualCommand, "@RequestCategory", System.Data.DbType.Guid, ReadProperty(RequestCategoryProperty).DBValue);
                        db.AddInParameter(actualCommand, "@RequestSubCategory", System.Data.DbType.Guid, ReadProperty(RequestSubCategoryProperty).DBValue);
                        db.AddInParameter(actualCommand, "@Description", System.Data.DbType.String, ReadProperty(DescriptionProperty));
                        db.AddInParameter(actualCommand, "@Details", System.Data.DbType.String, ReadProperty(DetailsProperty));
                        db.AddInParameter(actualCommand, "@Cause", System.Data.DbType.String, ReadProperty(CauseProperty));
                        db.AddInParameter(actualCommand, "@Solution", System.Data.DbType.String, ReadProperty(SolutionProperty));
                        db.AddInParameter(actualCommand, "@DateRequired", System.Data.DbType.Date, DateRequired.DBValue);
                        db.AddInParameter(actualCommand, "@Suspend", System.Data.DbType.Byte, ReadProperty(SuspendProperty));
                        db.AddInParameter(actualCommand, "@CreatedTimezone", System.Data.DbType.String, ReadProperty(CreatedTimezoneProperty));
                        db.AddInParameter(actualCommand, "@ParentRequestId", System.Data.DbType.Guid, ReadProperty(ParentRequestIdProperty).DBValue);
                        db.AddInParameter(actualCommand, "@ReferenceNumber", System.Data.DbType.String, ReadProperty(ReferenceNumberProperty));
                        db.AddInParameter(actualCommand, "@Responsible", System.Data.DbType.Guid, ReadProperty(ResponsibleProperty).Id);
                        db.AddInParameter(actualCommand, "@EstimatedHours", System.Data.DbType.Decimal, ReadProperty(EstimatedHoursProperty));
                        db.AddInParameter(actualCommand, "@ServicesCost", System.Data.DbType.Decimal, ReadProperty(ServicesCostProperty));
                        db.AddInParameter(actualCommand, "@ExpenseCost", System.Data.DbType.Decimal, ReadProperty(ExpenseCostProperty));
                        db.AddInParameter(actualCommand, "@ProductCost", System.Data.DbType.Decimal, ReadProperty(ProductCostProperty));
                        // Unlike the request path, @UpdatedBy here is always the UpdatedBy value,
                        // whatever CreatedBy holds.
                        db.AddInParameter(actualCommand, "@UpdatedBy", System.Data.DbType.Guid, ReadProperty(UpdatedByProperty).DBValue);
                        db.AddInParameter(actualCommand, "@ProjectId", System.Data.DbType.Guid, ReadProperty(ProjectIdProperty).Id);
                        // The template name is stored from the RequestNum property.
                        db.AddInParameter(actualCommand, "@TemplateName", System.Data.DbType.String, ReadProperty(RequestNumProperty));
                        db.AddInParameter(actualCommand, "@CustomerId", System.Data.DbType.Guid, ReadProperty(CustomerIdProperty).Id);
                        db.AddInParameter(actualCommand, "@EngagementId", System.Data.DbType.Guid, ReadProperty(EngagementIdProperty).Id);
                        db.AddInParameter(actualCommand, "@Initiator", System.Data.DbType.Guid, ReadProperty(InitiatorProperty).Id);

                        actualCommand.ExecuteNonQuery();
                    }
                }
            }
        }

        /// <summary>
        /// Overrides method in CPBusinessBase.
        /// </summary>
        protected override void DataPortal_DeleteSelf()
        {
            // Deletes by this object's own RequestId, so DeleteSelf and an explicit delete reach
            // the same code.
            DataPortal_Delete(new SingleCriteria<RequestEntity, Guid>(RequestId));
        }

        /// <summary>
        /// Deletes the Request object.
        /// </summary>
        /// <param name="criteria">The primary key of the data to delete.</param>
        protected void DataPortal_Delete(SingleCriteria<RequestEntity, Guid> criteria)
        {
            // Which procedure runs is chosen from this object's IsRequestTemplate flag, not from
            // the criteria.
            var db = CPUtilities.CreateDatabase();
            using (SqlConnection connection = (SqlConnection)db.CreateConnection())
            {
                connection.Open();

                // A request delete removes the row and then tells subscribers that its loaded
                // demands are gone.
                if (!ReadProperty(IsRequestTemplateProperty))
                {
                    using (DbCommand command = CPUtilities.GetStoredProcCommand(db, "DeleteRequestById"))
                    {
                        command.Connection = connection;
                        // The criteria value is the only key sent; the procedure does the rest of
                        // the removal.
                        db.AddInParameter(command, "@ReqId", DbType.Guid, criteria.Value);
                        command.ExecuteNonQuery();
                    }

                    // With no demands loaded there is nothing to publish, so the method returns
                    // after the delete without calling the publisher.
                    if (Demands == null || !Demands.Any())
                        return;

                    //prepare and publish demand changes
                    DemandChanges.Clear();
                    // Each demand still in memory gets a CSLADelete change with its
                    // RequestDemandId, e.g. three loaded demands give three changes.
                    foreach (RequestDemandEntity demand in Demands)
                        DemandChanges.Add(new DemandChange(ChangeType.CSLADelete, demand.RequestDemandId));

                    PublishDemandChanges();
                }
                else
                {
                    using (DbCommand command = CPUtilities.GetStoredProcCommand(db, "daRequestTemplate_Delete"))
                    {
                        command.Connection = connection;
                        db.AddInParameter(command, "@RequestTemplateId", System.Data.DbType.Guid, criteria.Value);
                        // The template delete also sends the logged-in user id, which must be Guid
                        // text in GlobalContext or the constructor throws.
                        db.AddInParameter(command, "@LoggedInUserId", System.Data.DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                        command.ExecuteNonQuery();
                    }
                }
            }
        }

        #region UpdateXml

        /// <summary>
        /// Applies demand edits from DemandsXML to the in-memory Demands and then saves the whole
        /// XML through RD_SaveRequestDemandCSLA. actionType picks the acting resource: "insert"
        /// sends CreatedBy's Id, any other value sends UpdatedBy's Id.
        /// </summary>
        private void UpdateXml(DbConnection connection, string actionType)
        {
            XElement xRoot;
            try
            {
                // Text that is not well-formed XML ends the method here, so neither the in-memory
                // edits nor the stored procedure run.
                xRoot = XElement.Parse(DemandsXML);
            }
            catch (XmlException)
            {
                return;
            }

            //if we have any updates to existing records, update the collection
            if (xRoot.HasElements)
            {
                // Only "r" children of the root are read; other elements are ignored here, though
                // they still reach the stored procedure in the raw XML.
                foreach (XElement element in xRoot.Elements("r"))
                {
                    Guid requestDemandId;
                    // Rows whose RequestDemandId is missing or not a Guid are skipped.
                    if(!Guid.TryParse(element.Element("RequestDemandId")?.Value, out requestDemandId))
                        continue;

                    // SingleOrDefault returns null when no loaded demand matches, which skips the
                    // row; it throws if two loaded demands share the id.
                    RequestDemandEntity demand = Demands.SingleOrDefault(x => x.RequestDemandId == requestDemandId);
                    if (demand == null)
                        continue;

                    // Status "E" copies edited values onto the demand, "D" records a deletion, and
                    // any other or missing status leaves the demand as it is.
                    switch (element.Attribute("status")?.Value)
                    {
                        case "E":
                            Guid rid;
                            // A missing or bad rid is not rejected: TryParse leaves Guid.Empty,
                            // which is stored as a non-null id; the same holds for wid and fid.
                            Guid.TryParse(element.Element("rid")?.Value, out rid);
                            demand.ResourceId = new IdentityField<Guid?>(rid);

                            Guid wid;
                            Guid.TryParse(element.Element("wid")?.Value, out wid);
                            demand.WorkgroupId = new IdentityField<Guid?>(wid);

                            Guid fid;
                            Guid.TryParse(element.Element("fid")?.Value, out fid);
                            demand.FunctionId = new IdentityField<Guid?>(fid);

                            DateTime sd;
                            // Dates are parsed with the invariant culture; a missing or bad sdate
                            // gives DateTime.MinValue, as does a bad edate below since sd is
                            // reused.
                            DateTime.TryParse(element.Element("sdate")?.Value, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out sd);
                            demand.StartDate = sd;

                            DateTime.TryParse(element.Element("edate")?.Value, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out sd);
                            demand.EndDate = sd;

                            // Softbooked defaults to true when the element is absent, while the
                            // next two flags default to false; only the exact text "1" counts as
                            // true, so "true" or " 1" yields false.
                            demand.Softbooked = (element.Element("softbooked")?.Value ?? "1").Equals("1", StringComparison.Ordinal);
                            demand.UpdateAvailability = (element.Element("updateavailability")?.Value ?? "0").Equals("1", StringComparison.Ordinal);
                            demand.ShowOnTimesheet = (element.Element("showontimesheet")?.Value ?? "0").Equals("1", StringComparison.Ordinal);

                            decimal e;
                            // Hours are parsed with the invariant culture, so "7.5" gives 7.5 and
                            // a missing or bad value gives 0.
                            decimal.TryParse(element.Element("hrs")?.Value, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, out e);
                            demand.Effort = e;
                            break;
                        case "D":
                            // Request demand just got deleted
                            DemandChanges.Add(new DemandChange(ChangeType.CSLADelete, requestDemandId));
                            break;
                    }
                }
            }

            // The procedure runs even when the root has no elements, sending the XML as it stands.
            var db = CPUtilities.CreateDatabase();

            //this will allow us to delete any selections that were made and then subsequently
            //deselected because we don't have an XML representation anymore to delete the records
            //in a Child objects delete. At least not easily.
            const string storedProcName = "RD_SaveRequestDemandCSLA";
            DbCommand command = CPUtilities.GetStoredProcCommand(db, storedProcName);
            command.Connection = connection;
            db.AddInParameter(command, "@RequestId", DbType.Guid, RequestId);
            // ?? binds tighter than ?:, so an update with no UpdatedBy id sends Guid.Empty, while
            // an insert sends CreatedBy's Id unchanged.
            db.AddInParameter(command, "@ResourceId", System.Data.DbType.Guid, actionType == "insert" ? CreatedBy.Id : UpdatedBy.Id ?? Guid.Empty);
            // The raw XML goes to the procedure, not the edited Demands, so the database applies
            // the same rows itself.
            db.AddInParameter(command, "@resXML", DbType.String, DemandsXML);
            // ExternalClient is passed through as @bExternal.
            db.AddInParameter(command, "@bExternal", DbType.Boolean, ExternalClient);
            command.ExecuteNonQuery();
        }

        #endregion

        #region DemandChanges

        private void PublishDemandChanges()
        {
            // TryParse with ?. means a missing or non-Guid user or session entry becomes
            // Guid.Empty instead of throwing.
            Guid.TryParse(Csla.ApplicationContext.GlobalContext["LoggedInUser"]?.ToString(), out Guid loggedInUserId);
            Guid.TryParse(Csla.ApplicationContext.GlobalContext["SessionId"]?.ToString(), out Guid sessionId);

            // Send to demand changes publisher for distribution.
            DemandChangePublisher.PublishDemandChanges(loggedInUserId,
                sessionId,
                HttpContext.Current?.Request.Url,
                DemandChanges,
                DemandType.Request);
        }

        #endregion

        #region Audit Trail

        private void ClearPortalData(DbConnection connection)
        {
            var db = CPUtilities.CreateDatabase();
            // Deletes PortalData rows whose key equals this object's PortalDataId, using plain SQL
            // on the caller's connection.
            using (DbCommand command = CPUtilities.GetSqlStringCommand(db, "DELETE FROM PortalData WHERE PortalData = @PortalData"))
            {
                command.Connection = connection;
                db.AddInParameter(command, "@PortalData", System.Data.DbType.Guid, ReadProperty(PortalDataIdProperty));
                command.ExecuteNonQuery();
            }
        }

        #endregion
    }
}
