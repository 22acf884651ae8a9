/*
 * Defines the editable request business object on CSLA: each property lives in a field-manager
 * slot read through GetProperty and written through SetProperty, which runs that property's rules.
 * Child lists hold attachments, demands, related requests and history, and team folders are
 * fetched on first access. Static factory methods build a criteria object and pass it to
 * DataPortal Fetch, Create or Delete, and CSLA routes the call to the data-access method that
 * matches the criteria type. Validation rules are registered from captions and metadata fetched by
 * one loader command. PropertyHasChanged re-checks the rules shared by RequestType and Quantity,
 * and clears the assignment when the status becomes closed or cancelled.
 */
using Albezo.BusinessServices.TeamFolder;
using Albezo.CommonServices;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.Enumerations;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Locking;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.Security;
using Csla;
using Csla.Core;
using Csla.Rules;
using Csla.Rules.CommonRules;
using System;
using System.Linq;

namespace Albezo.BusinessServices.Request
{
    /// <summary>
    /// Business class that represents a request.
    /// </summary>
    [Serializable]
    public partial class RequestEntity : CPBusinessBase<RequestEntity>, IRecordLock
    {
        #region Business Properties

        /// <summary>
        /// Child collections have no setter; for a new request InitializeReferenceTypeProperties
        /// loads an empty list into each of these four slots, so callers add to the list they get
        /// back rather than replacing it.
        /// </summary>
        public RequestAttachmentEntityList Attachments
        {
            get { return GetProperty(AttachmentsProperty); }
        }

        public RequestDemandEntityList Demands
        {
            get { return GetProperty(DemandsProperty); }
        }

        public RelatedRequestsEntityList RelatedRequests
        {
            get { return GetProperty(RelatedRequestsProperty); }
        }

        public RequestHistoryEntityList History
        {
            get { return GetProperty(HistoryProperty); }
        }

        /// <summary>
        /// Has no setter: the id is placed with LoadProperty in DataPortal_Create, so callers can
        /// read it but only the data-access code assigns it.
        /// </summary>
        public Guid RequestId
        {
            get { return GetProperty(RequestIdProperty); }
        }

        public IdentityField<Guid> CustomerId
        {
            get { return GetProperty(CustomerIdProperty); }
            set { SetProperty(CustomerIdProperty, value); }
        }

        public IdentityField<Guid> EngagementId
        {
            get { return GetProperty(EngagementIdProperty); }
            set { SetProperty(EngagementIdProperty, value); }
        }

        /// <summary>
        /// Carries the most rules of any property: a maximum length of 3, the billing-type and
        /// quantity check shared with Quantity, the demand check, the request-type check and the
        /// availability check; changing it also re-checks Quantity in PropertyHasChanged.
        /// </summary>
        public IdentityField<string> RequestType
        {
            get { return GetProperty(RequestTypeProperty); }
            set { SetProperty(RequestTypeProperty, value); }
        }

        public IdentityField<Guid> RequestPriority
        {
            get { return GetProperty(RequestPriorityProperty); }
            set { SetProperty(RequestPriorityProperty, value); }
        }

        /// <summary>
        /// A change to this value is inspected in PropertyHasChanged: an id equal to "CLO" or
        /// "CAN", compared ignoring case, clears ResourceId and QueueId.
        /// </summary>
        public IdentityField<string> RequestStatus
        {
            get { return GetProperty(RequestStatusProperty); }
            set { SetProperty(RequestStatusProperty, value); }
        }

        public string RequestNum
        {
            get { return GetProperty(RequestNumProperty); }
            set { SetProperty(RequestNumProperty, value); }
        }

        public IdentityField<Guid> HelpDeskId
        {
            get { return GetProperty(HelpDeskIdProperty); }
            set { SetProperty(HelpDeskIdProperty, value); }
        }

        /// <summary>
        /// Validated by ValidateAssignmentRule, and set to a null IdentityField by
        /// PropertyHasChanged when the request is closed or cancelled.
        /// </summary>
        public IdentityField<Guid?> ResourceId
        {
            get { return GetProperty(ResourceIdProperty); }
            set { SetProperty(ResourceIdProperty, value); }
        }

