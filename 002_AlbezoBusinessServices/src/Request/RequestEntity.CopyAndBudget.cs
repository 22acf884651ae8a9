/*
 * Builds new RequestEntity objects in three ways: for a budget from an engagement and optional
 * project, as a copy of an existing request, and as an empty request template. Each overload calls
 * InitializeReferenceTypeProperties before its first LoadProperty, and each ends by calling
 * SetupPropertyTracking and then BusinessRules.CheckRules once everything is loaded. The budget
 * path reads customer, engagement and project names in one joined query, then hands off to
 * PrePopulate, which runs the daRequestNew_GetPK stored procedure to fill defaults. The copy path
 * loads the source request and decides which help desk the copy gets through an engagement lookup
 * and an access check. It then copies most fields and resets numbering and billing values.
 */
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Enumerations;
using CPMetadataCheck = Albezo.CommonServices.BO.CPMetadataCheck;
using Albezo.CommonServices.Locking;
using System;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Text;
using System.Xml.Xsl;
using Csla;
using Csla.Data;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.Request
{
    public partial class RequestEntity : CPBusinessBase<RequestEntity>, IRecordLock
    {
        #region Crud Methods

        /// <summary>
        /// Called to create a new RequestEntity object within the scope of the object.
        /// </summary>        
        /// <param name="criteria"></param>
        protected void DataPortal_Create(CriteriaCreateFromBudget criteria)
        {
            // Runs before any LoadProperty in this method, so the values loaded below sit on top
            // of the initialized defaults rather than being reset by them.
            InitializeReferenceTypeProperties();
            Database db = CPUtilities.CreateDatabase();
            //Get Engagement,Customer and Project Details
            StringBuilder sql = new StringBuilder();
            sql.Append("SELECT   C.CustomerId, ");
            sql.Append("         C.Name AS CustomerName, ");
            sql.Append("         C.AlternateName AS CustomerAlternateName, ");
            sql.Append("         E.EngagementId, ");
            sql.Append("         E.Name AS EngagementName, ");
            sql.Append("         E.AlternateName AS EngagementAlternateName, ");
            sql.Append("         P.ProjectId, ");
            sql.Append("         P.Name AS ProjectName, ");
            sql.Append("         P.AlternateName AS ProjectAlternateName ");
            sql.Append("FROM Engagement E WITH (NOLOCK) ");
            sql.Append("INNER JOIN Customer C WITH (NOLOCK) ON E.CustomerId = C.CustomerId ");
            // The project filter sits in the LEFT OUTER JOIN condition, not in WHERE, so an
            // unknown or mismatched @ProjectId still returns the engagement row with a null
            // ProjectId instead of dropping the row.
            sql.Append("LEFT OUTER JOIN Project P WITH (NOLOCK) ON E.EngagementId = P.EngagementId AND P.ProjectId=@ProjectId ");
            // Only the engagement filters rows, and the inner join to Customer means an engagement
            // with no matching customer returns nothing.
            sql.Append("WHERE E.EngagementId = @EngagementId ");

            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sql.ToString()))
            {
                db.AddInParameter(cmd, "@EngagementId", DbType.Guid, criteria.EngagementId);
                db.AddInParameter(cmd, "@ProjectId", DbType.Guid, criteria.ProjectId);
                using (CPSafeDataReader dataReader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    // Only the first row is read; the engagement ID and the single project ID
                    // limit the join to the one engagement and at most that project.
                    if (dataReader.Read())
                    {
                        LoadProperty<IdentityField<Guid>>(CustomerIdProperty, dataReader.GetIdentityField("CustomerId", "CustomerName", "CustomerAlternateName"));
                        LoadProperty<IdentityField<Guid>>(EngagementIdProperty, dataReader.GetIdentityField("EngagementId", "EngagementName", "EngagementAlternateName"));

                        // With no matching project, ProjectIdProperty keeps the value set by
                        // InitializeReferenceTypeProperties.
                        if (!dataReader.IsDBNull("ProjectId"))
                        {
                            LoadProperty<IdentityField<Guid>>(ProjectIdProperty, dataReader.GetIdentityField("ProjectId", "ProjectName", "ProjectAlternateName"));
                        }
                    }
                    else
                    {
                        // No row means the engagement is missing or has no customer, so creation
                        // fails here before PrePopulate or any rule check runs.
                        throw new RecordNotFoundException();
                    }
                }
            }

            // CustomerId and EngagementId were just loaded from the row; with "Budget" PrePopulate
            // sets only the initiator plus the shared defaults and leaves the customer and
            // engagement untouched.
            PrePopulate(CustomerId.Id, EngagementId.Id,"Budget");
            LoadProperty(RequestIdProperty, criteria.NewRequestId);
            LoadProperty(AllowHDOverrideProperty, true);
            
            SetupPropertyTracking();
            BusinessRules.CheckRules();
        }


        /// <summary>
        /// Called to create a new RequestEntity object within the scope of the object.
        /// </summary>        
        protected void DataPortal_Create(CriteriaCopyRequest criteria)
        {
            // Holds 0 while the access check still has to run, 2 when the engagement has no usable
            // help desk, or otherwise the integer returned by F_IsReqAvail. Only the value 2 later
            // puts ifHelpDeskId onto the copy.
            int helpdeskAccess = 0;
            IdentityField<Guid> ifHelpDeskId;
            RequestEntity copyFromRequest = GetRequestForCopyRequest(criteria.ParentRequestId);
            // Defaults to the source request's help desk, which is used as is when the source
            // allows help desk override.
            ifHelpDeskId = new IdentityField<Guid>(copyFromRequest.HelpDeskId.Id, copyFromRequest.HelpDeskId.Name, copyFromRequest.HelpDeskId.AlternateName);
            Database db = CPUtilities.CreateDatabase();
            string sql = string.Empty;
            // When the source does not allow override, the copy is tied to the engagement's own
            // help desk instead of the source's.
            if (!copyFromRequest.AllowHDOverride)
            {
                // hd.Deleted = 0x0 skips deleted help desks; for an inner join, putting the
                // engagement filter in the ON clause has the same effect as putting it in WHERE.
                sql = @"SELECT e.HelpDeskId, hd.Description FROM Engagement e WITH (NOLOCK)
                        INNER JOIN HelpDesk hd WITH (NOLOCK) ON e.HelpDeskId = hd.HelpDeskId AND hd.Deleted = 0x0 AND e.EngagementId = @EngagementId";
                using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sql))
                {
                    db.AddInParameter(cmd, "@EngagementId", DbType.Guid, copyFromRequest.EngagementId.Id);
                    using (CPSafeDataReader dataReader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                    {
                        if (dataReader.Read())
                        {
                            ifHelpDeskId = new IdentityField<Guid>(dataReader.GetGuid("HelpDeskId"), dataReader.GetString("Description"));
                        }
                        else
                        {
                            // With no active help desk, the empty ID is paired with 2, which skips
                            // the access query and makes the copy load this empty help desk below.
                            ifHelpDeskId = new IdentityField<Guid>(Guid.Empty);
                            helpdeskAccess = 2;
                        }
                    }
                }
            }
            // Reached with 0 in both cases where a help desk was found, whether from the source
            // request or from the engagement lookup.
            if (helpdeskAccess == 0)
            {
                // The function checks the logged-in resource against the chosen help desk. For
                // example, a source help desk H that returns 2 puts H on the copy, while any other
                // result leaves HelpDeskId at its initialized value.
                sql = "SELECT dbo.F_IsReqAvail(@ResourceId, null, @HelpdeskId, null, 1) AS HelpDeskAccess";
                using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, sql))
                {
                    // The user ID comes from the CSLA global context as a string and is parsed as
                    // a Guid, so a missing entry or a non-GUID value throws before the query runs.
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                    db.AddInParameter(cmd, "@HelpDeskId", DbType.Guid, ifHelpDeskId.Id);

                    using (CPSafeDataReader dataReader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                    {
                        if (dataReader.Read())
                        {
                            helpdeskAccess = dataReader.GetInt32("HelpDeskAccess");
                        }
                        else
                        {
                            // A scalar SELECT normally yields one row, so an empty result is
                            // treated as a failure rather than as no access.
                            throw new RecordNotFoundException();
                        }
                    }
                }
            }
            
            // Comes after both queries but before the first LoadProperty, so nothing loaded below
            // is reset by it.
            InitializeReferenceTypeProperties();
            LoadProperty<bool>(IsClientPortalProperty, criteria.FromClientPortal);
            LoadProperty<Guid>(RequestIdProperty, criteria.NewRequestId);
            LoadProperty<IdentityField<Guid>>(CustomerIdProperty, new IdentityField<Guid>(copyFromRequest.CustomerId.Id, copyFromRequest.CustomerId.Name, copyFromRequest.CustomerId.AlternateName));
            LoadProperty<IdentityField<Guid>>(EngagementIdProperty, new IdentityField<Guid>(copyFromRequest.EngagementId.Id, copyFromRequest.EngagementId.Name, copyFromRequest.EngagementId.AlternateName));
            LoadProperty<IdentityField<Guid>>(RequestPriorityProperty, new IdentityField<Guid>(copyFromRequest.RequestPriority.Id, copyFromRequest.RequestPriority.Name, copyFromRequest.RequestPriority.AlternateName));
            // Any other access value skips this load, so the copy does not take the candidate help
            // desk.
            if (helpdeskAccess == 2)
            {
                LoadProperty<IdentityField<Guid>>(HelpDeskIdProperty, ifHelpDeskId);
            }
            
            LoadProperty<IdentityField<Guid?>>(ResourceIdProperty, new IdentityField<Guid?>(copyFromRequest.ResourceId.Id, copyFromRequest.ResourceId.Name, copyFromRequest.ResourceId.AlternateName));
            LoadProperty<IdentityField<Guid?>>(QueueIdProperty, new IdentityField<Guid?>(copyFromRequest.QueueId.Id, true, copyFromRequest.QueueId.Name, copyFromRequest.QueueId.AlternateName));
            LoadProperty<IdentityField<Guid>>(InitiatorProperty, new IdentityField<Guid>(copyFromRequest.Initiator.Id, copyFromRequest.Initiator.Name, copyFromRequest.Initiator.AlternateName));
            LoadProperty<IdentityField<Guid>>(ProductProperty, new IdentityField<Guid>(copyFromRequest.Product.Id, copyFromRequest.Product.Name, copyFromRequest.Product.AlternateName));
            LoadProperty<IdentityField<Guid?>>(RequestCategoryProperty, new IdentityField<Guid?>(copyFromRequest.RequestCategory.Id, true, copyFromRequest.RequestCategory.Name, copyFromRequest.RequestCategory.AlternateName));
            LoadProperty<IdentityField<Guid?>>(RequestSubCategoryProperty, new IdentityField<Guid?>(copyFromRequest.RequestSubCategory.Id, true, copyFromRequest.RequestSubCategory.Name, copyFromRequest.RequestSubCategory.AlternateName));
            // Links the copy to its source: the ID is the parent request's ID and the display name
            // is the parent's request number.
            LoadProperty<IdentityField<Guid?>>(ParentRequestIdProperty, new IdentityField<Guid?>(criteria.ParentRequestId, copyFromRequest.RequestNum));
            LoadProperty<IdentityField<Guid>>(ResponsibleProperty, new IdentityField<Guid>(copyFromRequest.Responsible.Id, copyFromRequest.Responsible.Name, copyFromRequest.Responsible.AlternateName));
            LoadProperty<IdentityField<Guid>>(ProjectIdProperty, new IdentityField<Guid>(copyFromRequest.ProjectId.Id, copyFromRequest.ProjectId.Name, copyFromRequest.ProjectId.AlternateName));
            LoadProperty<IdentityField<String>>(RequestTypeProperty, new IdentityField<String>(copyFromRequest.RequestType.Id, copyFromRequest.RequestType.Name, copyFromRequest.RequestType.AlternateName));
            LoadProperty<IdentityField<String>>(RequestStatusProperty, new IdentityField<String>(copyFromRequest.RequestStatus.Id, copyFromRequest.RequestStatus.Name, copyFromRequest.RequestStatus.AlternateName));
            LoadProperty<IdentityField<Int32>>(BillingTypeProperty, new IdentityField<Int32>(copyFromRequest.BillingType.Id, copyFromRequest.BillingType.Name, copyFromRequest.BillingType.AlternateName));
            // The copy starts with no request number of its own, and the billing state is reset
            // below: ProductBilled false, SplitBillPercent 0 and InvoicedQuantity 0.
            LoadProperty(RequestNumProperty, "");
            LoadProperty(QuantityProperty, copyFromRequest.Quantity);
            LoadProperty(DescriptionProperty, copyFromRequest.Description);
            LoadProperty(DetailsProperty, copyFromRequest.Details);
            LoadProperty(CauseProperty, copyFromRequest.Cause);
            LoadProperty(SolutionProperty, copyFromRequest.Solution);
            LoadProperty(KBIdProperty, copyFromRequest.KBId);
            LoadProperty(DateRequiredProperty, copyFromRequest.DateRequired);
            LoadProperty(ProductBilledProperty, false);
            LoadProperty(SuspendProperty, copyFromRequest.Suspend);
            LoadProperty(CreatedTimezoneProperty, copyFromRequest.CreatedTimezone);
            LoadProperty(SplitBillPercentProperty, 0);
            LoadProperty(InvoicedQuantityProperty, 0);
            LoadProperty(ReferenceNumberProperty, copyFromRequest.ReferenceNumber);
            LoadProperty(EstimatedHoursProperty, copyFromRequest.EstimatedHours);
            LoadProperty(ServicesCostProperty, copyFromRequest.ServicesCost);
            LoadProperty(ExpenseCostProperty, copyFromRequest.ExpenseCost);
            LoadProperty(ProductCostProperty, copyFromRequest.ProductCost);
            LoadProperty(AllowHDOverrideProperty, copyFromRequest.AllowHDOverride);
            LoadProperty(TrackSLAProperty, copyFromRequest.TrackSLA);
            LoadProperty(SLARequiredProperty, copyFromRequest.SLARequired);
            LoadProperty(ParentRequestNameProperty, copyFromRequest.RequestNum);
            LoadProperty(RequestTemplateIdProperty, copyFromRequest.RequestTemplateId);
            LoadProperty(AttachmentsProperty, copyFromRequest.Attachments);
            // The related requests are built from both the source and this new object, while
            // history starts as a fresh empty list instead of the source's entries.
            LoadProperty(RelatedRequestsProperty, RelatedRequestsEntityList.CopyRelatedRequests(copyFromRequest, this));
            LoadProperty(HistoryProperty, RequestHistoryEntityList.NewRequestHistoryList());
            
            SetupPropertyTracking();
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Called to create a new RequestEntity for a new Request Template.
        /// </summary>        
        protected void DataPortal_Create(CriteriaNewRequestTemplate criteria)
        {
            InitializeReferenceTypeProperties();
            LoadProperty<Guid>(RequestIdProperty, criteria.NewTemplateId);
            LoadProperty(AllowHDOverrideProperty, true);
            // Marks the object as a template and, together with OnlyMandatory, sets the metadata
            // check level the rules see when CheckRules runs below.
            LoadProperty(IsRequestTemplateProperty, true);
            LoadProperty(MetaDataCheckProperty, CPMetadataCheck.OnlyMandatory);
            SetupPropertyTracking();
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Pre-populate entity.
        /// </summary>
        /// <param name="customerId">Customer Id</param>
        /// <param name="engagementId">Engagement Id</param>
        /// <param name="from">The source the request is created from.</param>
        private void PrePopulate(Guid customerId, Guid engagementId, string from)
        {
            // Fills defaults from the daRequestNew_GetPK stored procedure for the logged-in user,
            // customer and engagement. The from argument picks which identity fields are
            // overwritten.
            Database db = CPUtilities.CreateDatabase();
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "daRequestNew_GetPK"))
            {
                db.AddInParameter(cmd, "@LoggedInUserId", DbType.Guid, new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                db.AddInParameter(cmd, "@CustomerId", DbType.Guid, customerId);
                db.AddInParameter(cmd, "@EngagementId", DbType.Guid, engagementId);
                // The initiator uses this logged-in user's ID with names from the procedure row,
                // so the row's own initiator columns supply only the display names.
                Guid loggedInUserId = new Guid(Csla.ApplicationContext.GlobalContext["LoggedInUser"].ToString());
                using (CPSafeDataReader dataReader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    // If the procedure returns no row, nothing is loaded and no error is raised,
                    // unlike the budget query, which throws.
                    if (dataReader.Read())
                    {
                        // Ordinal string match: "New" and "Customer" set the initiator, customer
                        // and engagement; "Contact" sets only the engagement; "Budget" sets only
                        // the initiator; any other value goes straight to the shared defaults.
                        switch (from)
                        {
                            case "New":
                            case "Customer":
                                LoadProperty<IdentityField<Guid>>(InitiatorProperty, new IdentityField<Guid>(loggedInUserId, dataReader.GetString("InitiatorName"), dataReader.GetString("InitiatorAlternateName")));
                                LoadProperty<IdentityField<Guid>>(CustomerIdProperty, dataReader.GetIdentityField("CustomerId", "CustomerName", "CustomerAlternateName"));
                                LoadProperty<IdentityField<Guid>>(EngagementIdProperty, dataReader.GetIdentityField("EngagementId", "EngagementName", "EngagementAlternateName"));
                                break;
                            case "Contact":
                                LoadProperty<IdentityField<Guid>>(EngagementIdProperty, dataReader.GetIdentityField("EngagementId", "EngagementName", "EngagementAlternateName"));
                                break;
                            case "Budget":
                                LoadProperty<IdentityField<Guid>>(InitiatorProperty, new IdentityField<Guid>(loggedInUserId, dataReader.GetString("InitiatorName"), dataReader.GetString("InitiatorAlternateName")));
                                break;
                        }

                        // These request type, product, SLA and billing defaults are loaded for
                        // every caller whenever a row exists.
                        LoadProperty<IdentityField<String>>(RequestTypeProperty, new IdentityField<String>(dataReader.GetString("RequestType"), dataReader.GetString("RequestTypeDescription")));
                        LoadProperty<IdentityField<Guid>>(ProductProperty, dataReader.GetIdentityField("ProductId", "ProductName"));
                        LoadProperty(TrackSLAProperty, dataReader.GetInt32("TrackSLA"));
                        LoadProperty(SLARequiredProperty, dataReader.GetInt32("SLARequired"));
                        // The billing type column is read as a byte and widened to the int that
                        // the identity field holds.
                        LoadProperty<IdentityField<Int32>>(BillingTypeProperty, new IdentityField<Int32>(dataReader.GetByte("RequestBillingType"), dataReader.GetString("RequestBillingTypeDesc")));
                    }
                }
            }
        }

        #endregion
    }
}
