/*
 * Holds the validation rules and creation criteria for a request entity. Each rule casts the rule
 * context target to RequestEntity and reads its current properties. Most rules also compare
 * against the OriginalValues snapshot, keyed by property name. On a violation, a rule looks up a
 * localized message in PageContentNameValueList by a content id and adds an error on its primary
 * property. Several rules block a change only while HasNotCommittedInvoice is true. The
 * serializable criteria classes hold the Guid and flag values that each request creation path
 * receives, backed by registered properties.
 */
namespace Albezo.BusinessServices.Request
{
    using System;
    using System.ComponentModel;
    using System.Linq;
    using System.Xml.Linq;
    using System.Collections.Generic;

    using Csla;
    using Csla.Core;
    using Csla.Rules;
    using FluentValidation;

    using Albezo.CommonServices;
    using Albezo.CommonServices.BO;
    using Albezo.CommonServices.BO.Rules;
    using Albezo.CommonServices.BO.DataTypes;
    using Albezo.CommonServices.BO.Globalization;
    using Albezo.CommonServices.Locking;

    using Albezo.BusinessServices.Project;
    using Albezo.CommonServices.Shared.NameValueLists;
    using Albezo.CommonServices.Shared.CommandObjects;
    using CheckCommand = Albezo.CommonServices.Shared.CommandObjects.CheckCommand;

    public partial class RequestEntity : CPBusinessBase<RequestEntity>, IRecordLock, Albezo.CommonServices.BO.IChangeTracking, IPropertyTracking, IMetadata
    {
        #region ValidationRules

        /// <summary>
        /// Checks Quantity with three independent tests, so one run can add up to three errors on
        /// the same property.
        /// </summary>
        private class ValidateQuantityRule : CPBusinessRule
        {
            /// <summary>
            /// No page content id is given here because each check picks its own content id. The
            /// caption is kept so the invoice-lock message can include it.
            /// </summary>
            public ValidateQuantityRule(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            {
                // Lists the primary property as the rule's only input. The checks themselves read
                // every value straight from the target object.
                InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                RequestEntity obj = (RequestEntity)context.Target;

                // Range check, inclusive at both ends. For example, 0 and 40000 fail while 1 and
                // 32767 pass. The upper bound is passed as the message argument so the text can
                // show the limit.
                if (!obj.Quantity.Equals(null) && (obj.Quantity < 1 || obj.Quantity > 32767))
                {
                    PageContentNameValueList pageContentNameValueList = PageContentNameValueList.GetStrings("62393");

                    String errorMessage = pageContentNameValueList.GetPageContentValue("62393", "32767");
                    context.AddErrorResult(PrimaryProperty, errorMessage);
                }

                // The original Quantity is stored as a string, so the current value is converted
                // with ToString before comparing. For example, original "5" and current 5 count as
                // unchanged and add no error. A change is rejected only when the current status Id
                // is "CLO".
                if (!obj.OriginalValues["Quantity"].Value.Equals(obj.Quantity.ToString())
                    && obj.RequestStatus.Id.Equals("CLO"))
                {
                    PageContentNameValueList pageContentNameValueList = PageContentNameValueList.GetStrings("60228");

                    String errorMessage = pageContentNameValueList.GetPageContentValue("60228");
                    context.AddErrorResult(PrimaryProperty, errorMessage);
                }

                // Rejects any quantity change while HasNotCommittedInvoice is true, whatever the
                // status. The rule's field caption fills the message placeholder.
                if (obj.HasNotCommittedInvoice.Equals(true)
                    && !obj.OriginalValues["Quantity"].Value.Equals(obj.Quantity.ToString()))
                {
                    PageContentNameValueList pageContentNameValueList = PageContentNameValueList.GetStrings("60229");

                    String errorMessage = pageContentNameValueList.GetPageContentValue("60229", this.FieldCaption);
                    context.AddErrorResult(PrimaryProperty, errorMessage);
                }
            }
        }