        public IdentityField<Guid?> QueueId
        {
            get { return GetProperty(QueueIdProperty); }
            set { SetProperty(QueueIdProperty, value); }
        }

        public IdentityField<Guid> Initiator
        {
            get { return GetProperty(InitiatorProperty); }
            set { SetProperty(InitiatorProperty, value); }
        }

        public IdentityField<Guid> Product
        {
            get { return GetProperty(ProductProperty); }
            set { SetProperty(ProductProperty, value); }
        }

        /// <summary>
        /// Nullable; its billing-type rule is also registered on RequestType, and each of the two
        /// properties re-checks the other's rules when it changes.
        /// </summary>
        public short? Quantity
        {
            get { return GetProperty(QuantityProperty); }
            set { SetProperty(QuantityProperty, value); }
        }

        public IdentityField<Guid?> RequestCategory
        {
            get { return GetProperty(RequestCategoryProperty); }
            set { SetProperty(RequestCategoryProperty, value); }
        }

        public IdentityField<Guid?> RequestSubCategory
        {
            get { return GetProperty(RequestSubCategoryProperty); }
            set { SetProperty(RequestSubCategoryProperty, value); }
        }

        public string Description
        {
            get { return GetProperty(DescriptionProperty); }
            set { SetProperty(DescriptionProperty, value); }
        }

        public string Details
        {
            get { return GetProperty(DetailsProperty); }
            set { SetProperty(DetailsProperty, value); }
        }

        public string Cause
        {
            get { return GetProperty(CauseProperty); }
            set { SetProperty(CauseProperty, value); }
        }

        public string Solution
        {
            get { return GetProperty(SolutionProperty); }
            set { SetProperty(SolutionProperty, value); }
        }

        public Guid KBId
        {
            get { return GetProperty(KBIdProperty); }
            set { SetProperty(KBIdProperty, value); }
        }

        public SmartDate DateRequired
        {
            get { return GetProperty(DateRequiredProperty); }
            set { SetProperty(DateRequiredProperty, value); }
        }

        public bool ProductBilled
        {
            get { return GetProperty(ProductBilledProperty); }
            set { SetProperty(ProductBilledProperty, value); }
        }

        /// <summary>
        /// Has no setter; callers can only read the value the object was loaded with.
        /// </summary>
        public SmartDate CreatedOn
        {
            get { return GetProperty(CreatedOnProperty); }
        }

        public IdentityField<Guid> CreatedBy
        {
            get { return GetProperty(CreatedByProperty); }
            set { SetProperty(CreatedByProperty, value); }
        }

        public byte Suspend
        {
            get { return GetProperty(SuspendProperty); }
            set { SetProperty(SuspendProperty, value); }
        }

        public string CreatedTimezone
        {
            get { return GetProperty(CreatedTimezoneProperty); }
            set { SetProperty(CreatedTimezoneProperty, value); }
        }

        public IdentityField<Guid?> ParentRequestId
        {
            get { return GetProperty(ParentRequestIdProperty); }
            set { SetProperty(ParentRequestIdProperty, value); }
        }

        public decimal SplitBillPercent
        {
            get { return GetProperty(SplitBillPercentProperty); }
            set { SetProperty(SplitBillPercentProperty, value); }
        }

        public decimal InvoicedQuantity
        {
            get { return GetProperty(InvoicedQuantityProperty); }
            set { SetProperty(InvoicedQuantityProperty, value); }
        }

        public string ReferenceNumber
        {
            get { return GetProperty(ReferenceNumberProperty); }
            set { SetProperty(ReferenceNumberProperty, value); }
        }

        public IdentityField<Guid> Responsible
        {
            get { return GetProperty(ResponsibleProperty); }
            set { SetProperty(ResponsibleProperty, value); }
        }

        public decimal? EstimatedHours
        {
            get { return GetProperty(EstimatedHoursProperty); }
            set { SetProperty(EstimatedHoursProperty, value); }
        }

