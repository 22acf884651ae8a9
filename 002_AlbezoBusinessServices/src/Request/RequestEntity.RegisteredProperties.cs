using Albezo.BusinessServices.TeamFolder;
using Albezo.CommonServices;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.Enumerations;
using Albezo.CommonServices.Locking;
using Albezo.CommonServices.Logging;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.Shared;
using Albezo.CommonServices.Shared.NameValueLists;
using Csla;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Albezo.BusinessServices.Request
{
	/// <summary>
	/// Represents a request of resource or product by a customer.
	/// </summary>
	public partial class RequestEntity : CPBusinessBase<RequestEntity>, IRecordLock, IChangeTracking, IPropertyTracking, IMetadata
	{
		#region Property Declarations

		/// <summary>
		/// xml value for the propery RequestType when no request type has been selected
		/// </summary>
		public static string REQUEST_NOT_ASSIGNED = "not assigned";

		/// <summary>
		/// Request's unique identifier as Guid.
		/// Primary key.
		/// </summary>
		public static readonly PropertyInfo<Guid> RequestIdProperty = RegisterProperty<Guid>(p => p.RequestId);

		/// <summary>
		/// Customer's unique identifier as Guid.
		/// Part of unique constraint index.
		/// </summary>
		public static readonly PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid>> CustomerIdProperty = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid>>(p => p.CustomerId);

		/// <summary>
		/// Engagement's unique identifier as Guid.
		/// Part of unique constraint index.
		/// </summary>
		public static readonly PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid>> EngagementIdProperty = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid>>(p => p.EngagementId);

		/// <summary>
		/// Request type code.
		/// Part of unique constraint index.
		/// </summary>
		public static readonly PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<string>> RequestTypeProperty = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<string>>(p => p.RequestType);

		/// <summary>
		/// Request priority GUID value from GEN_REF.
		/// </summary>
		public static readonly PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid>> RequestPriorityProperty = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid>>(p => p.RequestPriority);

		/// <summary>
		/// Request status code.
		/// Part of unique constraint index.
		/// </summary>
		public static readonly PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<string>> RequestStatusProperty = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<string>>(p => p.RequestStatus);

		/// <summary>
		/// Request number manually-keyed or autonumbered when one is not specified with the record insert.
		/// Read-only in the application.
		/// Part of unique constraint index.
		/// </summary>
		public static readonly PropertyInfo<string> RequestNumProperty = RegisterProperty<string>(p => p.RequestNum);

		/// <summary>
		/// HelpDesk's unique identifier as Guid.
		/// </summary>
		public static readonly PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid>> HelpDeskIdProperty = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid>>(p => p.HelpDeskId);

		/// <summary>
		/// Resource's unique identifier as Guid.
		/// </summary>
		public static readonly PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?>> ResourceIdProperty = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?>>(p => p.ResourceId);

		/// <summary>
		/// Queue's unique identifier as Guid.
		/// </summary>
		public static readonly PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?>> QueueIdProperty = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?>>(p => p.QueueId);

		/// <summary>
		/// Initiator's unique identifier as Guid.
		/// </summary>
		public static readonly PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid>> InitiatorProperty = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid>>(p => p.Initiator);

		/// <summary>
		/// Product's GUID value from INV_PRODUCT/INV_SERVICE
		/// </summary>
		public static readonly PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid>> ProductProperty = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid>>(p => p.Product);

		/// <summary>
		/// Quantity required for the requested product or service
		/// </summary>
		public static readonly PropertyInfo<Nullable<short>> QuantityProperty = RegisterProperty<Nullable<short>>(p => p.Quantity);

		/// <summary>
		/// Request category GUID value from GEN_REF
		/// </summary>
		public static readonly PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?>> RequestCategoryProperty = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?>>(p => p.RequestCategory);

		/// <summary>
		/// Request sub-category GUID value from GEN_REF
		/// </summary>
		public static readonly PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?>> RequestSubCategoryProperty = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?>>(p => p.RequestSubCategory);

		/// <summary>
		/// Request's description
		/// </summary>
		public static readonly PropertyInfo<String> DescriptionProperty = RegisterProperty<String>(p => p.Description);

		/// <summary>
		/// Request's details
		/// </summary>
		public static readonly PropertyInfo<String> DetailsProperty = RegisterProperty<String>(p => p.Details);

		/// <summary>
		/// Profile cause section text
		/// </summary>
		public static readonly PropertyInfo<String> CauseProperty = RegisterProperty<String>(p => p.Cause);

		/// <summary>
		/// Profile solution section text
		/// </summary>
		public static readonly PropertyInfo<String> SolutionProperty = RegisterProperty<String>(p => p.Solution);

		/// <summary>
		/// KB identifier as Guid
		/// </summary>
		public static readonly PropertyInfo<Guid> KBIdProperty = RegisterProperty<Guid>(p => p.KBId);

		/// <summary>
		/// Date/time that the request is required for. will be combined with hour/minute that follow (as timestamp).
		/// </summary>
		public static readonly PropertyInfo<SmartDate> DateRequiredProperty = RegisterProperty<SmartDate>(p => p.DateRequired, new SmartDate(SmartDate.EmptyValue.MinDate));

		/// <summary>
		/// Request's product billed flag
		/// </summary>
		public static readonly PropertyInfo<bool> ProductBilledProperty = RegisterProperty<bool>(p => p.ProductBilled);

		/// <summary>
		/// Date that the request is created on
		/// </summary>
		public static readonly PropertyInfo<SmartDate> CreatedOnProperty = RegisterProperty<SmartDate>(p => p.CreatedOn, new SmartDate(SmartDate.EmptyValue.MinDate));

		/// <summary>
		/// Resource's ID which created the request
		/// </summary>
		public static readonly PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid>> CreatedByProperty = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid>>(p => p.CreatedBy);

		/// <summary>
		/// Flag whether new opportunity is automatically suspended or not
		/// </summary>
		public static readonly PropertyInfo<byte> SuspendProperty = RegisterProperty<byte>(p => p.Suspend);

		/// <summary>
		/// String value represents the timezone in which the request was created.
		/// </summary>
		public static readonly PropertyInfo<string> CreatedTimezoneProperty = RegisterProperty<string>(p => p.CreatedTimezone);

		/// <summary>
		/// Guid value for the parent request if exists or a null if doesn't.
		/// </summary>
		public static readonly PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<Nullable<Guid>>> ParentRequestIdProperty = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<Nullable<Guid>>>(p => p.ParentRequestId);

		/// <summary>
		/// Decimal value in percentage representing the split bill percent to parent
		/// </summary>
		public static readonly PropertyInfo<decimal> SplitBillPercentProperty = RegisterProperty<decimal>(p => p.SplitBillPercent);

		/// <summary>
		/// Value representing the invoiced quantity for this request
		/// </summary>
		public static readonly PropertyInfo<decimal> InvoicedQuantityProperty = RegisterProperty<decimal>(p => p.InvoicedQuantity);

		/// <summary>
		/// Value representing the reference number for this request
		/// </summary>
		public static readonly PropertyInfo<string> ReferenceNumberProperty = RegisterProperty<string>(p => p.ReferenceNumber);

		/// <summary>
		/// Property representing the user guid to which the request is responsible to.
		/// </summary>
		public static readonly PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid>> ResponsibleProperty = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid>>(p => p.Responsible);

		/// <summary>
		/// Property representing estimated hours for this request.
		/// </summary>
		public static readonly PropertyInfo<Nullable<decimal>> EstimatedHoursProperty = RegisterProperty<Nullable<decimal>>(p => p.EstimatedHours);

		/// <summary>
		/// Property representing the services cost estimation for this request.
		/// </summary>
		public static readonly PropertyInfo<Nullable<decimal>> ServicesCostProperty = RegisterProperty<Nullable<decimal>>(p => p.ServicesCost);

		/// <summary>
		/// Property representing the expense cost estimation for this request.
		/// </summary>
		public static readonly PropertyInfo<Nullable<decimal>> ExpenseCostProperty = RegisterProperty<Nullable<decimal>>(p => p.ExpenseCost);

		/// <summary>
		/// Property representing the product cost estimation for this request.
		/// </summary>
		public static readonly PropertyInfo<Nullable<decimal>> ProductCostProperty = RegisterProperty<Nullable<decimal>>(p => p.ProductCost);

        /// <summary>
        /// Date that the request is updated on
        /// </summary>
        public static readonly PropertyInfo<SmartDate> UpdatedOnProperty = RegisterProperty<SmartDate>(p => p.UpdatedOn, new SmartDate(SmartDate.EmptyValue.MinDate));

        /// <summary>
        /// Resource's ID which updated the request
        /// </summary>
        public static readonly PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?>> UpdatedByProperty = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid?>>(p => p.UpdatedBy);

		/// <summary>
		/// Allow helpdesk rule overrider true/false value
		/// </summary>
		public static readonly PropertyInfo<bool> AllowHDOverrideProperty = RegisterProperty<bool>(p => p.AllowHDOverride);

		/// <summary>
		/// Property representing the billing type for the order.
		/// </summary>
		public static readonly PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<int>> BillingTypeProperty = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<int>>(p => p.BillingType);

		/// <summary>
		/// Track SLA Property
		/// </summary>
		public static readonly PropertyInfo<int> TrackSLAProperty = RegisterProperty<int>(p => p.TrackSLA);

		/// <summary>
		/// SLA Required Property
		/// </summary>
		public static readonly PropertyInfo<int> SLARequiredProperty = RegisterProperty<int>(p => p.SLARequired);

		/// <summary>
		/// String value representing the name of the parent request.
		/// </summary>
		public static readonly PropertyInfo<string> ParentRequestNameProperty = RegisterProperty<string>(p => p.ParentRequestName);

		/// <summary>
		/// Guid for the request's project. Always null for requests. Overridden in opportunity entities.
		/// </summary>
		public static readonly Csla.PropertyInfo<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid>> ProjectIdProperty = RegisterProperty<Albezo.CommonServices.BO.DataTypes.IdentityField<Guid>>(p => p.ProjectId);

		/// <summary>
		/// Exist in Related Entities Property
		/// </summary>
		public static readonly PropertyInfo<byte> ExistInRelatedEntitiesProperty = RegisterProperty<byte>(p => p.ExistInRelatedEntities);

		/// <summary>
		/// InvoiceOrTimeExists Property
		/// </summary>
		public static readonly PropertyInfo<byte> InvoiceOrTimeExistsProperty = RegisterProperty<byte>(p => p.InvoiceOrTimeExists);

		/// <summary>
		/// UsedInBudget Property
		/// </summary>
		public static readonly PropertyInfo<int> UsedInBudgetProperty = RegisterProperty<int>(p => p.UsedInBudget);

		/// <summary>
		/// LoggedInUserAccess Property
		/// </summary>
		public static readonly PropertyInfo<int> LoggedInUserAccessProperty = RegisterProperty<int>(p => p.LoggedInUserAccess);

		/// <summary>
		/// Portal temporary data identifier.
		/// </summary>
		public static readonly PropertyInfo<Guid> PortalDataIdProperty = RegisterProperty<Guid>(p => p.PortalDataId);

		/// <summary>
		/// Count interswitch requests shared Engagement and Customer properties
		/// </summary>
		public static readonly PropertyInfo<short> RequestCountProperty = RegisterProperty<short>(p => p.RequestCount);

		/// <summary>
		/// HasNotCommittedInvoice Property
		/// </summary>
		public static readonly PropertyInfo<bool> HasNotCommittedInvoiceProperty = RegisterProperty<bool>(p => p.HasNotCommittedInvoice);

		/// <summary>
		/// IsQuantityDisabled Property
		/// </summary>
		public static readonly Csla.PropertyInfo<bool> IsQuantityDisabledProperty = RegisterProperty<bool>(p => p.IsQuantityDisabled);

		/// <summary>
		/// Property that represents if the request booking flag from engagment settings
		/// </summary>
		public static readonly PropertyInfo<bool> CanBookTimeProperty = RegisterProperty<bool>(p => p.CanBookTime);

		/// <summary>
		/// Demande xml property
		/// </summary>
		public static readonly PropertyInfo<string> DemandsXMLProperty = RegisterProperty<string>(p => p.DemandsXML);

		/// <summary>
		/// Request attchments
		/// </summary>
		public static readonly PropertyInfo<RequestAttachmentEntityList> AttachmentsProperty = RegisterProperty<RequestAttachmentEntityList>(new PropertyInfo<RequestAttachmentEntityList>("Attachments"));

		/// <summary>
		/// Request Demande property
		/// </summary>
		public static readonly PropertyInfo<RequestDemandEntityList> DemandsProperty = RegisterProperty<RequestDemandEntityList>(new PropertyInfo<RequestDemandEntityList>("Demands"));

		/// <summary>
		/// Request RelatedRequests property
		/// </summary>
		public static readonly PropertyInfo<RelatedRequestsEntityList> RelatedRequestsProperty = RegisterProperty<RelatedRequestsEntityList>(new PropertyInfo<RelatedRequestsEntityList>("RelatedRequests"));

		/// <summary>
		/// Request history property
		/// </summary>
		public static readonly PropertyInfo<RequestHistoryEntityList> HistoryProperty = RegisterProperty<RequestHistoryEntityList>(new PropertyInfo<RequestHistoryEntityList>("History"));

		/// <summary>
		/// Request history Comments
		/// </summary>
		public static readonly PropertyInfo<String> HistoryCommentProperty = RegisterProperty<String>(p => p.HistoryComment);

		/// <summary>
		/// Request history Comments Visblity
		/// </summary>
		public static readonly PropertyInfo<bool> HistoryCommentOnClientPortalProperty = RegisterProperty<bool>(p => p.HistoryCommentOnClientPortal);

		/// <summary>
		/// Request Template Property
		/// </summary>
		public static readonly PropertyInfo<bool> IsRequestTemplateProperty = RegisterProperty<bool>(p => p.IsRequestTemplate);

		/// <summary>
		/// Request Template id Property
		/// </summary>
		public static readonly PropertyInfo<Guid> RequestTemplateIdProperty = RegisterProperty<Guid>(p => p.RequestTemplateId);

		/// <summary>
		/// Request created from Client Portal Property
		/// </summary>
		public static readonly PropertyInfo<bool> IsClientPortalProperty = RegisterProperty<bool>(p => p.IsClientPortal);

		/// <summary>
		/// Client Portal public comments exist Property
		/// </summary>
		public static readonly PropertyInfo<bool> IsClientPortalPublicCommentsExistsProperty = RegisterProperty<bool>(p => p.IsClientPortalPublicCommentsExists);

		/// <summary>
		/// Request created from Client Portal
		/// </summary>
		public static readonly PropertyInfo<bool> IsCreatedByContactProperty = RegisterProperty<bool>(p => p.IsCreatedByContact);

		/// <summary>
		/// Is the Initiator a contact ?
		/// </summary>
		public static readonly PropertyInfo<bool> IsInitiatorContactProperty = RegisterProperty<bool>(p => p.IsInitiatorContact);

		/// <summary>
		/// Last Update is by a Contact
		/// </summary>
		public static readonly PropertyInfo<bool> IsUpdatedByContactProperty = RegisterProperty<bool>(p => p.IsUpdatedByContact);

		/// <summary>
		/// Team Folders that are associated with the Project
		/// </summary>
		public static readonly PropertyInfo<TeamFolderEntityList> TeamFoldersProperty = RegisterProperty<TeamFolderEntityList>(p => p.TeamFolders);

		/// <summary>
		/// RecordLock Property
		/// </summary>
		public static readonly PropertyInfo<RecordLockEntity> RecordLockProperty = RegisterProperty<RecordLockEntity>(p => p.RecordLock);

		#endregion;

		/// <summary>
		/// Private class to implement rule to validated "ReadOnly" properties.
		/// </summary>
		private class ValidateReadonlyPropertiesRule : CPBusinessRule
		{
			/// <summary>
			/// The primary property is the rule's only input, so the rule reruns only when that
			/// property changes.
			/// </summary>
			public ValidateReadonlyPropertiesRule(Csla.Core.IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode) : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
			{
				this.InputProperties = new List<Csla.Core.IPropertyInfo>(new Csla.Core.IPropertyInfo[] { primaryProperty });
			}

			protected override void Execute(Csla.Rules.IRuleContext context)
			{
				RequestEntity request = (RequestEntity)context.Target;
				// New records and templates skip this rule, so customer, engagement and initiator
				// can be set freely until the first save, and on templates at any time.
				if (!request.IsNew && !request.IsRequestTemplate)
				{
					// Only CustomerId, EngagementId and Initiator are handled here. If the rule is
					// attached to any other property, it adds no result.
					if (this.PrimaryProperty.Name == "CustomerId")
					{
						// This compares only the Id inside the IdentityField against the value
						// recorded in OriginalValues. The cast through object requires that the
						// stored original for this property be an IdentityField<Guid>; any other
						// type throws InvalidCastException here.
						if (!((Albezo.CommonServices.BO.DataTypes.IdentityField<Guid>)request.OriginalValues[this.PrimaryProperty.Name].Value).Id.Equals(request.CustomerId.Id))
						{
							// Each message is looked up by page content id, and the field caption
							// fills the message's placeholder.
							string errMessage = PageContentNameValueList.GetStrings(new string[] { this.PageContentId }).GetPageContentValue(this.PageContentId, new string[] { this.FieldCaption });
							context.AddErrorResult(this.PrimaryProperty, errMessage);
						}
					}
					else if (this.PrimaryProperty.Name == "EngagementId")
					{
						if (!((Albezo.CommonServices.BO.DataTypes.IdentityField<Guid>)request.OriginalValues[this.PrimaryProperty.Name].Value).Id.Equals(request.EngagementId.Id))
						{
							string errMessage = PageContentNameValueList.GetStrings(new string[] { this.PageContentId }).GetPageContentValue(this.PageContentId, new string[] { this.FieldCaption });
							context.AddErrorResult(this.PrimaryProperty, errMessage);
						}
					}
					else if (this.PrimaryProperty.Name == "Initiator")
					{
						if (!((Albezo.CommonServices.BO.DataTypes.IdentityField<Guid>)request.OriginalValues[this.PrimaryProperty.Name].Value).Id.Equals(request.Initiator.Id))
						{
							string errMessage = PageContentNameValueList.GetStrings(new string[] { this.PageContentId }).GetPageContentValue(this.PageContentId, new string[] { this.FieldCaption });
							context.AddErrorResult(this.PrimaryProperty, errMessage);
						}
					}
				}
			}
		}

		/// <summary>
		/// Private class to implement rule to validate the Quantity field based on the Billing Type of request.
		/// </summary>
		private class ValidateBillingTypeQuantityRule : CPBusinessRule
		{
			/// <summary>
			/// This is the number format used to show the upper quantity limit in the error text.
			/// </summary>
			public string Format { get; private set; }
			/// <summary>
			/// This constructor takes the caption before the page content id, the reverse of the
			/// base constructor's order. Callers must pass arguments in this order.
			/// </summary>
			public ValidateBillingTypeQuantityRule(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption, string pageContentId, string format, int apiErrorCode)
				: base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
			{
				// The format string is applied to Int16.MaxValue when the error message is built.
				Format = format;
				this.InputProperties = new List<Csla.Core.IPropertyInfo>(new Csla.Core.IPropertyInfo[] { primaryProperty });
			}

			protected override void Execute(Csla.Rules.IRuleContext context)
			{
				RequestEntity request = (RequestEntity)context.Target;
				Guid engId = request.EngagementId.Id;
				string reqTypeCode = request.RequestType.Id;
				// Non_Billable is the default, so a missing or ambiguous setting never makes the
				// quantity mandatory.
				int requestBillingType = (int)RequestBillingType.Non_Billable;


				// Only Quantity is checked, and only once a request type is chosen. With an empty
				// type code the rule adds no error, whatever the quantity.
				if (reqTypeCode.Length > 0 && this.PrimaryProperty.Name == "Quantity")
				{
					#region valid the quantity of the request
					RequestTypesNameValueList requestTypes = RequestTypesNameValueList.GetRequestTypeEngSettings(engId, reqTypeCode);
					// Billing settings are used only when exactly one row comes back for this
					// engagement and type. Zero rows or several rows leave the type Non_Billable,
					// and then no quantity check runs.
					if (requestTypes.Count == 1)
					{
						requestBillingType = requestTypes[0].Value.RequestBillingType;
					}
					if (requestBillingType.Equals((int)RequestBillingType.Fixed_Price))
					{
						// Quantity is a nullable short, so the upper bound always holds once the
						// value is non-null; in practice a fixed-price request needs a non-null
						// quantity of at least 1. Null, zero and negative values all fail.
						if (request.Quantity != null && request.Quantity > 0 && request.Quantity <= Int16.MaxValue)
						{
							//Valid, do nothing.
						}
						else
						{
                            // The message receives the largest short, 32767, formatted with the
                            // rule's Format string. The message itself does not change with the
                            // value that failed.
                            string errMessage = PageContentNameValueList.GetStrings(new string[] { this.PageContentId }).GetPageContentValue(this.PageContentId, new string[] { Int16.MaxValue.ToString(Format) });
                            context.AddErrorResult(this.PrimaryProperty, errMessage);
							return;
						}
					}
					#endregion
				}
			}
		}

		/// <summary>
		/// Private class to implement rule to validate the Request Category field based on the Request Type and Category metadata of request.
		/// </summary>
		private class ValidateRequestCategoryRule : CPBusinessRule
		{
			public string FieldCaptionPR { get; private set; }
			public string FieldCaptionNonPR { get; private set; }

			/// <summary>
			/// The API error code is fixed to RequestCategoryRequired and the base caption is
			/// empty, because the caption is chosen per request type inside Execute.
			/// </summary>
			public ValidateRequestCategoryRule(Csla.Core.IPropertyInfo primaryProperty, string fieldCaptionPR, string fieldCaptionNonPR, string pageContentId)
				: base(primaryProperty, pageContentId, String.Empty, CPEnumerations.APIErrors.RequestCategoryRequired)
			{
				FieldCaptionPR = fieldCaptionPR;
				FieldCaptionNonPR = fieldCaptionNonPR;
				this.InputProperties = new List<Csla.Core.IPropertyInfo>(new Csla.Core.IPropertyInfo[] { primaryProperty });
			}

			protected override void Execute(Csla.Rules.IRuleContext context)
			{
				RequestEntity request = (RequestEntity)context.Target;
				#region Check the mandatory meta data
				// The search is by the metadata field name. A result of -1 means no metadata
				// entry, and mandatory then stays true for non-template requests.
				int requestCategory = request.MetaData.IndexOf("RequestCategory");
				// Templates never require a category. For other requests a category is required by
				// default unless metadata for this field says otherwise.
				bool mandatory = !request.IsRequestTemplate;
				if (mandatory)
				{
					if (requestCategory > -1)
					{
						MetaDataEntity metaData = request.MetaData.ElementAt(requestCategory);
						if (metaData != null)
						{
							// The metadata setting takes over from the default and can make the
							// category optional.
							mandatory = metaData.IsFieldMandatory();
						}
					}
				}
				#endregion
				// A null RequestCategory wrapper raises no error. Only a present but empty value
				// fails.
				if (mandatory && request.RequestCategory != null && request.RequestCategory.IsEmpty)
				{
					string errMessage;
					// The "PR" request type gets its own caption, and every other type uses the
					// non-PR caption.
					if (request.RequestType.Id.Equals("PR"))
					{
						errMessage = PageContentNameValueList.GetStrings(new string[] { this.PageContentId }).GetPageContentValue(this.PageContentId, new string[] { FieldCaptionPR });
					}
					else
					{
						errMessage = PageContentNameValueList.GetStrings(new string[] { this.PageContentId }).GetPageContentValue(this.PageContentId, new string[] { FieldCaptionNonPR });
					}
					context.AddErrorResult(this.PrimaryProperty, errMessage);
				}
			}
		}

		/// <summary>
		/// Private class to implement rule to validate the Request Assignment field based on the Request Assignment metadata of request.
		/// </summary>
		private class ValidateAssignmentRule : CPBusinessRule
		{
			/// <summary>
			/// The base caption is empty because the message takes no field caption.
			/// </summary>
			public ValidateAssignmentRule(Csla.Core.IPropertyInfo primaryProperty, string pageContentId, int apiErrorCode)
				: base(primaryProperty, pageContentId, String.Empty, apiErrorCode)
			{
				this.InputProperties = new List<Csla.Core.IPropertyInfo>(new Csla.Core.IPropertyInfo[] { primaryProperty });
			}

			protected override void Execute(Csla.Rules.IRuleContext context)
			{
				RequestEntity request = (RequestEntity)context.Target;
				int requestAssignmentIndex = request.MetaData.IndexOf("RequestAssignment");
				// Unlike the category rule, the default here is not mandatory. Only metadata can
				// make the assignment required.
				bool mandatory = false;
				// Assignment is checked only for non-portal, non-template requests that have a
				// RequestAssignment metadata entry and whose status is not "CLO" or "CAN". Without
				// a metadata entry the assignment is never required.
				if (!request.IsClientPortal && !request.IsRequestTemplate && requestAssignmentIndex > -1 &&
					!request.RequestStatus.Id.Equals("CLO") && !request.RequestStatus.Id.Equals("CAN"))
				{
					MetaDataEntity metaData = request.MetaData.ElementAt(requestAssignmentIndex);
					if (metaData != null)
					{
						mandatory = metaData.IsFieldMandatory();
					}
					// The error needs both the resource and the queue present and empty. Either
					// one filled satisfies the rule, and a null wrapper on either skips the check.
					if (mandatory && request.ResourceId != null && request.QueueId != null && request.ResourceId.IsEmpty && request.QueueId.IsEmpty)
					{
						// This message is looked up with no caption arguments.
						string errMessage = PageContentNameValueList.GetStrings(new string[] { this.PageContentId }).GetPageContentValue(this.PageContentId);
						context.AddErrorResult(this.PrimaryProperty, errMessage);
					}
				}
			}
		}
	}
}