        /// <summary>
        /// Validates RequestType against Suspend, RequestSubCategory and the invoice lock. Every
        /// error is attached to the request type property.
        /// </summary>
        private class ValidateRequestTypeRule : CPBusinessRule
        {
            public ValidateRequestTypeRule(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            {
                InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                RequestEntity obj = (RequestEntity)context.Target;

                // For type "PR", a nonzero Suspend and a non-empty sub-category each add their own
                // error. ValidateSuspendRule and ValidateSubCategoryRule run the same tests with
                // the error placed on their own properties.
                if (obj.RequestType.Id.Equals("PR"))
                {
                    if (obj.Suspend != 0)
                    {
                        PageContentNameValueList pageContentNameValueList = PageContentNameValueList.GetStrings("60230");

                        String errorMessage = pageContentNameValueList.GetPageContentValue("60230");
                        context.AddErrorResult(PrimaryProperty, errorMessage);
                    }

                    if (!obj.RequestSubCategory.Equals(null) && !obj.RequestSubCategory.IsEmpty)
                    {
                        PageContentNameValueList pageContentNameValueList = PageContentNameValueList.GetStrings("60231");

                        String errorMessage = pageContentNameValueList.GetPageContentValue("60231");
                        context.AddErrorResult(PrimaryProperty, errorMessage);
                    }
                }

                // The original RequestType is stored as an IdentityField<string>. The cast throws
                // InvalidCastException if the snapshot holds any other type. Only the Id values
                // are compared, so a changed display value with the same Id counts as unchanged.
                if (obj.HasNotCommittedInvoice.Equals(true)
                    && (!((IdentityField<string>)obj.OriginalValues["RequestType"].Value).Id.Equals(obj.RequestType.Id)))
                {
                    PageContentNameValueList pageContentNameValueList = PageContentNameValueList.GetStrings("60232");

                    String errorMessage = pageContentNameValueList.GetPageContentValue("60232", this.FieldCaption);
                    context.AddErrorResult(PrimaryProperty, errorMessage);
                }
            }
        }

        /// <summary>
        /// Unlike most rules here, the caller supplies the page content id. That id is used both to
        /// load and to look up the message.
        /// </summary>
        private class ValidateRequestTypeAvailabilityRule : CPBusinessRule
        {
            public ValidateRequestTypeAvailabilityRule(IPropertyInfo primaryProperty, String pageContentId, int apiErrorCode)
                : base(primaryProperty, pageContentId, string.Empty, apiErrorCode)
            {
                InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                RequestEntity obj = (RequestEntity)context.Target;

                // Runs only for new requests that are not templates. Existing requests and
                // templates keep whatever type they already have.
                if (obj.IsNew && !obj.IsRequestTemplate)
                {
                    // Validate RequestType Available or not 
                    RequestTypesNameValueList requestTypes = null;
                    // Client portal requests get the portal type list for the engagement.
                    // Otherwise the list is built for the logged-in user and engagement. In that
                    // path, GlobalContext "LoggedInUser" must hold a Guid string, or new Guid
                    // throws.
                    if (obj.IsClientPortal)
                        requestTypes = RequestTypesNameValueList.GetClientPortalRequestType(obj.EngagementId.Id);
                    else
                        requestTypes = RequestTypesNameValueList.GetRequestTypes(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), obj.EngagementId.Id);

                    // The type is available only if its Id is a key in the fetched list. A missing
                    // key adds the caller-supplied message.
                    if (!requestTypes.ContainsKey(obj.RequestType.Id))
                    {
                        PageContentNameValueList pageContentNameValueList = PageContentNameValueList.GetStrings(PageContentId);

                        String errorMessage = pageContentNameValueList.GetPageContentValue(PageContentId);
                        context.AddErrorResult(PrimaryProperty, errorMessage);
                    }
                }
            }
        }