        /// <summary>
        /// This cost and the two that follow, together with EstimatedHours, are held by
        /// ValidateDecimalValueRule to the range 0 to 999999999999.9999, so a value such as -1
        /// breaks the rule.
        /// </summary>
        public decimal? ServicesCost
        {
            get { return GetProperty(ServicesCostProperty); }
            set { SetProperty(ServicesCostProperty, value); }
        }

        public decimal? ExpenseCost
        {
            get { return GetProperty(ExpenseCostProperty); }
            set { SetProperty(ExpenseCostProperty, value); }
        }

        public decimal? ProductCost
        {
            get { return GetProperty(ProductCostProperty); }
            set { SetProperty(ProductCostProperty, value); }
        }

        public SmartDate UpdatedOn
        {
            get { return GetProperty(UpdatedOnProperty); }
        }

        public IdentityField<Guid?> UpdatedBy
        {
            get { return GetProperty(UpdatedByProperty); }
        }

        /// <summary>
        /// Has no setter; the only shown assignment is in DataPortal_Create, which loads true for
        /// every new request.
        /// </summary>
        public bool AllowHDOverride
        {
            get { return GetProperty(AllowHDOverrideProperty); }
        }

        public IdentityField<int> BillingType
        {
            get { return GetProperty(BillingTypeProperty); }
            set { SetProperty(BillingTypeProperty, value); }
        }

        public int TrackSLA
        {
            get { return GetProperty(TrackSLAProperty); }
            set { SetProperty(TrackSLAProperty, value); }
        }

        public int SLARequired
        {
            get { return GetProperty(SLARequiredProperty); }
            set { SetProperty(SLARequiredProperty, value); }
        }

        public string ParentRequestName
        {
            get { return GetProperty(ParentRequestNameProperty); }
            set { SetProperty(ParentRequestNameProperty, value); }
        }

        public IdentityField<Guid> ProjectId
        {
            get { return GetProperty(ProjectIdProperty); }
            set { SetProperty(ProjectIdProperty, value); }
        }

        /// <summary>
        /// This flag and the read-only properties after it have no setter, so their values come
        /// only from what the object was loaded with.
        /// </summary>
        public byte ExistInRelatedEntities
        {
            get { return GetProperty(ExistInRelatedEntitiesProperty); }
        }

        public byte InvoiceOrTimeExists
        {
            get { return GetProperty(InvoiceOrTimeExistsProperty); }
        }

        public int UsedInBudget
        {
            get { return GetProperty(UsedInBudgetProperty); }
        }

        public int LoggedInUserAccess
        {
            get { return GetProperty(LoggedInUserAccessProperty); }
        }

        public Guid PortalDataId
        {
            get { return GetProperty(PortalDataIdProperty); }
        }

        public short RequestCount
        {
            get { return GetProperty(RequestCountProperty); }
        }

        public bool HasNotCommittedInvoice
        {
            get { return GetProperty(HasNotCommittedInvoiceProperty); }
        }

        public bool IsQuantityDisabled
        {
            get { return GetProperty(IsQuantityDisabledProperty); }
        }

        public bool CanBookTime
        {
            get { return GetProperty(CanBookTimeProperty); }
        }

        /// <summary>
        /// Setting the demands XML also re-checks the rules on RequestTypeProperty, because
        /// ValidateDemandRule is registered on RequestType and not on this property; without that
        /// call, demand errors would not appear until RequestType changed.
        /// </summary>
        public string DemandsXML
        {
            get { return GetProperty(DemandsXMLProperty); }
            set
            {
                SetProperty(DemandsXMLProperty, value);
                BusinessRules.CheckRules(RequestTypeProperty);
            }
        }

        public MetaDataEntityList MetaData
        {
            // Builds a new MetadataCache on every read and returns the list stored under the class
            // name, so repeated reads each go through Get.
            get { return new MetadataCache().Get(nameof(RequestEntity)); }
        }

        public string HistoryComment
        {
            get { return GetProperty(HistoryCommentProperty); }
            set { SetProperty(HistoryCommentProperty, value); }
        }

