/*
 * Loads a RequestEntity from the database through two CSLA fetch overloads. The first calls a
 * stored procedure that returns several result sets in a fixed order: the request row, an invoice
 * flag, attachments, demands, related requests and history. It reads them one after another from a
 * single reader. The second builds the entity from a request template row and fills request-only
 * fields with fixed values. Both overloads read the RequestCount output parameter after the reader
 * is disposed, then set up property tracking and check business rules. The request overload also
 * calls ReadLock, and it skips tracking, ReadLock and rule checks when the fetch is for copying.
 */
using System;
using System.Text;
using System.Data;
using System.Data.Common;
using Csla;
using Csla.Data;
using Csla.Serialization;
using Csla.Serialization.Mobile;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Data;
using Albezo.CommonServices.Locking;

using Albezo.CommonServices.Enumerations;
using CPMetadataCheck = Albezo.CommonServices.BO.CPMetadataCheck;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;

namespace Albezo.BusinessServices.Request
{
    /// <summary>
    /// <para>This class is the code for the RequestEntity business
    /// object.</para>
    /// </summary>
    public partial class RequestEntity : CPBusinessBase<RequestEntity>, IRecordLock
    {
        #region Business Methods
        #region DataPortalMethods

        /// <SUMMARY>
        /// Called by csla on data fetch
        /// </SUMMARY>
        protected void DataPortal_Fetch(CriteriaGetRequest criteria)
        {
            InitializeReferenceTypeProperties();
            SqlDatabase cmDab = CPUtilities.CreateDatabase();
			using (DbCommand cmd = CPUtilities.GetStoredProcCommand(cmDab, "daRequestEdit_GetPK"))
			{
                // Both the id and the number from the criteria are always passed, whichever one
                // the caller filled in.
                cmDab.AddInParameter(cmd, "@RequestId", DbType.Guid, criteria.RequestId);
                cmDab.AddInParameter(cmd, "@RequestNum", DbType.String, criteria.RequestNum);                
                // The logged-in user is read from the CSLA global context as a string and parsed
                // into a Guid. A missing entry makes ToString throw NullReferenceException, and
                // text that is not a Guid makes the constructor throw FormatException.
                cmDab.AddInParameter(cmd, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
                cmDab.AddOutParameter(cmd, "@RequestCount", DbType.Int16, 100);
                cmDab.AddInParameter(cmd, "@LoadAttachment", DbType.Boolean, criteria.LoadAttachment);
                cmDab.AddInParameter(cmd, "@BypassAccessCheck", DbType.Boolean, criteria.BypassAccessCheck);

				using (CPSafeDataReader dr = new CPSafeDataReader(cmDab.ExecuteReader(cmd)))
                {
                    // Only the first row of the first result set is used. When there is no row,
                    // RecordNotFoundException is thrown before any later result set is touched.
                    if (dr.Read())
					{
                        LoadProperty(RequestIdProperty, dr.GetGuid("RequestId"));
                        LoadProperty<IdentityField<Guid>>(CustomerIdProperty, dr.GetIdentityField("CustomerId", "CustomerName", "CustomerAlternateName"));
                        // Unlike the neighbouring identity fields, Engagement is built from
                        // separate GetGuid and GetString calls.
                        LoadProperty<IdentityField<Guid>>(EngagementIdProperty, new IdentityField<Guid>(dr.GetGuid("EngagementId"), dr.GetString("EngagementName"), dr.GetString("EngagementAlternateName")));
                        LoadProperty(RequestTypeProperty, new IdentityField<string>(dr.GetString("RequestType"), dr.GetString("RequestTypeName")));

                        LoadProperty(RequestPriorityProperty, new IdentityField<Guid>(dr.GetGuid("RequestPriority"), dr.GetString("RequestPriorityName")));
                        LoadProperty(RequestStatusProperty, new IdentityField<string>(dr.GetString("RequestStatus"), dr.GetString("RequestStatusName")));
                        LoadProperty(RequestNumProperty, dr.GetString("RequestNum"));
                        
                        LoadProperty(HelpDeskIdProperty, new IdentityField<Guid>(dr.GetGuid("HelpDeskId"), dr.GetString("HelpDeskName")));
                        // Resource, queue, category, subcategory, parent and updated-by are loaded
                        // as nullable identity fields, so a request may lack them. Customer,
                        // initiator, product and the other fields use the non-nullable form.
                        LoadProperty<IdentityField<Guid?>>(ResourceIdProperty, dr.GetNullableIdentityField("ResourceId", "ResourceName", "ResourceAlternateName"));
                        LoadProperty<IdentityField<Guid?>>(QueueIdProperty, dr.GetNullableIdentityField("QueueId", "QueueName"));
                        LoadProperty<IdentityField<Guid>>(InitiatorProperty, dr.GetIdentityField("Initiator", "InitiatorName", "InitiatorAlternateName"));
                        LoadProperty<IdentityField<Guid>>(ProductProperty, dr.GetIdentityField("Product", "ProductName"));
                        LoadProperty(QuantityProperty, dr.GetNullableInt16("Quantity"));
                        LoadProperty<IdentityField<Guid?>>(RequestCategoryProperty, dr.GetNullableIdentityField("RequestCategory", "RequestCategoryName"));
                        LoadProperty<IdentityField<Guid?>>(RequestSubCategoryProperty, dr.GetNullableIdentityField("RequestSubCategory", "RequestSubCategoryName"));
                        LoadProperty(DescriptionProperty, dr.GetString("Description"));
                        LoadProperty(DetailsProperty, dr.GetString("Details"));
                        LoadProperty(CauseProperty, dr.GetString("Cause"));
                        LoadProperty(SolutionProperty, dr.GetString("Solution"));
                        LoadProperty(KBIdProperty, dr.GetGuid("KBId"));

                        // The SmartDate read takes its EmptyIsMin flag from the property's current
                        // value, so the property's existing setting decides how an empty database
                        // date is represented.
                        LoadProperty(DateRequiredProperty, dr.GetSmartDate("DateRequired", DateRequired.EmptyIsMin));
                        LoadProperty(ProductBilledProperty, dr.GetBoolean("ProductBilled"));
                        LoadProperty(CreatedOnProperty, dr.GetSmartDate("CreatedOn", CreatedOn.EmptyIsMin));
                        LoadProperty<IdentityField<Guid>>(CreatedByProperty, dr.GetIdentityField("CreatedBy", "CreatedByName", "CreatedByAlternateName"));
                        LoadProperty(SuspendProperty, dr.GetByte("Suspend"));
                        LoadProperty(CreatedTimezoneProperty, dr.GetString("CreatedTimezone"));
                        LoadProperty<IdentityField<Guid?>>(ParentRequestIdProperty, dr.GetNullableIdentityField("ParentRequestId", "ParentRequestName"));

                        LoadProperty(SplitBillPercentProperty, dr.GetDecimal("SplitBillPercent"));
                        LoadProperty(InvoicedQuantityProperty, dr.GetDecimal("InvoicedQuantity"));
                        LoadProperty(ReferenceNumberProperty, dr.GetString("ReferenceNumber"));
                        LoadProperty<IdentityField<Guid>>(ResponsibleProperty, dr.GetIdentityField("Responsible", "ResponsibleName", "ResponsibleAlternateName"));
                        LoadProperty(EstimatedHoursProperty, dr.GetNullableDecimal("EstimatedHours"));
                        LoadProperty(ServicesCostProperty, dr.GetNullableDecimal("ServicesCost"));
                        LoadProperty(ExpenseCostProperty, dr.GetNullableDecimal("ExpenseCost"));
                        LoadProperty(ProductCostProperty, dr.GetNullableDecimal("ProductCost"));

                        LoadProperty(UpdatedOnProperty, dr.GetSmartDate("UpdatedOn", UpdatedOn.EmptyIsMin));
                        LoadProperty<IdentityField<Guid?>>(UpdatedByProperty, dr.GetNullableIdentityField("UpdatedBy", "UpdatedByName", "UpdatedByAlternateName"));
                        LoadProperty(AllowHDOverrideProperty, dr.GetBoolean("AllowHDOverride"));
                        LoadProperty(TrackSLAProperty, dr.GetInt32("TrackSLA"));
                        LoadProperty(SLARequiredProperty, dr.GetInt32("SLARequired"));
                        // The BillingType byte is widened into an IdentityField<int> together with
                        // its display name. The same raw byte is read again below for the quantity
                        // rule.
                        LoadProperty(BillingTypeProperty, new IdentityField<int>(dr.GetByte("BillingType"), dr.GetString("RequestBillingType")));
                        LoadProperty(ParentRequestNameProperty, dr.GetString("ParentRequestName"));

                        LoadProperty<IdentityField<Guid>>(ProjectIdProperty, dr.GetIdentityField("ProjectId", "ProjectName", "ProjectAlternateName"));
                        LoadProperty(ExistInRelatedEntitiesProperty, dr.GetByte("ExistInRelatedEntities"));
                        LoadProperty(InvoiceOrTimeExistsProperty, dr.GetByte("InvoiceOrTimeExists"));
                        LoadProperty(UsedInBudgetProperty, dr.GetInt32("UsedInBudget"));
                        LoadProperty(LoggedInUserAccessProperty, dr.GetInt32("LoggedInUserAccess"));
                        LoadProperty(CanBookTimeProperty, dr.GetBoolean("CanBookTime"));
						LoadProperty(RequestTemplateIdProperty, dr.GetGuid("RequestTemplateId"));

						LoadProperty(IsCreatedByContactProperty, dr.GetBoolean("IsCreatedByContact"));
						LoadProperty(IsInitiatorContactProperty, dr.GetBoolean("IsInitiatorContact"));
						LoadProperty(IsUpdatedByContactProperty, dr.GetBoolean("IsUpdatedByContact"));
						//Disable the quantity for closed requests of this billing type
						if (dr.GetByte("BillingType") == 3 && dr.GetString("RequestStatus") == "CLO")
						{
							LoadProperty(IsQuantityDisabledProperty, true);
						}
					}
					else
					{
						// Didn't return a record
						throw new RecordNotFoundException();
					}

                    //dr2 to check if there is any unSettled invoice
                    dr.NextResult();
                    // When this result set has no row, HasNotCommittedInvoice is not loaded and
                    // keeps whatever value it held before the fetch.
                    if (dr.Read())
                    {
                        LoadProperty(HasNotCommittedInvoiceProperty, dr.GetBoolean("HasNotCommittedInvoice"));
                        if (dr.GetBoolean("HasNotCommittedInvoice"))
                        {
                            LoadProperty(IsQuantityDisabledProperty, true);
                        }
                    }

                    // move onto second result hence the attachments
                    dr.NextResult();
                    // The attachment list factory reads from the shared reader at its current
                    // position. The NextResult calls must therefore match the procedure's
                    // result-set order exactly, and their return values are not checked.
                    LoadProperty(AttachmentsProperty, RequestAttachmentEntityList.GetRequestAttachmentEntityList(dr));

                    // move onto third result hence the demands
                    dr.NextResult();
                    // For a copy fetch, demands are not loaded. The NextResult call above still
                    // runs, which keeps the following result sets aligned.
                    if (!criteria.ForCopyRequest)
                    {
                        LoadProperty(DemandsProperty, RequestDemandEntityList.GetRequestDemandEntityList(dr));
                    }

                    // moving to result 4 for related requests
                    dr.NextResult();
                    // Related requests are loaded whether or not the fetch is for a copy.
                    LoadProperty(RelatedRequestsProperty, RelatedRequestsEntityList.GetRelatedRequests(dr));

                    // moving to result 5 for request history
                    dr.NextResult();
                    // History, like demands, is skipped for a copy fetch, but its result set has
                    // already been moved onto.
                    if (!criteria.ForCopyRequest)
                    {
                        LoadProperty(HistoryProperty, RequestHistoryEntityList.GetRequestHistoryEntityList(dr));
                    }
                }
                // GetParameterValue returns an object. If the procedure leaves the output as
                // DBNull, Convert.ToInt16 throws InvalidCastException, and a value above 32767
                // throws OverflowException.
                LoadProperty(RequestCountProperty, Convert.ToInt16(cmDab.GetParameterValue(cmd, "@RequestCount")));
            }
            // A copy fetch returns the entity without property tracking, without the ReadLock call
            // and without a rule check. Those three steps run only for a normal load, in this
            // order.
            if (!criteria.ForCopyRequest)
            {                
                this.SetupPropertyTracking();
                this.ReadLock();
                this.BusinessRules.CheckRules();
            }
        }

		/// <SUMMARY>
		/// Called by csla on data fetch
		/// </SUMMARY>
		protected void DataPortal_Fetch(CriteriaGetRequestTemplate criteria)
        {
            InitializeReferenceTypeProperties();
            SqlDatabase cmDab = CPUtilities.CreateDatabase();
            // Here the command is not wrapped in a using block, unlike the request overload. Only
            // the reader is disposed at the end of the block.
            DbCommand cmd = CPUtilities.GetStoredProcCommand(cmDab, "daRequestTemplate_GetPK");
            cmDab.AddInParameter(cmd, "@RequestTemplateId", DbType.Guid, criteria.TemplateId);
            cmDab.AddInParameter(cmd, "@LoggedInUserId", DbType.Guid, new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()));
            cmDab.AddOutParameter(cmd, "@RequestCount", DbType.Int16, 100);

            using (CPSafeDataReader dr = new CPSafeDataReader(cmDab.ExecuteReader(cmd)))
            {
				// If the template row is missing, no exception is thrown. The entity keeps its
				// initialized values, and RequestCount, tracking and rules still run afterwards.
				if (dr.Read())
				{
					// The template id is stored in the request id property, so the entity's
					// RequestId holds the template's id.
					LoadProperty(RequestIdProperty, dr.GetGuid("RequestTemplateId"));
					LoadProperty<IdentityField<Guid>>(CustomerIdProperty, dr.GetIdentityField("CustomerId", "CustomerName", "CustomerAlternateName"));
					LoadProperty<IdentityField<Guid>>(EngagementIdProperty, dr.GetIdentityField("EngagementId", "EngagementName", "EngagementAlternateName"));
					LoadProperty(RequestTypeProperty, new IdentityField<string>(dr.GetString("RequestType"), dr.GetString("RequestTypeDescription")));

					LoadProperty<IdentityField<Guid>>(RequestPriorityProperty, dr.GetIdentityField("RequestPriority", "PriorityName"));
					// The status is loaded with its code only, without a display name.
					LoadProperty(RequestStatusProperty, new IdentityField<string>(dr.GetString("RequestStatus")));
					LoadProperty<IdentityField<Guid>>(HelpDeskIdProperty, dr.GetIdentityField("HelpDeskId", "HelpDeskName"));

					LoadProperty<IdentityField<Guid?>>(ResourceIdProperty, dr.GetNullableIdentityField("ResourceId", "ResourceName"));
					LoadProperty<IdentityField<Guid?>>(QueueIdProperty, dr.GetNullableIdentityField("QueueId", "QueueName"));
					LoadProperty<IdentityField<Guid>>(InitiatorProperty, dr.GetIdentityField("Initiator", "InitiatorName", "InitiatorAlternateName"));
					LoadProperty<IdentityField<Guid>>(ProductProperty, dr.GetIdentityField("Product", "ProductName"));
					LoadProperty(QuantityProperty, dr.GetNullableInt16("Quantity"));
					LoadProperty<IdentityField<Guid?>>(RequestCategoryProperty, dr.GetNullableIdentityField("RequestCategory", "CategoryName"));
					LoadProperty<IdentityField<Guid?>>(RequestSubCategoryProperty, dr.GetNullableIdentityField("RequestSubCategory", "SubCategoryName"));
					LoadProperty(DescriptionProperty, dr.GetString("Description"));
					LoadProperty(DetailsProperty, dr.GetString("Details"));
					LoadProperty(CauseProperty, dr.GetString("Cause"));
					LoadProperty(SolutionProperty, dr.GetString("Solution"));

					LoadProperty(DateRequiredProperty, dr.GetSmartDate("DateRequired", DateRequired.EmptyIsMin));
					LoadProperty(CreatedOnProperty, dr.GetSmartDate("CreatedOn", CreatedOn.EmptyIsMin));
					LoadProperty<IdentityField<Guid>>(CreatedByProperty, dr.GetIdentityField("CreatedBy"));
					LoadProperty(SuspendProperty, dr.GetByte("Suspend"));
					LoadProperty(CreatedTimezoneProperty, dr.GetString("CreatedTimezone"));
					LoadProperty<IdentityField<Guid?>>(ParentRequestIdProperty, dr.GetNullableIdentityField("ParentRequestId", "ParentRequestName"));
					LoadProperty(ReferenceNumberProperty, dr.GetString("ReferenceNumber"));
					LoadProperty<IdentityField<Guid>>(ResponsibleProperty, dr.GetIdentityField("Responsible", "ResponsibleName", "ResponsibleAlternateName"));
					LoadProperty(EstimatedHoursProperty, dr.GetNullableDecimal("EstimatedHours"));
					LoadProperty(ServicesCostProperty, dr.GetNullableDecimal("ServicesCost"));
					LoadProperty(ExpenseCostProperty, dr.GetNullableDecimal("ExpenseCost"));
					LoadProperty(ProductCostProperty, dr.GetNullableDecimal("ProductCost"));
					LoadProperty(UpdatedOnProperty, dr.GetSmartDate("UpdatedOn", UpdatedOn.EmptyIsMin));
					LoadProperty<IdentityField<Guid?>>(UpdatedByProperty, dr.GetNullableIdentityField("UpdatedBy"));

					LoadProperty(AllowHDOverrideProperty, dr.GetBoolean("AllowHDOverride"));
					LoadProperty(TrackSLAProperty, dr.GetInt32("TrackSLA"));
					LoadProperty(SLARequiredProperty, dr.GetInt32("SLARequired"));
					LoadProperty(BillingTypeProperty, new IdentityField<int>(dr.GetByte("BillingType"), dr.GetString("RequestBillingType")));
					LoadProperty<IdentityField<Guid>>(ProjectIdProperty, dr.GetIdentityField("ProjectId", "ProjectName", "ProjectAlternateName"));

					// The template name is placed in RequestNum, so whatever reads RequestNum
					// shows the template name.
					LoadProperty(RequestNumProperty, dr.GetString("TemplateName"));
					// This and the following properties have no columns in the template row. They
					// are set to fixed constants, zero or false for most, so a later load from
					// this entity never sees stale request values.
					LoadProperty(ExistInRelatedEntitiesProperty, new byte());
					LoadProperty(InvoiceOrTimeExistsProperty, new byte());
					LoadProperty(UsedInBudgetProperty, 0);
					// Access is set to the constant 2 instead of being read per user as in the
					// request overload.
					LoadProperty(LoggedInUserAccessProperty, 2);
					LoadProperty(CanBookTimeProperty, false);
					LoadProperty(IsQuantityDisabledProperty, false);
					LoadProperty(HasNotCommittedInvoiceProperty, false);
					// IsRequestTemplate is set only in this overload, which marks entities built
					// from a template.
					LoadProperty(IsRequestTemplateProperty, true);
                    // MetaDataCheck is assigned only on the template path, and always to CheckAll.
                    LoadProperty(MetaDataCheckProperty, CPMetadataCheck.CheckAll);
                }
			}
            LoadProperty(RequestCountProperty, Convert.ToInt16(cmDab.GetParameterValue(cmd, "@RequestCount")));
            // The template path calls SetupPropertyTracking and CheckRules but never calls
            // ReadLock.
            SetupPropertyTracking();
            this.BusinessRules.CheckRules();
		}
		
        #endregion

        #endregion
        // DO NOT APPEND ADDITIONAL CODE BELOW THIS COMMENT (END FILE)
	}
}