        /// <summary>
        /// Same Suspend test as in ValidateRequestTypeRule, but the error is reported on the
        /// Suspend property itself.
        /// </summary>
        private class ValidateSuspendRule : CPBusinessRule
        {
            public ValidateSuspendRule(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            {
                InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                RequestEntity obj = (RequestEntity)context.Target;

                // Both conditions must hold. For example, Suspend 1 with type "PR" fails, while
                // Suspend 1 with any other type passes.
                if (obj.Suspend != 0 && obj.RequestType.Id.Equals("PR"))
                {
                    PageContentNameValueList pageContentNameValueList = PageContentNameValueList.GetStrings("60230");

                    String errorMessage = pageContentNameValueList.GetPageContentValue("60230");
                    context.AddErrorResult(PrimaryProperty, errorMessage);
                }
            }
        }

        /// <summary>
        /// Same sub-category test as in ValidateRequestTypeRule, reported on the sub-category
        /// property.
        /// </summary>
        private class ValidateSubCategoryRule : CPBusinessRule
        {
            public ValidateSubCategoryRule(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            {
                InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                RequestEntity obj = (RequestEntity)context.Target;

                // Only a non-empty sub-category on a "PR" request fails. An empty one passes for
                // every type.
                if (obj.RequestType.Id.Equals("PR") && !obj.RequestSubCategory.Equals(null) && !obj.RequestSubCategory.IsEmpty)
                {
                    PageContentNameValueList pageContentNameValueList = PageContentNameValueList.GetStrings("60231");

                    String errorMessage = pageContentNameValueList.GetPageContentValue("60231");
                    context.AddErrorResult(PrimaryProperty, errorMessage);
                }
            }
        }

        /// <summary>
        /// Locks Product while HasNotCommittedInvoice is true. The message needs two captions, so
        /// the rule keeps them itself instead of using the base caption.
        /// </summary>
        private class ValidateProductRule : CPBusinessRule
        {
            public string InvoiceCaption { get; private set; }
            public string ProductCaption { get; private set; }

            /// <summary>
            /// The base receives an empty caption. InvoiceCaption and ProductCaption are the values
            /// that actually reach the message.
            /// </summary>
            public ValidateProductRule(IPropertyInfo primaryProperty, string invoiceCaption, string productCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, string.Empty, apiErrorCode)
            {
                InvoiceCaption = invoiceCaption;
                ProductCaption = productCaption;
                InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                RequestEntity obj = (RequestEntity)context.Target;

                // The original Product is an IdentityField<Guid>, and only the Ids are compared.
                // Changing the product to a different Id while the flag is true adds the error.
                if (obj.HasNotCommittedInvoice.Equals(true)
                    && !((IdentityField<Guid>)obj.OriginalValues["Product"].Value).Id.Equals(obj.Product.Id))
                {
                    PageContentNameValueList pageContentNameValueList = PageContentNameValueList.GetStrings("60233");

                    // Both captions are passed in order as the message arguments for content
                    // "60233".
                    String errorMessage = pageContentNameValueList.GetPageContentValue("60233", InvoiceCaption, ProductCaption);
                    context.AddErrorResult(PrimaryProperty, errorMessage);
                }
            }
        }

        /// <summary>
        /// Locks RequestPriority by Id comparison while HasNotCommittedInvoice is true. It follows
        /// the same pattern as the product rule, but uses the base field caption.
        /// </summary>
        private class ValidateRequestPriorityRule : CPBusinessRule
        {
            public ValidateRequestPriorityRule(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            {
                InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                RequestEntity obj = (RequestEntity)context.Target;

                if (obj.HasNotCommittedInvoice.Equals(true)
                    && !((IdentityField<Guid>)obj.OriginalValues["RequestPriority"].Value).Id.Equals(obj.RequestPriority.Id))
                {
                    PageContentNameValueList pageContentNameValueList = PageContentNameValueList.GetStrings("60234");

                    String errorMessage = pageContentNameValueList.GetPageContentValue("60234", this.FieldCaption);
                    context.AddErrorResult(PrimaryProperty, errorMessage);
                }
            }
        }