        public bool HistoryCommentOnClientPortal
        {
            get { return GetProperty(HistoryCommentOnClientPortalProperty); }
            set { SetProperty(HistoryCommentOnClientPortalProperty, value); }
        }

        public bool IsRequestTemplate
        {
            get { return GetProperty(IsRequestTemplateProperty); }
        }

        public bool IsClientPortal
        {
            get { return GetProperty(IsClientPortalProperty); }
        }

        public Guid RequestTemplateId
        {
            get { return GetProperty(RequestTemplateIdProperty); }
            set { SetProperty(RequestTemplateIdProperty, value); }
        }

        public bool IsClientPortalPublicCommentsExists
        {
            get { return GetProperty(IsClientPortalPublicCommentsExistsProperty); }
        }

        public bool IsCreatedByContact
        {
            get { return GetProperty(IsCreatedByContactProperty); }
        }

        public bool IsInitiatorContact
        {
            get { return GetProperty(IsInitiatorContactProperty); }
        }

        public bool IsUpdatedByContact
        {
            get { return GetProperty(IsUpdatedByContactProperty); }
        }

        /// <summary>
        /// Team folders of the request, loaded on first access.
        /// </summary>
        public TeamFolderEntityList TeamFolders
        {
            get
            {
                // The slot is filled on first read only; a later read finds the field and skips
                // the fetch.
                if (!FieldManager.FieldExists(TeamFoldersProperty))
                {
                    // LoadProperty stores the list without running rules or marking the object
                    // dirty, and ReadProperty reads the id the same way, so a lazy fetch does not
                    // count as an edit.
                    LoadProperty(TeamFoldersProperty, TeamFolderEntityList.GetTeamFoldersByEntity("REQ", ReadProperty(RequestIdProperty)));
                    // Raised by hand because LoadProperty does not send change notification, so
                    // bound views learn that the list has arrived.
                    OnPropertyChanged(TeamFoldersProperty);
                }
                return GetProperty(TeamFoldersProperty);
            }
        }

        #endregion Business Properties

        #region Business Rules
        #region Rules Metadata

        /// <summary>
        /// Adds custom business rules.
        /// </summary>
        protected override void AddBusinessRules()
        {
            // Base rules go first, so the request rules below are added on top of them.
            base.AddBusinessRules();

            // Get all necessary rules data in a single DB call.
            var dependentCaptions = new Csla.Core.MobileList<string>()
            {
                PageContentIds.OpportunityTypeCaption,
                PageContentIds.EngagementCaption,
                PageContentIds.CustomerCaption,
                PageContentIds.InvoiceCaption,
                PageContentIds.ProductCaption,
                "70441" // the request type caption AddRules reads by key
            };

            // Sends the caption keys and the class name in one command; the result carries the
            // page content, the metadata and the caption values that AddRules reads.
            var loader = RequestBusinessRulesLoaderCommand.Execute(dependentCaptions, nameof(RequestEntity));

            // The loader is passed as well, because several rules take their captions from its
            // properties and not from the page content.
            AddRules(loader.PageContent, loader.MetaData, loader);
        }

        #endregion Rules Metadata

        #region Rules Definition

