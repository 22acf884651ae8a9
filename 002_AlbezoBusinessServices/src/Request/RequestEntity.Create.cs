/*
 * Builds a new, unsaved RequestEntity through CSLA data portal create overloads, one for each
 * criteria type: a client-portal request, a contact, a project, an Outlook item, a request
 * template or a customer. Each overload first resets reference-type properties. It then fills
 * fields with LoadProperty, either from a stored procedure, from a parameterised inline query, or
 * from PrePopulate with a source label. Every overload ends with SetupPropertyTracking and then
 * BusinessRules.CheckRules, so both see the final loaded values. The logged-in user is read from
 * ApplicationContext.GlobalContext["LoggedInUser"] as a Guid string, and a missing seed row
 * usually raises RecordNotFoundException.
 */
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Csla;
using Csla.Serialization;
using MoreLinq;
using System;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Text;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.Extensions;
using System.Resources;
using Albezo.CommonServices.Enumerations;
using CPMetadataCheck = Albezo.CommonServices.BO.CPMetadataCheck;

namespace Albezo.BusinessServices.Request
{
    public partial class RequestEntity : CPBusinessBase<RequestEntity>
    {
        #region Data Methods
            #region Data Portal Methods

            /// <summary>
            /// Loads a client-portal request from daClientPortalRequestEdit_getPK, reading five
            /// result sets in a fixed order: customer and initiator (required), request details
            /// (optional), attachments, a public-comments marker, and a fallback status. The
            /// NextResult calls must stay in step with the procedure's result-set order, or later
            /// reads will map columns from the wrong set.
            /// </summary>
            protected void DataPortal_Create(CriteriaNewClientPortalRequest criteria)
            {
                InitializeReferenceTypeProperties();

                SqlDatabase oDatabase = CPUtilities.CreateDatabase();
            
                DbCommand oCommand = oDatabase.GetStoredProcCommand("daClientPortalRequestEdit_getPK");
                oDatabase.AddInParameter(oCommand, "@RequestId", DbType.Guid, criteria.NewRequestId);
                // The global context entry must hold a Guid string; the Guid constructor throws if
                // it does not, and the exception propagates before any query runs.
                oDatabase.AddInParameter(oCommand, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                oDatabase.AddOutParameter(oCommand, "@RequestCount", DbType.Int16, 100);

                using (CPSafeDataReader dr = new CPSafeDataReader(oDatabase.ExecuteReader(oCommand)))
                {
                    // These three values are loaded before any row is read, so they hold even when
                    // the details result set is empty; AllowHDOverride starts as true and is
                    // replaced later if a details row exists.
                    LoadProperty(IsClientPortalProperty, true);
                    LoadProperty(RequestIdProperty, criteria.NewRequestId);
                    LoadProperty(AllowHDOverrideProperty, true);
                    // The first result set must have a row; the throw happens inside the using
                    // block, so the reader is still disposed.
                    if (dr.Read())
                    {
                        LoadProperty(CustomerIdProperty, new IdentityField<Guid>(dr.GetGuid("CustomerId"), dr.GetString("CustomerName"), dr.GetString("CUSTOMERALTERNATENAME")));
                        // Initiator is taken from the ResourceId and ResourceName columns, so the
                        // portal request starts with the resource row returned by the procedure.
                        LoadProperty(InitiatorProperty, dr.GetIdentityField("ResourceId", "ResourceName"));
                    }
                    else
                    {
                        throw new RecordNotFoundException();
                    }
                    // Advances to the request details set; the result of NextResult is not
                    // checked, so a missing set simply makes the next Read return false.
                    dr.NextResult();
                    // When no details row comes back, the request keeps only the customer, the
                    // initiator and the defaults loaded above.
                    if (dr.Read())
                    {
                        LoadProperty(EngagementIdProperty, new IdentityField<Guid>(dr.GetGuid("EngagementId"), dr.GetString("EngagementName"), dr.GetString("EngagementAlternateName")));
                        LoadProperty(HelpDeskIdProperty, new IdentityField<Guid>(dr.GetGuid("HelpDeskId"), dr.GetString("HelpDeskName")));
                        LoadProperty(ProductProperty, dr.GetIdentityField("Product", "ProductName"));
                        LoadProperty(RequestTypeProperty, new IdentityField<string>(dr.GetString("RequestType"), dr.GetString("RequestTypeName")));
                        LoadProperty(RequestPriorityProperty, new IdentityField<Guid>(dr.GetGuid("RequestPriority"), dr.GetString("RequestPriorityName")));
                        LoadProperty(RequestStatusProperty, new IdentityField<string>(dr.GetString("RequestStatus"), dr.GetString("RequestStatusName")));
                        // Category and subcategory use nullable identity fields because a request
                        // may have neither.
                        LoadProperty(RequestCategoryProperty, dr.GetNullableIdentityField("RequestCategory", "RequestCategoryName"));
                        LoadProperty(RequestSubCategoryProperty, dr.GetNullableIdentityField("RequestSubCategory", "RequestSubCategoryName"));
                        LoadProperty(ProjectIdProperty, new IdentityField<Guid>(dr.GetGuid("ProjectId"), dr.GetString("ProjectName"), dr.GetString("ProjectAlternateName")));
                        LoadProperty(DescriptionProperty, dr.GetString("Description"));
                        LoadProperty(DetailsProperty, dr.GetString("Details"));
                        LoadProperty(CauseProperty, dr.GetString("Cause"));
                        LoadProperty(SolutionProperty, dr.GetString("Solution"));
                        LoadProperty(QuantityProperty, dr.GetNullableInt16("Quantity"));
                        LoadProperty(ReferenceNumberProperty, dr.GetString("ReferenceNumber"));
                        LoadProperty(EstimatedHoursProperty, dr.GetNullableDecimal("EstimatedHours"));
                        LoadProperty(ServicesCostProperty, dr.GetNullableDecimal("ServicesCost"));
                        LoadProperty(ExpenseCostProperty, dr.GetNullableDecimal("ExpenseCost"));
                        LoadProperty(ProductCostProperty, dr.GetNullableDecimal("ProductCost"));
                        LoadProperty(AllowHDOverrideProperty, dr.GetBoolean("AllowHDOverride"));
                        LoadProperty(TrackSLAProperty, dr.GetInt32("TrackSLA"));
                        LoadProperty(SLARequiredProperty, dr.GetInt32("SLARequired"));
                        // BillingType is stored as a byte column and widened to int for
                        // IdentityField<int>.
                        LoadProperty(BillingTypeProperty, new IdentityField<int>(dr.GetByte("BillingType"), dr.GetString("RequestBillingType")));
                        LoadProperty(CreatedByProperty, new IdentityField<Guid>(dr.GetGuid("CreatedBy"), dr.GetString("CreatedByName"), dr.GetString("CreatedByAlternateName")));
                        LoadProperty(CreatedOnProperty, dr.GetSmartDate("CreatedOn"));
                        LoadProperty(RequestNumProperty, dr.GetString("RequestNum"));
                    }
                    dr.NextResult();
                    // The attachment list factory reads the current result set from this same
                    // reader, so it must be called before the next NextResult.
                    LoadProperty(AttachmentsProperty, RequestAttachmentEntityList.GetRequestAttachmentEntityList(dr));

                    dr.NextResult();
                    // Only the presence of a row matters here: true if the fourth result set has
                    // at least one row, without reading any column.
                    LoadProperty(IsClientPortalPublicCommentsExistsProperty, dr.Read());

                    dr.NextResult();

                    // The fifth set supplies a fallback status, applied only when the current
                    // status id is the empty string, for example when the details row returned an
                    // empty RequestStatus.
                    if (dr.Read())
                        if (RequestStatus.Id == "")
                        {
                            LoadProperty(RequestStatusProperty, new IdentityField<string>(dr.GetString("RequestStatus"), dr.GetString("RequestStatusName")));
                        }
                }
                // Runs after the reader is disposed and all loads are done, so tracking and rules
                // both see the completed object.
                SetupPropertyTracking();
                BusinessRules.CheckRules();
            }

            /// <summary>
            /// Starts a request for a contact: reads the contact's name and its customer, then lets
            /// PrePopulate fill the remaining defaults with the "Contact" source label.
            /// </summary>
            protected void DataPortal_Create(CriteriaCreateFromContact criteria)
            {
                InitializeReferenceTypeProperties();

                SqlDatabase oDatabase = CPUtilities.CreateDatabase();
            
                StringBuilder sb = new StringBuilder();
                sb.Append("SELECT   CON.CustomerId, ");
                sb.Append("         CON.Name AS ContactName, ");
                sb.Append("         C.Name AS CustomerName, ");
                sb.Append("         C.AlternateName AS CustomerAlternateName ");
                sb.Append("FROM     Contact CON WITH (NOLOCK) ");
                // The inner join means a contact whose CustomerId has no Customer row returns
                // nothing, which ends in RecordNotFoundException.
                sb.Append("INNER JOIN Customer C WITH (NOLOCK) ON CON.CustomerId = C.CustomerId ");
                sb.Append("WHERE    CON.ContactId = @ContactId ");
                using (DbCommand oCommand = CPUtilities.GetSqlStringCommand(oDatabase, sb.ToString()))
                {
                    // The contact id is passed as a parameter rather than concatenated into the
                    // SQL text.
                    oDatabase.AddInParameter(oCommand, "@ContactId", DbType.Guid, criteria.ContactId);

                    using (CPSafeDataReader dr = new CPSafeDataReader(oDatabase.ExecuteReader(oCommand)))
                    {
                        if (dr.Read())
                        {
                            LoadProperty(CustomerIdProperty, dr.GetIdentityField("CustomerId", "CustomerName", "CustomerAlternateName"));
                            // The contact itself becomes the initiator: its id comes from the
                            // criteria and its name from the query.
                            LoadProperty(InitiatorProperty, new IdentityField<Guid>(criteria.ContactId, dr.GetString("ContactName")));
                        }
                        else
                        {
                            throw new RecordNotFoundException();
                        }
                    }
                }

                // Must follow the read because it uses the just-loaded CustomerId; no engagement
                // is known yet, so Guid.Empty is passed.
                PrePopulate(CustomerId.Id, Guid.Empty, "Contact");
                // Loaded after PrePopulate, so these values win over anything PrePopulate sets on
                // the same properties.
                LoadProperty(RequestIdProperty, criteria.NewRequestId);
                LoadProperty(AllowHDOverrideProperty, true);

                SetupPropertyTracking();
                BusinessRules.CheckRules();
            }

            /// <summary>
            /// Starts a request for a project, copying its customer, engagement and help desk, plus
            /// the initiator's names, from one query.
            /// </summary>
            protected void DataPortal_Create(CriteriaCreateFromProject criteria)
            {
                InitializeReferenceTypeProperties();

                SqlDatabase oDatabase = CPUtilities.CreateDatabase();

                StringBuilder sb = new StringBuilder();
                sb.Append("SELECT      P.CustomerId, ");
                sb.Append("            P.EngagementId, ");
                sb.Append("            P.Name AS ProjectName, ");
                sb.Append("            P.AlternateName AS ProjectAlternateName, ");
                sb.Append("            E.HelpDeskId, ");
                sb.Append("            E.AllowHDOverride, ");
                sb.Append("            E.Name AS EngagementName, ");
                sb.Append("            E.AlternateName AS EngagementAlternateName, ");
                sb.Append("            C.Name AS CustomerName, ");
                sb.Append("            C.AlternateName AS CustomerAlternateName, ");
                sb.Append("            HD.Description AS HelpDeskName, ");
                sb.Append("            R.Name AS InitiatorName, ");
                sb.Append("            R.AlternateName AS InitiatorAlternateName ");
                sb.Append("FROM        Project P WITH (NOLOCK) ");
                sb.Append("INNER JOIN  Engagement E WITH (NOLOCK) ON P.EngagementId = E.EngagementId ");
                sb.Append("INNER JOIN  Customer C WITH (NOLOCK) ON P.CustomerId = C.CustomerId ");
                sb.Append("INNER JOIN  HelpDesk HD WITH (NOLOCK) ON E.HelpDeskId = HD.HelpDeskId ");
                // This join does not link to the project; it only adds the initiator's row. If
                // @Initiator matches no resource, no row is returned and RecordNotFoundException
                // is thrown.
                sb.Append("INNER JOIN  Resources R WITH (NOLOCK) ON R.ResourceId = @Initiator ");
                sb.Append("WHERE       P.ProjectId = @ProjectId ");
                using (DbCommand oCommand = CPUtilities.GetSqlStringCommand(oDatabase, sb.ToString()))
                {
                    oDatabase.AddInParameter(oCommand, "@ProjectId", DbType.Guid, criteria.ProjectId);
                    oDatabase.AddInParameter(oCommand, "@Initiator", DbType.Guid, criteria.InitiatorId);
                    
                    using (CPSafeDataReader dr = new CPSafeDataReader(oDatabase.ExecuteReader(oCommand)))
                    {
                        if (dr.Read())
                        {
                            LoadProperty(CustomerIdProperty, dr.GetIdentityField("CustomerId", "CustomerName", "CustomerAlternateName"));
                            LoadProperty(EngagementIdProperty, dr.GetIdentityField("EngagementId", "EngagementName", "EngagementAlternateName"));
                            // Ids for initiator and project come from the criteria; only their
                            // display names come from the reader.
                            LoadProperty(InitiatorProperty, new IdentityField<Guid>(criteria.InitiatorId, dr.GetString("InitiatorName"), dr.GetString("InitiatorAlternateName")));
                            LoadProperty(ProjectIdProperty, new IdentityField<Guid>(criteria.ProjectId, dr.GetString("ProjectName"), dr.GetString("ProjectAlternateName")));
                            LoadProperty(HelpDeskIdProperty, dr.GetIdentityField("HelpDeskId", "HelpDeskName"));
                            // AllowHDOverride comes from the engagement row, and unlike the
                            // contact and customer overloads it is not forced to true afterwards.
                            LoadProperty(AllowHDOverrideProperty, dr.GetBoolean("AllowHDOverride"));
                        }
                        else
                        {
                            throw new RecordNotFoundException();
                        }
                    }
                }

                // Passes both the customer and the engagement read above, so PrePopulate can fill
                // engagement-dependent defaults.
                PrePopulate(CustomerId.Id, EngagementId.Id, "Project");
                LoadProperty(RequestIdProperty, criteria.NewRequestId);

                SetupPropertyTracking();
                BusinessRules.CheckRules();
            }

            /// <summary>
            /// Needs no query of its own: PrePopulate runs with empty customer and engagement ids
            /// and the "New" label, then the request is tied to the incoming portal data id and
            /// flagged as client portal.
            /// </summary>
            protected void DataPortal_Create(CriteriaCreateFromOutlook criteria)
            {
                InitializeReferenceTypeProperties();

                PrePopulate(Guid.Empty, Guid.Empty, "New");
                LoadProperty(RequestIdProperty, criteria.NewRequestId);
                LoadProperty(PortalDataIdProperty, criteria.DataId);
                LoadProperty(IsClientPortalProperty, true);

                SetupPropertyTracking();
                BusinessRules.CheckRules();
            }

            /// <summary>
            /// Copies a request template through daRequestFromTemplate_GetPK, then checks whether
            /// the logged-in user can use the template's help desk. Only after that are the new
            /// request id and the per-request resets applied.
            /// </summary>
            protected void DataPortal_Create(CriteriaCreateFromTemplate criteria)
            {
                // Assigned only in the branch that reads the access row; the other branch throws,
                // so the variable is definitely assigned before it is used.
                int iHelpDeskAccess;
                // Help desk id and name are held in locals rather than loaded at once, because
                // they are applied only after the access check.
                Guid oHelpDeskId = Guid.Empty;
                string sHelpDeskName = string.Empty;
                InitializeReferenceTypeProperties();

                SqlDatabase oDatabase = CPUtilities.CreateDatabase();

                using (DbCommand oCommand = CPUtilities.GetStoredProcCommand(oDatabase, "daRequestFromTemplate_GetPK"))
                {
                    oDatabase.AddInParameter(oCommand, "@RequestTemplateId", DbType.Guid, criteria.TemplateId);
                    oDatabase.AddInParameter(oCommand, "@FromContactId", DbType.Guid, criteria.ContactId);
                    oDatabase.AddInParameter(oCommand, "@FromCustomerId", DbType.Guid, criteria.CustomerId);
                    oDatabase.AddInParameter(oCommand, "@FromProjectId", DbType.Guid, criteria.ProjectId);
                    oDatabase.AddInParameter(oCommand, "@FromClientPortal", DbType.Boolean, criteria.FromClientPortal);
                    oDatabase.AddInParameter(oCommand, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                    oDatabase.AddOutParameter(oCommand, "@RequestCount", DbType.Int16, 100);

                    using (CPSafeDataReader dr = new CPSafeDataReader(oDatabase.ExecuteReader(oCommand)))
                    {
                        // A missing template row raises no error: properties keep their
                        // initialised values and oHelpDeskId stays Guid.Empty for the access
                        // check.
                        if (dr.Read())
                        {
                            LoadProperty(IsClientPortalProperty, criteria.FromClientPortal);
                            // RequestId briefly holds the template id; it is replaced with
                            // criteria.NewRequestId further down.
                            LoadProperty(RequestIdProperty, dr.GetGuid("RequestTemplateId"));
                            LoadProperty(CustomerIdProperty, dr.GetIdentityField("CustomerId", "CustomerName", "CustomerAlternateName"));
                            LoadProperty(EngagementIdProperty, dr.GetIdentityField("EngagementId", "EngagementName", "EngagementAlternateName"));
                            LoadProperty(RequestTypeProperty, new IdentityField<string>(dr.GetString("RequestType"), dr.GetString("RequestTypeDescription")));
                            LoadProperty(RequestPriorityProperty, dr.GetIdentityField("RequestPriority", "PriorityName"));
                            // Only the status code is copied; the status name is left unset here.
                            LoadProperty(RequestStatusProperty, new IdentityField<string>(dr.GetString("RequestStatus")));
                            oHelpDeskId = dr.GetGuid("HelpDeskId");
                            sHelpDeskName = dr.GetString("HelpDeskName");
                            LoadProperty(ResourceIdProperty, dr.GetNullableIdentityField("ResourceId", "ResourceName"));
                            LoadProperty(QueueIdProperty, dr.GetNullableIdentityField("QueueId", "QueueName"));
                            LoadProperty(InitiatorProperty, dr.GetIdentityField("Initiator", "InitiatorName", "InitiatorAlternateName"));
                            LoadProperty(ProductProperty, dr.GetIdentityField("Product", "ProductName"));
                            LoadProperty(QuantityProperty, dr.GetNullableInt16("Quantity"));
                            LoadProperty(RequestCategoryProperty, dr.GetNullableIdentityField("RequestCategory", "CategoryName"));
                            LoadProperty(RequestSubCategoryProperty, dr.GetNullableIdentityField("RequestSubCategory", "SubCategoryName"));
                            LoadProperty(DescriptionProperty, dr.GetString("Description"));
                            LoadProperty(DetailsProperty, dr.GetString("Details"));
                            LoadProperty(CauseProperty, dr.GetString("Cause"));
                            LoadProperty(SolutionProperty, dr.GetString("Solution"));
                            LoadProperty(DateRequiredProperty, dr.GetSmartDate("DateRequired", DateRequired.EmptyIsMin));
                            LoadProperty(CreatedOnProperty, dr.GetSmartDate("CreatedOn", CreatedOn.EmptyIsMin));
                            LoadProperty(CreatedByProperty, dr.GetIdentityField("CreatedBy"));
                            LoadProperty(SuspendProperty, dr.GetByte("Suspend"));
                            LoadProperty(CreatedTimezoneProperty, dr.GetString("CreatedTimezone"));
                            LoadProperty(ParentRequestIdProperty, dr.GetNullableIdentityField("ParentRequestId", "ParentRequestName"));
                            LoadProperty(ReferenceNumberProperty, dr.GetString("ReferenceNumber"));
                            LoadProperty(ResponsibleProperty, dr.GetIdentityField("Responsible", "ResponsibleName", "ResponsibleAlternateName"));
                            LoadProperty(EstimatedHoursProperty, dr.GetNullableDecimal("EstimatedHours"));
                            LoadProperty(ServicesCostProperty, dr.GetNullableDecimal("ServicesCost"));
                            LoadProperty(ExpenseCostProperty, dr.GetNullableDecimal("ExpenseCost"));
                            LoadProperty(ProductCostProperty, dr.GetNullableDecimal("ProductCost"));
                            LoadProperty(UpdatedOnProperty, dr.GetSmartDate("UpdatedOn", UpdatedOn.EmptyIsMin));
                            LoadProperty(UpdatedByProperty, dr.GetNullableIdentityField("UpdatedBy"));
                            LoadProperty(AllowHDOverrideProperty, dr.GetBoolean("AllowHDOverride"));
                            LoadProperty(TrackSLAProperty, dr.GetInt32("TrackSLA"));
                            LoadProperty(SLARequiredProperty, dr.GetInt32("SLARequired"));
                            LoadProperty(BillingTypeProperty, new IdentityField<int>(dr.GetByte("BillingType"), dr.GetString("RequestBillingType")));
                            LoadProperty(ProjectIdProperty, dr.GetIdentityField("ProjectId", "ProjectName", "ProjectAlternateName"));
                            // These values are fixed for a new request rather than taken from the
                            // template row: no related entities, invoices, time or budget use, no
                            // time booking, and metadata checks bypassed.
                            LoadProperty(ExistInRelatedEntitiesProperty, Convert.ToByte(0));
                            LoadProperty(InvoiceOrTimeExistsProperty, Convert.ToByte(0));
                            LoadProperty(UsedInBudgetProperty, 0);
                            LoadProperty(LoggedInUserAccessProperty, 2);
                            LoadProperty(CanBookTimeProperty, false);
                            LoadProperty(IsQuantityDisabledProperty, false);
                            LoadProperty(HasNotCommittedInvoiceProperty, false);
                            LoadProperty(IsRequestTemplateProperty, false);
                            LoadProperty(MetaDataCheckProperty, CPMetadataCheck.BypassAll);
                        }
                    }
                    // Read after the reader is disposed, because ADO.NET fills output parameters
                    // only once the reader is closed. If the procedure leaves the value as DBNull,
                    // Convert.ToInt16 throws.
                    LoadProperty(RequestCountProperty, Convert.ToInt16(oDatabase.GetParameterValue(oCommand, "@RequestCount")));
                }

                StringBuilder sb = new StringBuilder();
                // Calls the database function F_IsReqAvail with the logged-in user and the
                // template's help desk, returning a single HelpDeskAccess value.
                sb.Append("SELECT dbo.F_IsReqAvail(@ResourceId, null, @HelpdeskId, null, 1) AS HelpDeskAccess");
                using (DbCommand oCommand = CPUtilities.GetSqlStringCommand(oDatabase, sb.ToString()))
                {
                    oDatabase.AddInParameter(oCommand, "@ResourceId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                    oDatabase.AddInParameter(oCommand, "@HelpDeskId", DbType.Guid, oHelpDeskId);
                    using (CPSafeDataReader dr = new CPSafeDataReader(oDatabase.ExecuteReader(oCommand)))
                    {
                        // The scalar select should always yield one row; the throw guards the
                        // definite assignment of iHelpDeskAccess.
                        if (dr.Read())
                        {
                            iHelpDeskAccess = dr.GetInt32("HelpDeskAccess");
                        }
                        else
                            throw new RecordNotFoundException();
                    }
                }

                // Overwrites the template id loaded earlier, so the new request has its own id
                // while RequestTemplateId keeps the source template.
                LoadProperty(RequestIdProperty, criteria.NewRequestId);
                LoadProperty(RequestTemplateIdProperty, criteria.TemplateId);
                LoadProperty(IsClientPortalProperty, criteria.FromClientPortal);
                // The help desk is copied only when the access value equals 2; for any other
                // value, such as 1, HelpDeskId keeps its initialised value.
                if (iHelpDeskAccess == 2)
                    LoadProperty(HelpDeskIdProperty, new IdentityField<Guid>(oHelpDeskId, sHelpDeskName));
                // Clears numbering, billing split, invoiced quantity and history so that none
                // carry over from the template.
                LoadProperty(RequestNumProperty, "");
                LoadProperty(ProductBilledProperty, false);
                LoadProperty(SplitBillPercentProperty, decimal.Zero);
                LoadProperty(InvoicedQuantityProperty, decimal.Zero);
                LoadProperty(HistoryProperty, RequestHistoryEntityList.NewRequestHistoryList());

                SetupPropertyTracking();
                BusinessRules.CheckRules();
            }

            /// <summary>
            /// Starts a request for a customer: PrePopulate runs with the criteria's customer id,
            /// no engagement and the "Customer" label, then the new id and AllowHDOverride = true
            /// are loaded after it so they take precedence.
            /// </summary>
            protected void DataPortal_Create(CriteriaCreateFromCustomer criteria)
            {
                InitializeReferenceTypeProperties();

                PrePopulate(criteria.CustomerId, Guid.Empty, "Customer");
                LoadProperty(RequestIdProperty, criteria.NewRequestId);
                LoadProperty(AllowHDOverrideProperty, true);

                SetupPropertyTracking();
                BusinessRules.CheckRules();
            }
            #endregion
        #endregion
    }
}