        /// <summary>
        /// Stops a help desk change unless override is allowed or the engagement also changed.
        /// Client portal requests are never checked.
        /// </summary>
        private class ValidateHelpDeskRule : CPBusinessRule
        {
            public ValidateHelpDeskRule(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            {
                InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                RequestEntity obj = (RequestEntity)context.Target;

                if (!obj.IsClientPortal)
                {
                    if (obj.AllowHDOverride.Equals(false))
                    {
                        // Only an unchanged engagement leads to the help desk comparison. For
                        // example, keeping the engagement while moving help desk A to B fails.
                        // Changing both the engagement and the help desk passes.
                        if (((IdentityField<Guid>)obj.OriginalValues["EngagementId"].Value).Id.Equals(obj.EngagementId.Id))
                        {
                            if (!((IdentityField<Guid>)obj.OriginalValues["HelpDeskId"].Value).Id.Equals(obj.HelpDeskId.Id))
                            {
                                PageContentNameValueList pageContentNameValueList = PageContentNameValueList.GetStrings("60235");

                                String errorMessage = pageContentNameValueList.GetPageContentValue("60235");
                                context.AddErrorResult(PrimaryProperty, errorMessage);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Checks a status change away from an original status "CLO" while HasNotCommittedInvoice
        /// is true.
        /// </summary>
        private class ValidateStatusRule : CPBusinessRule
        {
            public ValidateStatusRule(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            {
                InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                RequestEntity obj = (RequestEntity)context.Target;

                // Compares the original status Id with the current one. An unchanged status never
                // reaches the inner checks.
                if (obj.HasNotCommittedInvoice.Equals(true) && !((IdentityField<string>)obj.OriginalValues["RequestStatus"].Value).Id.Equals(obj.RequestStatus.Id))
                {
                    // Here the original status is tested, not the current one. The quantity rule
                    // tests the current status instead.
                    if (((IdentityField<string>)obj.OriginalValues["RequestStatus"].Value).Id.Equals("CLO"))
                    {
                        // For example, original "CLO" moving to another status with BillingType Id
                        // 3 adds the error. Any other billing type Id adds nothing.
                        if (obj.BillingType.Id.Equals(3))
                        {
                            PageContentNameValueList pageContentNameValueList = PageContentNameValueList.GetStrings("60236");

                            String errorMessage = pageContentNameValueList.GetPageContentValue("60236", this.FieldCaption);
                            context.AddErrorResult(PrimaryProperty, errorMessage);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Requires at least one demand when CheckCommand reports demands as mandatory for the
        /// request type. The total counts both loaded demands and pending changes described in
        /// DemandsXML.
        /// </summary>
        private class ValidateDemandRule : CPBusinessRule
        {
            public ValidateDemandRule(IPropertyInfo primaryProperty, String pageContentId, int apiErrorCode)
                : base(primaryProperty, pageContentId, string.Empty, apiErrorCode)
            {
                InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                RequestEntity obj = (RequestEntity)context.Target;

                // Templates and client portal requests skip the demand requirement entirely.
                if (!obj.IsRequestTemplate && !obj.IsClientPortal)
                {
                    // A null Demands collection counts as zero, not as an error.
                    int NoofDemands = obj.Demands == null ? 0 : obj.Demands.Count;
                    int NoofDemandsFromXML = 0;

                    string demandsXML = obj.DemandsXML;
                    // Only a non-empty XML string is parsed. Malformed XML makes XElement.Parse
                    // throw instead of adding a rule error.
                    if (demandsXML != string.Empty)
                    {
                        // Only the direct child elements named "r" under the root are counted.
                        var xe = from el in XElement.Parse(demandsXML).Elements("r") select el;
                        if (obj.IsNew)
                        {
                            // On a new request, only entries with status "N" count, each adding
                            // one. Other status values, or a missing attribute, add nothing.
                            NoofDemandsFromXML = xe.Aggregate(0, (total, next) => ((string)next.Attribute("status")) == "N" ? total + 1 : total);
                        }
                        else
                        {
                            // On an existing request, "N" adds one and "D" subtracts one, since
                            // deletions reduce the loaded demands. For example, two loaded demands
                            // plus XML with one "N" and two "D" gives 2 + (1 - 2) = 1, which
                            // passes.
                            NoofDemandsFromXML = xe.Aggregate(0, (total, next) => ((string)next.Attribute("status")) == "N" ? total + 1 : ((string)next.Attribute("status")) == "D" ? total - 1 : total);
                        }
                    }

                    // Only an exact total of zero triggers the mandatory check. A negative total
                    // from extra "D" entries does not.
                    if (NoofDemands + NoofDemandsFromXML == 0)
                    {
                        // The mandatory lookup runs only in the zero case, so non-zero totals cost
                        // no extra call.
                        bool bRDMand = CheckCommand.IsResourceDemandMandatory(obj.RequestType.Id).Found;
                        if (bRDMand)
                        {
                            PageContentNameValueList pageContentNameValueList = PageContentNameValueList.GetStrings(PageContentId);

                            String errorMessage = pageContentNameValueList.GetPageContentValue(PageContentId);
                            context.AddErrorResult(PrimaryProperty, errorMessage);
                        }
                    }
                }
            }
        }

        #endregion ValidationRules

        #region CriteriaClasses

        /// <summary>
        /// Holds the identifier for creating a plain new request.
        /// </summary>
        [Serializable]
        protected internal class CriteriaNewRequest : CPCriteriaBase<CriteriaNewRequest>
        {
            /// <summary>
            /// Backed by a registered property through ReadProperty and LoadProperty, so the value
            /// is stored in the framework's field manager and travels when the criteria is
            /// serialized.
            /// </summary>
            internal Guid NewRequestId
            {
                get { return ReadProperty<Guid>(NewRequestIdProperty); }
                set { LoadProperty(NewRequestIdProperty, value); }
            }

            /// <summary>
            /// The parameterless constructor lets the framework create an empty instance and load
            /// values afterwards. The constructor below is the one code uses.
            /// </summary>
            internal CriteriaNewRequest() { }

            internal CriteriaNewRequest(Guid newRequestId)
            {
                NewRequestId = newRequestId;
            }

            /// <summary>
            /// The registration links NewRequestId to its backing field. The getter and setter both
            /// use this PropertyInfo.
            /// </summary>
            public static readonly PropertyInfo<Guid> NewRequestIdProperty = RegisterProperty<Guid>(c => c.NewRequestId);
        }

        /// <summary>
        /// Same single-identifier layout as CriteriaNewRequest, as a separate type for the client
        /// portal creation path.
        /// </summary>
        [Serializable]
        protected internal class CriteriaNewClientPortalRequest : CPCriteriaBase<CriteriaNewClientPortalRequest>
        {
            internal Guid NewRequestId
            {
                get { return ReadProperty<Guid>(NewRequestIdProperty); }
                set { LoadProperty(NewRequestIdProperty, value); }
            }

            internal CriteriaNewClientPortalRequest() { }

            internal CriteriaNewClientPortalRequest(Guid newRequestId)
            {
                NewRequestId = newRequestId;
            }

            public static readonly PropertyInfo<Guid> NewRequestIdProperty = RegisterProperty<Guid>(c => c.NewRequestId);
        }

        /// <summary>
        /// Holds the new request Id and the Id of the request being copied. FromClientPortal
        /// records which side asked for the copy.
        /// </summary>
        [Serializable]
        protected internal class CriteriaCopyRequest : CPCriteriaBase<CriteriaCopyRequest>
        {
            internal Guid NewRequestId
            {
                get { return ReadProperty<Guid>(NewRequestIdProperty); }
                set { LoadProperty(NewRequestIdProperty, value); }
            }

            internal Guid ParentRequestId
            {
                get { return ReadProperty<Guid>(ParentRequestIdProperty); }
                set { LoadProperty(ParentRequestIdProperty, value); }
            }

            internal bool FromClientPortal
            {
                get { return ReadProperty<bool>(FromClientPortalProperty); }
                set { LoadProperty(FromClientPortalProperty, value); }
            }

            internal CriteriaCopyRequest() { }

            /// <summary>
            /// Assigns all three values through the property setters, which load them into the
            /// registered fields.
            /// </summary>
            internal CriteriaCopyRequest(Guid newRequestId, Guid parentRequestId, bool clientPortal)
            {
                NewRequestId = newRequestId;
                ParentRequestId = parentRequestId;
                FromClientPortal = clientPortal;
            }

            /// <summary>
            /// Each PropertyInfo must match its property's type. The bool flag uses
            /// PropertyInfo&lt;bool&gt; like the Guid fields use PropertyInfo&lt;Guid&gt;.
            /// </summary>
            public static readonly PropertyInfo<Guid> NewRequestIdProperty = RegisterProperty<Guid>(c => c.NewRequestId);
            public static readonly PropertyInfo<Guid> ParentRequestIdProperty = RegisterProperty<Guid>(c => c.ParentRequestId);
            public static readonly PropertyInfo<bool> FromClientPortalProperty = RegisterProperty<bool>(c => c.FromClientPortal);
        }

        /// <summary>
        /// Pairs the new request Id with the contact the request is created from.
        /// </summary>
        [Serializable]
        protected internal class CriteriaCreateFromContact : CPCriteriaBase<CriteriaCreateFromContact>
        {
            internal Guid NewRequestId
            {
                get { return ReadProperty<Guid>(NewRequestIdProperty); }
                set { LoadProperty(NewRequestIdProperty, value); }
            }

            internal Guid ContactId
            {
                get { return ReadProperty<Guid>(ContactIdProperty); }
                set { LoadProperty(ContactIdProperty, value); }
            }

            internal CriteriaCreateFromContact() { }

            internal CriteriaCreateFromContact(Guid newRequestId, Guid contactId)
            {
                NewRequestId = newRequestId;
                ContactId = contactId;
            }

            public static readonly PropertyInfo<Guid> NewRequestIdProperty = RegisterProperty<Guid>(c => c.NewRequestId);
            public static readonly PropertyInfo<Guid> ContactIdProperty = RegisterProperty<Guid>(c => c.ContactId);
        }

        /// <summary>
        /// Carries the new request Id, the project and the initiator. All three are Guids.
        /// </summary>
        [Serializable]
        protected internal class CriteriaCreateFromProject : CPCriteriaBase<CriteriaCreateFromProject>
        {
            internal Guid NewRequestId
            {
                get { return ReadProperty<Guid>(NewRequestIdProperty); }
                set { LoadProperty(NewRequestIdProperty, value); }
            }

            internal Guid ProjectId
            {
                get { return ReadProperty<Guid>(ProjectIdProperty); }
                set { LoadProperty(ProjectIdProperty, value); }
            }

            internal Guid InitiatorId
            {
                get { return ReadProperty<Guid>(InitiatorIdProperty); }
                set { LoadProperty(InitiatorIdProperty, value); }
            }

            internal CriteriaCreateFromProject() { }

            internal CriteriaCreateFromProject(Guid newRequestId, Guid projectId, Guid initiatorId)
            {
                NewRequestId = newRequestId;
                ProjectId = projectId;
                InitiatorId = initiatorId;
            }

            public static readonly PropertyInfo<Guid> NewRequestIdProperty = RegisterProperty<Guid>(c => c.NewRequestId);
            public static readonly PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(c => c.ProjectId);
            public static readonly PropertyInfo<Guid> InitiatorIdProperty = RegisterProperty<Guid>(c => c.InitiatorId);
        }

        /// <summary>
        /// Pairs the new request Id with a DataId source identifier.
        /// </summary>
        [Serializable]
        protected internal class CriteriaCreateFromOutlook : CPCriteriaBase<CriteriaCreateFromOutlook>
        {
            internal Guid NewRequestId
            {
                get { return ReadProperty<Guid>(NewRequestIdProperty); }
                set { LoadProperty(NewRequestIdProperty, value); }
            }

            internal Guid DataId
            {
                get { return ReadProperty<Guid>(DataIdProperty); }
                set { LoadProperty(DataIdProperty, value); }
            }

            internal CriteriaCreateFromOutlook() { }

            internal CriteriaCreateFromOutlook(Guid newRequestId, Guid dataId)
            {
                NewRequestId = newRequestId;
                DataId = dataId;
            }

            public static readonly PropertyInfo<Guid> NewRequestIdProperty = RegisterProperty<Guid>(c => c.NewRequestId);
            public static readonly PropertyInfo<Guid> DataIdProperty = RegisterProperty<Guid>(c => c.DataId);
        }

        /// <summary>
        /// Carries the template, optional contact, customer and project, and the portal flag for
        /// template-based creation.
        /// </summary>
        [Serializable]
        protected internal class CriteriaCreateFromTemplate : CPCriteriaBase<CriteriaCreateFromTemplate>
        {
            internal Guid NewRequestId
            {
                get { return ReadProperty<Guid>(NewRequestIdProperty); }
                set { LoadProperty(NewRequestIdProperty, value); }
            }

            internal Guid TemplateId
            {
                get { return ReadProperty<Guid>(TemplateIdProperty); }
                set { LoadProperty(TemplateIdProperty, value); }
            }

            internal Guid ContactId
            {
                get { return ReadProperty<Guid>(ContactIdProperty); }
                set { LoadProperty(ContactIdProperty, value); }
            }

            internal Guid CustomerId
            {
                get { return ReadProperty<Guid>(CustomerIdProperty); }
                set { LoadProperty(CustomerIdProperty, value); }
            }

            internal Guid ProjectId
            {
                get { return ReadProperty<Guid>(ProjectIdProperty); }
                set { LoadProperty(ProjectIdProperty, value); }
            }

            internal bool FromClientPortal
            {
                get { return ReadProperty<bool>(FromClientPortalProperty); }
                set { LoadProperty(FromClientPortalProperty, value); }
            }

            internal CriteriaCreateFromTemplate() { }

            /// <summary>
            /// The contact, customer and project arrive as strings so callers can pass "" for none.
            /// </summary>
            internal CriteriaCreateFromTemplate(Guid newRequestId, Guid templateId, String contactId, String customerId, String projectId, bool clientPortal)
            {
                NewRequestId = newRequestId;
                TemplateId = templateId;
                // The empty string becomes Guid.Empty. Any other value is parsed, so "abc" throws
                // FormatException and null throws ArgumentNullException instead of becoming empty.
                ContactId = contactId == "" ? Guid.Empty : new Guid(contactId);
                CustomerId = customerId == "" ? Guid.Empty : new Guid(customerId);
                ProjectId = projectId == "" ? Guid.Empty : new Guid(projectId);
                FromClientPortal = clientPortal;
            }

            /// <summary>
            /// All six registrations back the properties above. The constructor fills each one,
            /// either from the arguments or from Guid.Empty.
            /// </summary>
            public static readonly PropertyInfo<Guid> NewRequestIdProperty = RegisterProperty<Guid>(c => c.NewRequestId);
            public static readonly PropertyInfo<Guid> TemplateIdProperty = RegisterProperty<Guid>(c => c.TemplateId);
            public static readonly PropertyInfo<Guid> ContactIdProperty = RegisterProperty<Guid>(c => c.ContactId);
            public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);
            public static readonly PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(c => c.ProjectId);
            public static readonly PropertyInfo<bool> FromClientPortalProperty = RegisterProperty<bool>(c => c.FromClientPortal);
        }

        #endregion CriteriaClasses
    }
}