        /// <summary>
        /// Adds custom request business rules.
        /// </summary>
        /// <param name="pc">Request text box captions (used in validation messages).</param>
        /// <param name="cmd"></param>
        /// <param name="metaData">meta data</param>
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData, RequestBusinessRulesLoaderCommand cmd)
        {
            // With no metadata, the required, length and range rules that the metadata would add
            // are skipped, and the custom rules below still apply.
            if (metaData != null)
            {
                // Add meta data rules that control many common properties like required attribute, max length attributes, range attributes, etc...
                metaData.AddMetaDataRules(BusinessRules, FieldManager);
            }

            // When the page content is missing, none of the rules in this block are added,
            // including those whose captions come from cmd or that take no caption at all.
            if (pc != null)
            {
                // Reads the request type caption through GetItemByKey with the same key added to
                // dependentCaptions in AddBusinessRules; the other captions are read through
                // GetPageContentValue.
                BusinessRules.AddRule(new StringMaxLengthRule(RequestTypeProperty, pc.GetItemByKey("70441").Value, 3, -411));
                BusinessRules.AddRule(new StringMaxLengthRule(RequestStatusProperty, pc.GetPageContentValue("62017"), 3));
                BusinessRules.AddRule(new StringMaxLengthRule(RequestNumProperty, pc.GetPageContentValue("63720"), 255));
                BusinessRules.AddRule(new StringMaxLengthRule(DescriptionProperty, pc.GetPageContentValue("95018"), 255));
                BusinessRules.AddRule(new StringMaxLengthRule(CreatedTimezoneProperty, pc.GetPageContentValue("60224"), 6));
                // The same billing-type and quantity rule is registered on Quantity here and on
                // RequestType next, so a broken combination is reported on both properties and
                // clears from either side once PropertyHasChanged re-checks the other.
                BusinessRules.AddRule(new ValidateBillingTypeQuantityRule(
                    QuantityProperty,
                    pc.GetPageContentValue("63724"),
                    "62393",
                    string.Empty,
                    -9));

                BusinessRules.AddRule(new ValidateBillingTypeQuantityRule(
                    RequestTypeProperty,
                    pc.GetPageContentValue("63724"),
                    "62393",
                    string.Empty,
                    -9));

                // Takes its first caption from the loader command and its second from the page
                // content.
                BusinessRules.AddRule(new ValidateRequestCategoryRule(
                    RequestCategoryProperty,
                    cmd.OpportunityTypeCaption,
                    pc.GetPageContentValue("64447"),
                    "70284"));

                // Checked whenever ResourceId is set, including the clearing done in
                // PropertyHasChanged for closed or cancelled requests.
                BusinessRules.AddRule(new ValidateAssignmentRule(
                    ResourceIdProperty,
                    "63707",
                    -14));

                // Validates serviceCost is not negative
                BusinessRules.AddRule(new ValidateDecimalValueRule(
                    ServicesCostProperty,
                    "97111",
                    Decimal.Zero,
                    999999999999.9999m,
                    -392));

                // Validates expenseCost is not negative
                BusinessRules.AddRule(new ValidateDecimalValueRule(
                    ExpenseCostProperty,
                    "97112",
                    Decimal.Zero,
                    999999999999.9999m,
                    -393));

                // Validates productCost is not negative
                BusinessRules.AddRule(new ValidateDecimalValueRule(
                    ProductCostProperty,
                    "97113",
                    Decimal.Zero,
                    999999999999.9999m,
                    -394));

                // Validates estimatedHours is not negative
                BusinessRules.AddRule(new ValidateDecimalValueRule(
                    EstimatedHoursProperty,
                    "97051",
                    Decimal.Zero,
                    999999999999.9999m,
                    -391));

                // Validates Demand Types
                BusinessRules.AddRule(new ValidateDemandRule(
                    RequestTypeProperty,
                    "91566",
                    -416));

                // Readonly Properties
                BusinessRules.AddRule(new ValidateReadonlyPropertiesRule(
                    CustomerIdProperty,
                    "60225",
                    cmd.CustomerCaption,
                    -9));

                // Each read-only rule gets its own message key and a caption from the loader
                // command; Initiator, next, gets an empty caption.
                BusinessRules.AddRule(new ValidateReadonlyPropertiesRule(
                    EngagementIdProperty,
                    "60226",
                    cmd.EngagementCaption,
                    -9));

                BusinessRules.AddRule(new ValidateReadonlyPropertiesRule(
                    InitiatorProperty,
                    "60227",
                    String.Empty,
                    -9));

                // Quantity carries this rule and the billing-type rule, both given the invoice
                // caption from the loader.
                BusinessRules.AddRule(new ValidateQuantityRule(
                    QuantityProperty,
                    cmd.InvoiceCaption,
                    -9));

                BusinessRules.AddRule(new ValidateRequestTypeRule(
                    RequestTypeProperty,
                    cmd.InvoiceCaption,
                    -9));
                // A second request-type rule with its own message key, run alongside
                // ValidateRequestTypeRule each time RequestType is checked.
                BusinessRules.AddRule(new ValidateRequestTypeAvailabilityRule(
                   RequestTypeProperty,
                   "68389",
                   -9));

                // This rule and the sub-category rule after it are given an empty caption.
                BusinessRules.AddRule(new ValidateSuspendRule(
                    SuspendProperty,
                    string.Empty,
                    -9));

                BusinessRules.AddRule(new ValidateSubCategoryRule(
                    RequestSubCategoryProperty,
                    string.Empty,
                    -9));

                // Takes both the invoice and the product caption from the loader command.
                BusinessRules.AddRule(new ValidateProductRule(
                   ProductProperty,
                   cmd.InvoiceCaption,
                   cmd.ProductCaption,
                   -9));

                BusinessRules.AddRule(new ValidateRequestPriorityRule(
                    RequestPriorityProperty,
                    cmd.InvoiceCaption,
                    -9));

                BusinessRules.AddRule(new ValidateHelpDeskRule(
                   HelpDeskIdProperty,
                   string.Empty,
                   -9));

                // The last rule of the block; like the others it is added only when the page
                // content is present.
                BusinessRules.AddRule(new ValidateStatusRule(
                   RequestStatusProperty,
                   cmd.InvoiceCaption,
                   -9));
            }
        }

