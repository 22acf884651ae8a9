/*
 * Defines the validation rules and data-access criteria nested inside EngagementEntity, plus a
 * small result type. Each rule casts the rule context's target to the engagement and checks one
 * consistency condition: a reject or warn flag against its limit, request types on the request
 * billing rules, or split billing. Error text comes from PageContentNameValueList lookups by
 * string key, and two rules also ask CheckCommand for stored state. The criteria classes carry
 * Guid ids, and one a bypass flag, as registered CSLA properties so data access calls receive them
 * in one serializable object.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;

using Csla;
using Csla.Core;
using Csla.Rules;
using Csla.Rules.CommonRules;

using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using System.Data.SqlTypes;
using Albezo.CommonServices.DataAccess;
using Albezo.CommonServices.Shared;
using Albezo.BusinessServices.Resource;

namespace Albezo.BusinessServices.Engagement
{
    public partial class EngagementEntity : CPBusinessBase<EngagementEntity>
    {
        #region Validation Rules

        #region Private Classes

        private partial class ValidateExpenseQuantityLimit : CPBusinessRule
        {
            /// <summary>
            /// Implements the rule logic...
            // - RejectExpenseQuantity and WarnExpenseQuantity cannot be set to 'Yes/Y/True' if ExpenseQuantityLimit is null
            /// </summary>
            /// <param name="context"></param>
            protected override void Execute(IRuleContext context)
            {
                // The rule only works when attached to an EngagementEntity; any other target makes
                // this cast throw InvalidCastException.
                EngagementEntity target = (EngagementEntity)context.Target;

                // The two flags and the limit must agree: if either flag is on, a limit is
                // required, and if both are off, the limit must be empty. For example, Reject true
                // with a null limit gives the "required" error; both flags false with a limit of 5
                // gives the second error.
                if (target.RejectExpenseQuantity || target.WarnExpenseQuantity)
                {
                    if (target.ExpenseQuantityLimit == null)
                    {
                        // Both strings are fetched in one call so that 71849 can fill the
                        // placeholder in 60055.
                        PageContentNameValueList strs = PageContentNameValueList.GetStrings(new String[] { "60055", "71849" });//71849-Expense Quantity Limit   60055-{0} is required.
                        string error = strs.GetPageContentValue("60055", new String[] { strs.GetPageContentValue("71849") });
                        // The error is attached to the rule's primary property, so it appears
                        // against whichever property the rule was registered on.
                        context.AddErrorResult(PrimaryProperty, error);
                    }
                }
                else
                {
                    // Neither flag is set, so a stored limit is reported as an error rather than
                    // cleared or ignored.
                    if (target.ExpenseQuantityLimit != null)
                    {
                        PageContentNameValueList strs = PageContentNameValueList.GetStrings(new String[] { "71853", "71849", "71811", "71822" });//71849-Expense Quantity Limit   71811-Reject Expenses Exceeding Quantity   71822-Warn Expenses Exceeding Quantity
                        // The 71853 message is formatted with three arguments in this order: limit
                        // caption, reject caption, warn caption.
                        string error = strs.GetPageContentValue("71853", new String[] { strs.GetPageContentValue("71849"), strs.GetPageContentValue("71811"), strs.GetPageContentValue("71822") });
                        context.AddErrorResult(PrimaryProperty, error);
                    }
                }
            }
        }

        /// <summary>
        /// Validate the TimeEffortLimit...
        //  - RejectTimeEffort and WarnTimeEffort cannot be set to 'Yes/Y/True' if TimeEffortLimit is null
        /// </summary>
        private class ValidateTimeEffortLimit : CPBusinessRule
        {
            /// <summary>
            /// Passes the captions and api error code straight to CPBusinessRule. Listing the
            /// primary property as an input adds its value to the rule's inputs, though Execute
            /// reads the flags and the limit directly from the target.
            /// </summary>
            public ValidateTimeEffortLimit(IPropertyInfo primaryProperty, string pageContent, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContent, fieldCaption, apiErrorCode)
            {
                InputProperties = new List<IPropertyInfo>() { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                EngagementEntity target = (EngagementEntity)context.Target;

                // This is the same flag and limit agreement as the expense rule, applied to
                // RejectTimeEffort, WarnTimeEffort and TimeEffortLimit.
                if (target.RejectTimeEffort || target.WarnTimeEffort)
                {
                    if (target.TimeEffortLimit == null)
                    {
                        // 71843 supplies the caption for the placeholder in 60055.
                        PageContentNameValueList strs = PageContentNameValueList.GetStrings(new String[] { "60055", "71843" });//71843-Time Effort Limit
                        string error = strs.GetPageContentValue("60055", new String[] { strs.GetPageContentValue("71843") });
                        context.AddErrorResult(PrimaryProperty, error);
                    }
                }
                else
                {
                    if (target.TimeEffortLimit != null)
                    {
                        // This builds the same three-argument 71853 message as the expense rule,
                        // filled with the 71843 caption followed by the other two fetched strings
                        // in the order listed.
                        PageContentNameValueList strs = PageContentNameValueList.GetStrings(new String[] { "71853", "71843", "71805", "71816" });
                        string error = strs.GetPageContentValue("71853", new String[] { strs.GetPageContentValue("71843"), strs.GetPageContentValue("71805"), strs.GetPageContentValue("71816") });
                        context.AddErrorResult(PrimaryProperty, error);
                    }
                }
            }
        }

        /// <summary>
        /// Applies the same flag and limit agreement check to RejectRequestTimeEffort,
        /// WarnRequestTimeEffort and RequestTimeEffortLimit, with its own captions.
        /// </summary>
        private class ValidateRequestTimeEffortLimit : CPBusinessRule
        {
            public ValidateRequestTimeEffortLimit(IPropertyInfo primaryProperty, string pageContent, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContent, fieldCaption, apiErrorCode)
            {
                InputProperties = new List<IPropertyInfo>() { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                EngagementEntity target = (EngagementEntity)context.Target;

                // If either request flag is on, a limit must be present; if both are off, any
                // limit present is an error.
                if (target.RejectRequestTimeEffort || target.WarnRequestTimeEffort)
                {
                    if (target.RequestTimeEffortLimit == null)
                    {
                        // 71845 fills the placeholder in 60055, giving the required-field message
                        // for this limit.
                        PageContentNameValueList strs = PageContentNameValueList.GetStrings(new String[] { "60055", "71845" });//71845-Request Time Effort Limit
                        string error = strs.GetPageContentValue("60055", new String[] { strs.GetPageContentValue("71845") });
                        context.AddErrorResult(PrimaryProperty, error);
                    }
                }
                else
                {
                    if (target.RequestTimeEffortLimit != null)
                    {
                        // The 71853 arguments follow the usual order: the 71845 limit caption,
                        // then the two other fetched captions.
                        PageContentNameValueList strs = PageContentNameValueList.GetStrings(new String[] { "71853", "71845", "71807", "71818" });
                        string error = strs.GetPageContentValue("71853", new String[] { strs.GetPageContentValue("71845"), strs.GetPageContentValue("71807"), strs.GetPageContentValue("71818") });
                        context.AddErrorResult(PrimaryProperty, error);
                    }
                }
            }
        }

        /// <summary>
        /// The Request Type for a Request Billing Rule cannot be null for external clients
        /// </summary>
        private class ValidateChangeRequestType : CPBusinessRule
        {
            public string Format { get; private set; }

            /// <summary>
            /// The base gets no primary property, so errors from this rule are object-level rather
            /// than tied to one field.
            /// </summary>
            public ValidateChangeRequestType()
                : base(null, string.Empty, string.Empty, -9)
            {

            }

            protected override void Execute(IRuleContext context)
            {
                string result;
                Boolean hasNull = false;
                var engagement = (EngagementEntity)context.Target;
                // hasNull is true when any row has a RequestType object whose Id is null; rows
                // whose RequestType itself is null do not count. When true, it suppresses the
                // change error below for every row.
                hasNull = engagement.RequestBillingRule.Where(t => t.RequestType != null && t.RequestType.Id == null).ToList().Count > 0;
                foreach (RequestBillingRuleEntity element in engagement.RequestBillingRule)
                {
                    // Only rows that carry an OriginalValues snapshot are compared; rows whose
                    // OriginalValues is null are skipped.
                    if (element.OriginalValues != null)
                    {
                        // Compares the original request type Id with the current one and treats a
                        // null current RequestType as an empty string. For example, original "A"
                        // and current null compare "A" with "", which counts as changed.
                        if (!((IdentityField<string>)element.OriginalValues["RequestType"].Value).Id.Equals(element.RequestType == null ? string.Empty : element.RequestType.Id))
                        {
                            // The check is made against the original request type id; a non-empty
                            // ReturnString means that type may not be changed for this engagement.
                            result = CheckCommand.CanChangeRequestType(engagement.EngagementId, ((IdentityField<string>)element.OriginalValues["RequestType"].Value).Id).ReturnString;
                            if (!hasNull && !(string.IsNullOrEmpty(result)))
                            {
                                string error = PageContentNameValueList.GetStrings(new String[] { "91330" }).GetPageContentValue("91330");
                                // The error has no property, so it is object-level. One error is
                                // added for each changed row that fails the check.
                                context.AddErrorResult(error);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Duplicate request types are not allowed 
        /// </summary>
        private class ValidateDuplicateRequestType : CPBusinessRule
        {
            public string Format { get; private set; }

            /// <summary>
            /// No primary property is passed, so the duplicate error is reported at object level.
            /// </summary>
            public ValidateDuplicateRequestType()
                : base(null, string.Empty, string.Empty, -9)
            {
            }

            protected override void Execute(IRuleContext context)
            {
                var engagement = (EngagementEntity)context.Target;
                // Groups the rows by RequestType.Id and counts the keys that occur more than once.
                // For example, Ids A, A, B, B, C give two duplicate keys, and any count above zero
                // adds a single error. Rows whose Id is null share one key, so two of them also
                // count as a duplicate.
                int duplicates = engagement.RequestBillingRule.GroupBy(i => i.RequestType.Id).Where(g => g.Count() > 1).Select(g => g.Key).Count();
                if (duplicates > 0)
                {
                    string error = PageContentNameValueList.GetStrings(new String[] { "99357" }).GetPageContentValue("99357");
                    context.AddErrorResult(error);
                }
            }
        }

        /// <summary>
        /// External Clients cannot have the split billing rules. If an engagement
        /// has credit notes linked to it, the split billing rules cannot be changed.
        /// </summary>
        private class ValidateSplitBillingValue : CPBusinessRule
        {
            public string EngagementCaption { get; private set; }

            /// <summary>
            /// The base receives fieldCaption and engagementCaption in its page content and field
            /// caption positions. engagementCaption is also kept in EngagementCaption.
            /// </summary>
            public ValidateSplitBillingValue(IPropertyInfo primaryProperty, string fieldCaption, string engagementCaption, int apiErrorCode)
                : base(primaryProperty, fieldCaption, engagementCaption, apiErrorCode)
            {
                this.InputProperties = new List<IPropertyInfo>() { primaryProperty };
                this.EngagementCaption = engagementCaption;
            }

            protected override void Execute(IRuleContext context)
            {
                EngagementEntity target = (EngagementEntity)context.Target;

                // Only external clients are checked; for other clients the rule adds nothing.
                if (target.ExternalClient)
                {
                    // Engagements that are unchanged or deleted are skipped.
                    if ((target.IsNew || target.IsDirty) && !target.IsDeleted)
                    {
                        // Split billing on a non-billable engagement fails whatever its stored
                        // value was.
                        if (!target.Billable && target.SplitBilling)
                        {
                            string error = PageContentNameValueList.GetStrings(new String[] { "56516" }).GetPageContentValue("56516");
                            context.AddErrorResult(PrimaryProperty, error);
                        }
                        else if (target.IsDirty) // existing engagement
                        {
                            // Compares the current flag with the value recorded in OriginalValues;
                            // turning split billing off after it was on is refused.
                            if ((bool)target.OriginalValues["SplitBilling"].Value && !target.SplitBilling)
                            {
                                string error = PageContentNameValueList.GetStrings(new String[] { "56517" }).GetPageContentValue("56517");
                                context.AddErrorResult(PrimaryProperty, error);
                            }
                            else if (CheckCommand.HasNonCommittedCreditNote(target.EngagementId).Found && (bool)target.OriginalValues["SplitBilling"].Value != target.SplitBilling)
                            {
                                // This is reached when HasNonCommittedCreditNote finds a credit
                                // note and the flag moved from off to on, since the on-to-off case
                                // is caught above. The lookup is evaluated before the comparison,
                                // so it runs for every dirty engagement that reaches this branch.
                                string error = PageContentNameValueList.GetStrings(new String[] { "56518" }).GetPageContentValue("56518");
                                context.AddErrorResult(PrimaryProperty, error);
                            }
                        }
                    }
                }
            }
        }
        #endregion


        #endregion

        #region Data Access Criteria

        /// <summary>
        /// Criteria for copying an engagement
        /// </summary>
        [Serializable]
        protected internal class CriteriaCopyEngagement : CPCriteriaBase<CriteriaCopyEngagement>
        {
            /// <summary>
            /// This is backed by a registered CSLA managed property, so the value is stored with
            /// the criteria object. LoadProperty sets it without running rules or authorization.
            /// </summary>
            internal Guid NewEngagementId
            {
                get { return ReadProperty<Guid>(NewEngagementIdProperty); }
                set { LoadProperty(NewEngagementIdProperty, value); }
            }

            internal Guid ParentEngagementId
            {
                get { return ReadProperty<Guid>(ParentEngagementIdProperty); }
                set { LoadProperty(ParentEngagementIdProperty, value); }
            }

            /// <summary>
            /// Leaves both ids at Guid.Empty until they are set.
            /// </summary>
            internal CriteriaCopyEngagement() { }//For DAL Only

            internal CriteriaCopyEngagement(Guid newEngagementId, Guid parentEngagementId)
            {
                NewEngagementId = newEngagementId;
                ParentEngagementId = parentEngagementId;
            }

            /// <summary>
            /// Each registration's lambda names the property it backs; ReadProperty and
            /// LoadProperty above rely on these fields.
            /// </summary>
            public static readonly PropertyInfo<Guid> NewEngagementIdProperty = RegisterProperty<Guid>(c => c.NewEngagementId);
            public static readonly PropertyInfo<Guid> ParentEngagementIdProperty = RegisterProperty<Guid>(c => c.ParentEngagementId);
        }

        /// <summary>
        /// Criteria for getting a new engagement populated by an opportunity
        /// </summary>
        [Serializable]
        protected internal class CriteriaCreateFromOpportunity : CPCriteriaBase<CriteriaCreateFromOpportunity>
        {
            /// <summary>
            /// This is the id that the new engagement will take, stored like the other criteria
            /// values.
            /// </summary>
            internal Guid NewEngagementId
            {
                get { return ReadProperty<Guid>(NewEngagementIdProperty); }
                set { LoadProperty(NewEngagementIdProperty, value); }
            }

            internal Guid OpportunityId
            {
                get { return ReadProperty<Guid>(OpportunityIdProperty); }
                set { LoadProperty(OpportunityIdProperty, value); }
            }

            /// <summary>
            /// Both ids stay at Guid.Empty until assigned.
            /// </summary>
            internal CriteriaCreateFromOpportunity() { }//For DAL Only

            internal CriteriaCreateFromOpportunity(Guid newEngagementId, Guid opportunityId)
            {
                NewEngagementId = newEngagementId;
                OpportunityId = opportunityId;
            }

            /// <summary>
            /// These registrations back NewEngagementId and OpportunityId.
            /// </summary>
            public static readonly PropertyInfo<Guid> NewEngagementIdProperty = RegisterProperty<Guid>(c => c.NewEngagementId);
            public static readonly PropertyInfo<Guid> OpportunityIdProperty = RegisterProperty<Guid>(c => c.OpportunityId);
        }

        /// <summary>
        /// Criteria for getting a new engagement populated by an customer
        /// </summary>
        [Serializable]
        protected internal class CriteriaCreateFromCustomer : CPCriteriaBase<CriteriaCreateFromCustomer>
        {
            /// <summary>
            /// The new engagement id is paired with the CustomerId of the customer whose data fills
            /// it.
            /// </summary>
            internal Guid NewEngagementId
            {
                get { return ReadProperty<Guid>(NewEngagementIdProperty); }
                set { LoadProperty(NewEngagementIdProperty, value); }
            }

            internal Guid CustomerId
            {
                get { return ReadProperty<Guid>(CustomerIdProperty); }
                set { LoadProperty(CustomerIdProperty, value); }
            }

            /// <summary>
            /// Both ids stay at Guid.Empty until assigned.
            /// </summary>
            internal CriteriaCreateFromCustomer() { }//For DAL Only

            internal CriteriaCreateFromCustomer(Guid newEngagementId, Guid customerId)
            {
                NewEngagementId = newEngagementId;
                CustomerId = customerId;
            }

            /// <summary>
            /// These registrations back NewEngagementId and CustomerId.
            /// </summary>
            public static readonly PropertyInfo<Guid> NewEngagementIdProperty = RegisterProperty<Guid>(c => c.NewEngagementId);
            public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);
        }

        /// <summary>
        /// Criteria for getting a new engagement populated by a request
        /// </summary>
        [Serializable]
        protected internal class CriteriaCreateFromRequest : CPCriteriaBase<CriteriaCreateFromRequest>
        {
            /// <summary>
            /// The new engagement id is paired with both a request and a customer.
            /// </summary>
            internal Guid NewEngagementId
            {
                get { return ReadProperty<Guid>(NewEngagementIdProperty); }
                set { LoadProperty(NewEngagementIdProperty, value); }
            }

            internal Guid CustomerId
            {
                get { return ReadProperty<Guid>(CustomerIdProperty); }
                set { LoadProperty(CustomerIdProperty, value); }
            }

            internal Guid RequestId
            {
                get { return ReadProperty<Guid>(RequestIdProperty); }
                set { LoadProperty(RequestIdProperty, value); }
            }

            /// <summary>
            /// All three ids stay at Guid.Empty until assigned.
            /// </summary>
            internal CriteriaCreateFromRequest() { }//For DAL Only

            /// <summary>
            /// The arguments come in the order request then customer, which differs from the
            /// property declaration order, so callers must match this signature.
            /// </summary>
            internal CriteriaCreateFromRequest(Guid newEngagementId, Guid requestId, Guid customerId)
            {
                NewEngagementId = newEngagementId;
                RequestId = requestId;
                CustomerId = customerId;
            }

            /// <summary>
            /// One registration exists for each of the three Guid properties.
            /// </summary>
            public static readonly PropertyInfo<Guid> NewEngagementIdProperty = RegisterProperty<Guid>(c => c.NewEngagementId);
            public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);
            public static readonly PropertyInfo<Guid> RequestIdProperty = RegisterProperty<Guid>(c => c.RequestId);
        }

        /// <summary>
        /// Criteria for retrieving an engagement
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetEngagement : CPCriteriaBase<CriteriaGetEngagement>
        {
            internal Guid EngagementId
            {
                get { return ReadProperty<Guid>(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }

            /// <summary>
            /// This flag is carried with the id so data access can receive it alongside the
            /// engagement to fetch.
            /// </summary>
            internal bool BypassAccessCheck
            {
                get { return ReadProperty<bool>(BypassAccessCheckProperty); }
                set { LoadProperty(BypassAccessCheckProperty, value); }
            }


            /// <summary>
            /// The id stays at Guid.Empty and the flag at false until assigned.
            /// </summary>
            internal CriteriaGetEngagement() { }//For DAL Only

            internal CriteriaGetEngagement(Guid engagementId, bool byPassAccessCheck)
            {
                EngagementId = engagementId;
                BypassAccessCheck = byPassAccessCheck;
            }

            /// <summary>
            /// These registrations back EngagementId and BypassAccessCheck.
            /// </summary>
            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            public static readonly PropertyInfo<bool> BypassAccessCheckProperty = RegisterProperty<bool>(c => c.BypassAccessCheck);
        }

        #endregion

        /// <summary>
        /// A plain holder of ids and display strings with auto-properties. It has no CSLA
        /// registration and no Serializable attribute, unlike the criteria classes.
        /// </summary>
        public class NewEngagementTaxationResult
        {
            /// <summary>
            /// Each Guid id here is paired with a display string.
            /// </summary>
            public Guid worklocationGroupId { get; set; }
            public string worklocationGroup { get; set; }
            public Guid worklocationid { get; set; }
            public string worklocation { get; set; }
            public Guid WorkcodeCategoryid { get; set; }
            public string WorkcodeCategory { get; set; }
            public Guid workcodeid { get; set; }
            public string workcode { get; set; }
        }
    }
}
