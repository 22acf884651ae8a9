/*
 * Saves a new request, or a new request template, through one stored procedure on one open SQL
 * connection, as the CSLA insert step of RequestEntity. Before choosing a branch, it takes the
 * logged-in user's Guid from the CSLA global context and sets it as both creator and updater.
 * Ordinary requests then run follow-up steps on the same connection: XML demands, a trace history
 * record, child objects, portal data cleanup and a push notification. Templates run only their
 * insert procedure. They get a creator resource worked out before the creator property is
 * overwritten.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using Csla;
using Csla.Data;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.DbCache;
using Albezo.CommonServices.Locking;
using Albezo.CommonServices.BackgroundJobs;
using Albezo.CommonServices.Extensions;
using Microsoft.Practices.EnterpriseLibrary.Data;

namespace Albezo.BusinessServices.Request
{
    public partial class RequestEntity : CPBusinessBase<RequestEntity>, IRecordLock, IChangeTracking, IPropertyTracking, IMetadata
    {
        #region Data Access - Insert

        /// <summary>
        /// Inserts a new <see cref="RequestEntity"/> object in the database.
        /// </summary>
        protected override void DataPortal_Insert()
        {
            // Keeps the creator id from before this call, so the template branch can still use it
            // after the next lines replace CreatedBy.
            var createdBy = ReadProperty(CreatedByProperty).Id;
            Guid createdResource;            

            // An unset creator (Guid.Empty) falls back to the logged-in user. For example, a
            // creator of Guid.Empty gives the user's id, while a creator already set to some id
            // keeps that id.
            if (createdBy == default(System.Guid))
            {
                // The context entry is turned into a string and parsed. A missing entry throws a
                // NullReferenceException, and a string that is not a Guid throws a
                // FormatException, so the insert stops before any database work.
                createdResource = new System.Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString());
            }
            else
            {
                // Reads the same value again. The result is a copy of the existing creator id.
                createdBy = ReadProperty(CreatedByProperty).Id;
                createdResource = new System.Guid(createdBy.ToString());
            }
            // Both audit fields are overwritten with the logged-in user whatever they held. So the
            // request procedure below always gets the current user as @CreatedBy, and only
            // createdResource keeps the earlier creator.
            LoadProperty(CreatedByProperty, new IdentityField<System.Guid>(new System.Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString())));
            LoadProperty(UpdatedByProperty, new IdentityField<Guid?>(new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString())));

            // The single connection opened here is shared by the insert and every follow-up step
            // below, each of which is passed this connection.
            var database = CPUtilities.CreateDatabase();
            using (var connection = (SqlConnection)database.CreateConnection())
            {
                connection.Open();
                
                // The template flag picks both the stored procedure and whether the follow-up
                // steps run at all.
                if (!ReadProperty(IsRequestTemplateProperty))
                {
                    using (var command = CPUtilities.GetStoredProcCommand(database,
                                                                                                                "daRequest_Insert"))
                    {
                        command.Connection = connection;

                        // Lookup-style properties pass .Id, while optional references pass
                        // .DBValue, which is used so the parameter can carry a database null when
                        // nothing is chosen.
                        database.AddInParameter(command, "@RequestId", DbType.Guid, ReadProperty(RequestIdProperty));
                        database.AddInParameter(command, "@CustomerId", DbType.Guid, ReadProperty(CustomerIdProperty).Id);
                        database.AddInParameter(command, "@EngagementId", DbType.Guid, ReadProperty(EngagementIdProperty).Id);
                        database.AddInParameter(command, "@RequestType", DbType.String, ReadProperty(RequestTypeProperty).Id);
                        database.AddInParameter(command, "@RequestPriority", DbType.Guid, ReadProperty(RequestPriorityProperty).Id);
                        database.AddInParameter(command, "@RequestStatus", DbType.String, ReadProperty(RequestStatusProperty).Id);
                        database.AddInParameter(command, "@HelpDeskId", DbType.Guid, ReadProperty(HelpDeskIdProperty).Id);
                        database.AddInParameter(command, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty).DBValue);
                        database.AddInParameter(command, "@QueueId", DbType.Guid, ReadProperty(QueueIdProperty).DBValue);
                        database.AddInParameter(command, "@Initiator", DbType.Guid, ReadProperty(InitiatorProperty).Id);
                        database.AddInParameter(command, "@Product", DbType.Guid, ReadProperty(ProductProperty).Id);
                        database.AddInParameter(command, "@Quantity", DbType.Int16, ReadProperty(QuantityProperty));
                        database.AddInParameter(command, "@RequestCategory", DbType.Guid, ReadProperty(RequestCategoryProperty).DBValue);
                        database.AddInParameter(command, "@RequestSubCategory", DbType.Guid, ReadProperty(RequestSubCategoryProperty).DBValue);
                        database.AddInParameter(command, "@Description", DbType.String, ReadProperty(DescriptionProperty));
                        database.AddInParameter(command, "@Details", DbType.String, ReadProperty(DetailsProperty));
                        database.AddInParameter(command, "@Cause", DbType.String, ReadProperty(CauseProperty));
                        database.AddInParameter(command, "@Solution", DbType.String, ReadProperty(SolutionProperty));
                        // DateRequired is read through its public property, not ReadProperty,
                        // unlike the other fields.
                        database.AddInParameter(command, "@DateRequired", DbType.Date, DateRequired.DBValue);
                        database.AddInParameter(command, "@CreatedBy", DbType.Guid, ReadProperty(CreatedByProperty).Id);
                        database.AddInParameter(command, "@Suspend", DbType.Byte, ReadProperty(SuspendProperty));
                        database.AddInParameter(command, "@CreatedTimezone", DbType.String, ReadProperty(CreatedTimezoneProperty));
                        database.AddInParameter(command, "@ParentRequestId", DbType.Guid, ReadProperty(ParentRequestIdProperty).DBValue);
                        database.AddInParameter(command, "@ReferenceNumber", DbType.String, ReadProperty(ReferenceNumberProperty));
                        database.AddInParameter(command, "@Responsible", DbType.Guid, ReadProperty(ResponsibleProperty).Id);
                        database.AddInParameter(command, "@EstimatedHours", DbType.Decimal, ReadProperty(EstimatedHoursProperty));
                        database.AddInParameter(command, "@ServicesCost", DbType.Decimal, ReadProperty(ServicesCostProperty));
                        database.AddInParameter(command, "@ExpenseCost", DbType.Decimal, ReadProperty(ExpenseCostProperty));
                        database.AddInParameter(command, "@ProductCost", DbType.Decimal, ReadProperty(ProductCostProperty));
                        database.AddInParameter(command, "@ProjectId", DbType.Guid, ReadProperty(ProjectIdProperty).Id);
                        // Links the new request to the template it came from. This value is passed
                        // as read, without .Id or .DBValue.
                        database.AddInParameter(command, "@RequestTemplateId", DbType.Guid, ReadProperty(RequestTemplateIdProperty));
                        // The procedure reports through this output parameter whether time can be
                        // booked against the new request. It is read back right after execution.
                        database.AddOutParameter(command, "@CanBookTime", DbType.Boolean, 100);                                                                                                                                                                                                

                        command.ExecuteNonQuery();

                        // Stores the procedure's answer in CanBookTime without a property-changed
                        // cycle. A database null here would make Convert.ToBoolean throw.
                        LoadProperty(CanBookTimeProperty, Convert.ToBoolean(database.GetParameterValue(command, "@CanBookTime")));
                    }

                    // Demand XML is written only when the property differs from the empty string.
                    // The "insert" argument tells UpdateXml which kind of write this is.
                    if (ReadProperty(DemandsXMLProperty) != string.Empty)
                    {
                        UpdateXml(connection, "insert");
                    }

                    // Runs after the row exists, so the history record can refer to the newly
                    // inserted request.
                    CreateTraceHistoryRecordForInsert();
                    
                    // Saves the child objects with the same connection as the parent. It comes
                    // after the parent insert, so children are written once their parent row is in
                    // place.
                    FieldManager.UpdateChildren(connection);

                    // Portal data is cleared only when a portal data id was set, that is, when it
                    // is not Guid.Empty.
                    if (ReadProperty(PortalDataIdProperty) != System.Guid.Empty)
                    {
                        this.ClearPortalData(connection);
                    }
                    
                    // Two checks guard the notification. DBValue must not be null, and the
                    // assigned resource's Id must not be Guid.Empty. Only a request with a real
                    // assigned resource triggers CreatePushNotification.
                    if (ReadProperty(ResourceIdProperty).DBValue != null)
                    {
                        Guid? id = ReadProperty(ResourceIdProperty).Id;

                        if (id != System.Guid.Empty)
                        {
                            this.CreatePushNotification();
                        }
                    }
                } else
                {
                    // The template procedure takes the same fields as a request, without status,
                    // template link or output parameter. Nothing else follows it.
                    using (var command = CPUtilities.GetStoredProcCommand(database,
                                                                                                                "daRequestTemplate_Insert"))
                    {
                        command.Connection = connection;

                        // The entity's RequestId becomes the key of the template row.
                        database.AddInParameter(command, "@RequestTemplateId", DbType.Guid, ReadProperty(RequestIdProperty));
                        database.AddInParameter(command, "@CustomerId", DbType.Guid, ReadProperty(CustomerIdProperty).Id);
                        database.AddInParameter(command, "@EngagementId", DbType.Guid, ReadProperty(EngagementIdProperty).Id);
                        database.AddInParameter(command, "@RequestType", DbType.String, ReadProperty(RequestTypeProperty).Id);
                        database.AddInParameter(command, "@RequestPriority", DbType.Guid, ReadProperty(RequestPriorityProperty).Id);                      
                        database.AddInParameter(command, "@HelpDeskId", DbType.Guid, ReadProperty(HelpDeskIdProperty).Id);
                        database.AddInParameter(command, "@ResourceId", DbType.Guid, ReadProperty(ResourceIdProperty).DBValue);
                        database.AddInParameter(command, "@QueueId", DbType.Guid, ReadProperty(QueueIdProperty).DBValue);
                        database.AddInParameter(command, "@Initiator", DbType.Guid, ReadProperty(InitiatorProperty).Id);
                        database.AddInParameter(command, "@Product", DbType.Guid, ReadProperty(ProductProperty).Id);
                        database.AddInParameter(command, "@Quantity", DbType.Int16, ReadProperty(QuantityProperty));
                        database.AddInParameter(command, "@RequestCategory", DbType.Guid, ReadProperty(RequestCategoryProperty).DBValue);
                        database.AddInParameter(command, "@RequestSubCategory", DbType.Guid, ReadProperty(RequestSubCategoryProperty).DBValue);
                        database.AddInParameter(command, "@Description", DbType.String, ReadProperty(DescriptionProperty));
                        database.AddInParameter(command, "@Details", DbType.String, ReadProperty(DetailsProperty));
                        database.AddInParameter(command, "@Cause", DbType.String, ReadProperty(CauseProperty));
                        database.AddInParameter(command, "@Solution", DbType.String, ReadProperty(SolutionProperty));
                        database.AddInParameter(command, "@DateRequired", DbType.Date, DateRequired.DBValue);
                        database.AddInParameter(command, "@CreatedBy", DbType.Guid, ReadProperty(CreatedByProperty).Id);
                        database.AddInParameter(command, "@Suspend", DbType.Byte, ReadProperty(SuspendProperty));
                        database.AddInParameter(command, "@CreatedTimezone", DbType.String, ReadProperty(CreatedTimezoneProperty));
                        database.AddInParameter(command, "@ParentRequestId", DbType.Guid, ReadProperty(ParentRequestIdProperty).DBValue);
                        database.AddInParameter(command, "@ReferenceNumber", DbType.String, ReadProperty(ReferenceNumberProperty));
                        database.AddInParameter(command, "@Responsible", DbType.Guid, ReadProperty(ResponsibleProperty).Id);
                        database.AddInParameter(command, "@EstimatedHours", DbType.Decimal, ReadProperty(EstimatedHoursProperty));
                        database.AddInParameter(command, "@ServicesCost", DbType.Decimal, ReadProperty(ServicesCostProperty));
                        database.AddInParameter(command, "@ExpenseCost", DbType.Decimal, ReadProperty(ExpenseCostProperty));
                        database.AddInParameter(command, "@ProductCost", DbType.Decimal, ReadProperty(ProductCostProperty));
                        database.AddInParameter(command, "@ProjectId", DbType.Guid, ReadProperty(ProjectIdProperty).Id);
                        // The template's name comes from the RequestNum property.
                        database.AddInParameter(command, "@TemplateName", DbType.String, ReadProperty(RequestNumProperty));
                        // Passes the creator worked out at the top, not the overwritten CreatedBy.
                        // For example, a template whose creator was already set keeps that
                        // resource, even though @CreatedBy above carries the logged-in user.
                        database.AddInParameter(command, "@CreatedByResourceId", DbType.Guid, createdResource);

                        // Its return value is not used, and nothing is read back for templates.
                        command.ExecuteNonQuery();
                    }
                }
                // Closes the shared connection only after all branches and follow-up steps have
                // finished. The using block disposes it as well.
                connection.Close();
            }
        }
        #endregion
    }
}