        /// <summary>
        /// Re-checks dependent rules and clears the assignee and queue when the request is closed or cancelled.
        /// </summary>
        protected override void PropertyHasChanged(IPropertyInfo property)
        {
            // The base call runs first, then the switch adds the cross-property work keyed on the
            // property name.
            base.PropertyHasChanged(property);
            // Update dependent properties.
            switch (property.Name)
            {
                case nameof(RequestType):
                    {
                        // A new request type can make the current quantity valid or invalid under
                        // the shared billing-type rule, so Quantity's rules run again.
                        BusinessRules.CheckRules(QuantityProperty);
                        break;
                    }
                case nameof(Quantity):
                    {
                        // The reverse of the case above: a new quantity re-runs every rule on
                        // RequestType, which includes the demand and availability rules.
                        BusinessRules.CheckRules(RequestTypeProperty);
                        break;
                    }
                case nameof(RequestStatus):
                    {
                        // Clears assignee and queue.
                        if (string.Compare(this.RequestStatus.Id, "CLO", StringComparison.OrdinalIgnoreCase) == 0 || string.Compare(this.RequestStatus.Id, "CAN", StringComparison.OrdinalIgnoreCase) == 0)
                        {
                            // Set through the property setters and not LoadProperty, so rules on
                            // these properties run and the change is tracked; re-entering
                            // PropertyHasChanged with these names matches no case, so it does not
                            // loop.
                            this.ResourceId = new IdentityField<Guid?>(null, true);
                            this.QueueId = new IdentityField<Guid?>(null, true);
                            break;
                        }

                        break;
                    }
            }
        }

        #endregion Rules Definition
        #endregion Business Rules

        #region Factory Methods
        // Uses factory methods and limits creation to the factory methods

        /// <summary>
        /// Gets a <see cref="RequestEntity"/> object.
        /// </summary>
        /// <param name="requestId">The ID of the request.</param>
        /// <returns>A <see cref="RequestEntity"/> object.</returns>
        /// <exception cref="DataPortalException">DataPortalException.</exception> 
        /// <exception cref="Csla.DataPortalException">if the request is not found or the user does not have the required access rights.</exception> 
        /// <exception cref="CPApplicationException">CPApplicationException</exception> 
        public static RequestEntity GetRequest(Guid requestId, bool bypassAccessCheck = false)
        {
            // Fetches by id with an empty request number; bypassAccessCheck is passed through as
            // the last criteria value and defaults to false.
            return DataPortal.Fetch<RequestEntity>(new CriteriaGetRequest(requestId, String.Empty, false, false, bypassAccessCheck));
        }

        /// <summary>
        /// Gets a <see cref="RequestEntity"/> object.
        /// </summary>
        /// <param name="requestNum">The Number of the request.</param>
        /// <returns>A <see cref="RequestEntity"/> object.</returns>
        /// <exception cref="DataPortalException">DataPortalException.</exception> 
        /// <exception cref="Csla.DataPortalException">if the request is not found or the user does not have the required access rights.</exception> 
        /// <exception cref="CPApplicationException">CPApplicationException</exception> 
        public static RequestEntity GetRequestByRequestNum(string requestNum)
        {
            // Fetches by number, passing null for the id and false for the remaining flags.
            return DataPortal.Fetch<RequestEntity>(new CriteriaGetRequest(null, requestNum, false, false, false));
        }

        private static RequestEntity GetRequestForCopyRequest(Guid requestId)
        {
            // Same fetch by id as GetRequest, but with the third and fourth criteria values set to
            // true and the access bypass off.
            return DataPortal.Fetch<RequestEntity>(new CriteriaGetRequest(requestId, String.Empty, true, true, false));
        }

        /// <summary>
        /// Creates a new request.
        /// </summary>
        public static RequestEntity NewRequest()
        {
            // Create a new guid here and pass it to the server.
            return DataPortal.Create<RequestEntity>(new CriteriaNewRequest(Guid.NewGuid()));
        }

        /// <summary>
        /// Lets the caller choose the id, for example to reference the new request before it is
        /// saved.
        /// </summary>
        public static RequestEntity NewRequest(Guid newRequestId)
        {
            return DataPortal.Create<RequestEntity>(new CriteriaNewRequest(newRequestId));
        }

        /// <summary>
        /// Copies request by requestId
        /// </summary>
        /// <param name="newRequestId">New request id</param>
        /// <param name="parentRequestId">Prototype request id</param>
        /// <param name="clientPortal">Indicates if call from client portal</param>
        /// <returns>Copied request</returns>
        public static RequestEntity CopyRequest(Guid newRequestId, Guid parentRequestId, bool clientPortal)
        {
            // Runs a Create and not a Fetch, so the result is a new object with newRequestId as
            // its id, built from the request given as parentRequestId.
            return DataPortal.Create<RequestEntity>(new CriteriaCopyRequest(newRequestId, parentRequestId, clientPortal));
        }

        /// <summary>
        /// Creates a new request with default values from a contact.
        /// </summary>
        /// <param name="newRequestId">Request ID.</param>
        /// <param name="contactId">Contact ID.</param>
        /// <returns>An instance of the <see cref="RequestEntity"/> class.</returns>
        /// <exception cref="DataPortalException">DataPortalException.</exception> 
        /// <exception cref="Csla.DataPortalException">if the user does not have the needed access rights or if a record matching the primary key was not found.</exception> 
        /// <exception cref="CPApplicationException">CPApplicationException</exception> 
        public static RequestEntity CreateFromContact(Guid newRequestId, Guid contactId)
        {
            // Each of the Create factories below differs only in its criteria type, which decides
            // the data-access overload CSLA calls.
            return DataPortal.Create<RequestEntity>(new CriteriaCreateFromContact(newRequestId, contactId));
        }

        /// <summary>
        /// Creates a new request with default values from a project.
        /// </summary>
        /// <param name="newRequestId">Request ID.</param>
        /// <param name="projectId">Project ID.</param>
        /// <param name="initiatorId">Initiator ID.</param>
        /// <returns>An instance of the <see cref="RequestEntity"/> class.</returns>
        /// <exception cref="DataPortalException">Unable to get the portal data from the request's project.</exception>
        public static RequestEntity CreateFromProject(Guid newRequestId, Guid projectId, Guid initiatorId)
        {
            // The initiator is passed alongside the project id in the criteria.
            return DataPortal.Create<RequestEntity>(new CriteriaCreateFromProject(newRequestId, projectId, initiatorId));
        }

        /// <summary>
        /// Creates a new request with default values from outlook tag.
        /// </summary>
        /// <param name="newRequestId">Request ID.</param>
        /// <param name="dataId">Contact or Customer ID.</param>
        /// <returns></returns>
        public static RequestEntity CreateFromOutlook(Guid newRequestId, Guid dataId)
        {
            // dataId can be either a contact or a customer id, carried unchanged in the criteria.
            return DataPortal.Create<RequestEntity>(new CriteriaCreateFromOutlook(newRequestId, dataId));
        }

        /// <summary>
        /// Builds a new request from a customer id under the caller's chosen request id.
        /// </summary>
        public static RequestEntity CreateFromCustomer(Guid newRequestId, Guid customerId)
        {
            return DataPortal.Create<RequestEntity>(new CriteriaCreateFromCustomer(newRequestId, customerId));
        }

        /// <summary>
        /// Contact, customer and project ids are taken as strings and passed unchanged in the
        /// criteria, together with the client portal flag.
        /// </summary>
        public static RequestEntity CreateFromTemplate(Guid newRequestId, Guid templateId, string contactId, string customerId, string projectId, bool clientPortal)
        {
            return DataPortal.Create<RequestEntity>(new CriteriaCreateFromTemplate(newRequestId, templateId, contactId, customerId, projectId, clientPortal));
        }

        /// <summary>
        /// Builds a new request from an engagement and a project under the caller's chosen request
        /// id.
        /// </summary>
        public static RequestEntity CreateFromBudget(Guid newRequestId, Guid engagementId, Guid projectId)
        {
            return DataPortal.Create<RequestEntity>(new CriteriaCreateFromBudget(newRequestId, engagementId, projectId));
        }

        /// <summary>
        /// Deletes a request.
        /// </summary>
        /// <param name="requestId">Request ID.</param>
        public static void DeleteRequest(Guid requestId)
        {
            // Deletes by id alone through SingleCriteria, with no instance loaded first.
            DataPortal.Delete<RequestEntity>(new SingleCriteria<RequestEntity, Guid>(requestId));
        }

        /// <summary>
        /// Removes request attachments
        /// </summary>
        /// <param name="attachmentList">Array of Attachments Ids</param>
        public static void RemoveAttachments(Guid[] attachmentList)
        {
            // Works on attachment ids directly through a command and does not change the
            // Attachments list of any loaded request.
            RemoveRequestAttachmentsCommand.Execute(attachmentList);
        }

        private static RequestEntity GetForNewClientPortalRequest(CriteriaNewClientPortalRequest criteria)
        {
            // Fetches with a criteria object built by the caller and passed through unchanged.
            return DataPortal.Fetch<RequestEntity>(criteria);
        }
        #endregion Factory Methods

        #region Initialization
        
        protected void InitializeReferenceTypeProperties()
        {
            // Identity fields are set up before the child lists are loaded.
            base.InitializeIdentityFields();

            //Initialize child Lists
            LoadProperty(RelatedRequestsProperty, RelatedRequestsEntityList.NewRelatedRequestsList());
            // Each list comes from its own New factory; TeamFolders is not loaded here because its
            // getter fetches it on demand.
            LoadProperty(HistoryProperty, RequestHistoryEntityList.NewRequestHistoryList());
            LoadProperty(AttachmentsProperty, RequestAttachmentEntityList.NewRequestAttachmentEntityList());
            LoadProperty(DemandsProperty, RequestDemandEntityList.NewRequestDemandEntityList());
        }

        /// <summary>
        /// Initializes the request to its default values.
        /// </summary>
        [RunLocal]
        protected void DataPortal_Create(CriteriaNewRequest criteria)
        {
            // initialize id tracking fields.
            InitializeReferenceTypeProperties();
            // Defaults are applied before the id is loaded, so the id from the criteria is the
            // value the new object keeps whatever PrePopulate loads.
            PrePopulate(Guid.Empty, Guid.Empty, "New");
            LoadProperty(RequestIdProperty, criteria.NewRequestId);
            // Loaded with LoadProperty because AllowHDOverride has no setter.
            LoadProperty(AllowHDOverrideProperty, true);
            
            // Property tracking starts only after all defaults are in place, so the initial values
            // are not recorded as user changes.
            SetupPropertyTracking();

            // Runs every rule last, against fully initialized values, so a new request starts with
            // its broken-rule list already filled.
            BusinessRules.CheckRules();
        }
        #endregion Initialization
    }
}
