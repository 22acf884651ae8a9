/*
 * Defines the validation rules and data portal criteria for ResourceEntity. Each rule casts the
 * rule context target to ResourceEntity and checks one condition on its current values, sometimes
 * by calling a ResourceCommand or FeaturesRolesCommand query. On failure it fetches localized text
 * from PageContentNameValueList and adds it as an error through the context, in several cases with
 * a caption from GetDescriptionCommand filled into the message. The criteria classes are
 * serializable holders for the ids and flags used to create from workgroups, copy, fetch and
 * handle passwords. A small result type at the end holds default approver ids and names.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.ComponentModel;

using Csla;
using Csla.Rules;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Rules;

using Albezo.CommonServices.BO.Globalization;

using Albezo.BusinessServices.Shared;

using FluentValidation;
using System.Transactions;
using Albezo.CommonServices.Shared.CommandObjects;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Albezo.BusinessServices.Timesheet;
using Albezo.CommonServices.Shared;
using Newtonsoft.Json;
using Dapper;

namespace Albezo.BusinessServices.Resource {
    #region Resource Business Class

    public partial class ResourceEntity : CPBusinessBase<ResourceEntity>, IPropertyTracking, IMetadata {

        #region Validation Rules

        #region ValidateConversionToDayRule

        /// <summary>
        /// Range check on ConversionToDay; the two captions and the API error code are passed
        /// straight to the base rule.
        /// </summary>
        private class ValidateConversionToDayRule : CPBusinessRule {
            /// <summary>
            /// Listing the checked property as the only input property makes its value available to
            /// the rule context.
            /// </summary>
            public ValidateConversionToDayRule(Csla.Core.IPropertyInfo primaryProperty, string fieldCaption, string fieldCaption2, int apiErrorCode)
                : base(primaryProperty, fieldCaption, fieldCaption2, apiErrorCode) {
                //Set the input properties of this rule.                
                InputProperties = new List<Csla.Core.IPropertyInfo>() { primaryProperty };
            }

            protected override void Execute(IRuleContext context) {
                // decimal(lo, mid, hi, isNegative, scale) with lo 99999 and scale 3 builds 99.999,
                // so the accepted range is 1 to 99.999 inclusive.
                decimal ConversionToDayMax = new decimal(99999, 0, 0, false, 3);
                ResourceEntity target = (ResourceEntity)context.Target; //Get the target business object which has called the rule             

                // Example: 0.5 is below 1 and 100 is above 99.999, so both enter this branch; 1, 8
                // and 99.999 do not.
                if (target.ConversionToDay < 1 || target.ConversionToDay > ConversionToDayMax) {
                    // Zero is exempt, so an unset value passes; only nonzero values outside the
                    // range, including negatives, produce the error.
                    if (target.ConversionToDay != 0) {
                        // The singular caption for Workgroup is inserted into the placeholder of
                        // page content 63061.
                        var descriptionObject = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Workgroup");

                        string errDesc = PageContentNameValueList.GetStrings(new string[] { "63061" }).GetPageContentValue("63061"
                            , new string[] { descriptionObject.Description });

                        context.AddErrorResult(PrimaryProperty, errDesc);
                    }
                }
            }

        }

        #endregion

        /// <summary>
        /// Sends the web password of an existing resource to a server check and reports whatever
        /// message that check returns.
        /// </summary>
        private class ValidateWebPasswordRule : CPBusinessRule
        {
            public ValidateWebPasswordRule(Csla.Core.IPropertyInfo webPasswordProperty) : base(webPasswordProperty, string.Empty, string.Empty, -9)
            {
                InputProperties = new List<Csla.Core.IPropertyInfo>
                {
                    webPasswordProperty
                };
            }

            protected override void Execute(IRuleContext context)
            {
			    //Get the target business object which has called the rule 
			    var target = (ResourceEntity) context.Target;

			    // Starting empty means a new resource, which skips the server check, never gets an
			    // error from this rule.
			    var errDesc = string.Empty;

                //Check Web password - DCPN-880, only for Edit.
                if (!target.IsNew)
                {
                    // OutputField carries the error text itself rather than a code; an empty reply
                    // means the password was accepted.
                    errDesc = ResourceCommand.VerifyPassword(target.WebPassword, target.ResourceId).OutputField; 
                }

                // Trim makes a reply of only whitespace count as no error.
                if (errDesc.Trim().Length > 0)
                {
                    context.AddErrorResult(webPasswordProperty, errDesc);
                }

            }
        }

        /// <summary>
        /// Checks the postal code against the selected country through a server call.
        /// </summary>
        private class ValidatePostalCodeRule : CPBusinessRule
        {
            public ValidatePostalCodeRule(Csla.Core.IPropertyInfo postalCodeProperty) : base(postalCodeProperty, string.Empty, string.Empty, -9)
            {
                InputProperties = new List<Csla.Core.IPropertyInfo>
                {
                    postalCodeProperty
                };
            }

            protected override void Execute(IRuleContext context)
            {
			    //Get the target business object which has called the rule 
			    var target = (ResourceEntity) context.Target;

			    // The country id and postal code are sent together; a non-empty OutputField is
			    // treated as an error code, an empty one as a pass.
			    var errCode = ResourceCommand.CheckPostalCode(target.Country.Id, target.PostalCode).OutputField;
                if (errCode.Length > 0)
                {
                    // The returned error code is passed as the argument for the message's
                    // placeholder.
                    var pageContent = PageContentNameValueList.GetStrings(new string[] { "94673" });
                    var errDesc = pageContent.GetPageContentValue(pageContent.GetPageContentValue("94673"), new string[] { errCode });
                    context.AddErrorResult(postalCodeProperty, errDesc);
                }
            }
        }

        /// <summary>
        /// Reports a duplicate when the server check finds another resource matching the first,
        /// middle and last names.
        /// </summary>
        private class ValidateSameNameRule : CPBusinessRule {

            public ValidateSameNameRule(Csla.Core.IPropertyInfo primaryProperty)
                : base(primaryProperty, string.Empty, string.Empty, -9) {
                //Set the input properties of this rule.                
                InputProperties = new List<Csla.Core.IPropertyInfo>() { primaryProperty };
            }

            protected override void Execute(IRuleContext context) {
                //Get the target business object which has called the rule 
                ResourceEntity target = (ResourceEntity)context.Target;

                // The resource's own id is sent along with the three name parts; any non-empty
                // OutputField is taken as a match.
                string existResId = ResourceCommand.CheckSameName(target.FirstName, target.MiddleName, target.LastName, target.ResourceId).OutputField;
                if (existResId.Length > 0) {
                    var descriptionObject = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Resource");

                    // The message gets the Resource caption and the entity's Name, so the user
                    // sees which name is repeated.
                    var errDesc = PageContentNameValueList.GetStrings(new string[] { "94454" }).GetPageContentValue("94454", new string[] { descriptionObject.Description, target.Name });
                    context.AddErrorResult(PrimaryProperty, errDesc);
                }
            }

        }

        /// <summary>
        /// Reports a duplicate when the server check finds the email address already in use.
        /// </summary>
        private class ValidateSameEmailRule : CPBusinessRule {
            public ValidateSameEmailRule(Csla.Core.IPropertyInfo emailAddressProperty)
                : base(emailAddressProperty, string.Empty, string.Empty, -9) {
                //Set the input properties of this rule.                
                InputProperties = new List<Csla.Core.IPropertyInfo>() { emailAddressProperty };
            }

            protected override void Execute(IRuleContext context) {
                //Get the target business object which has called the rule 
                ResourceEntity target = (ResourceEntity)context.Target;

                // Blank or whitespace-only addresses skip the server call, so an empty email is
                // never reported as a duplicate.
                if (target.EmailAddress.Trim().Length > 0) {
                    // The resource's own id is sent with the address; a non-empty OutputField is
                    // read as a match.
                    string existResId = ResourceCommand.CheckSameEmail(target.EmailAddress, target.ResourceId).OutputField;
                    if (existResId.Length > 0) {//if got same email address, it will not passed the same email address
                        var descriptionObject = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Resource");
                        var pageContent = PageContentNameValueList.GetStrings(new string[] { "94699" });
                        string errDesc = pageContent.GetPageContentValue(pageContent.GetPageContentValue("94699"), new string[] { descriptionObject.Description });
                        context.AddErrorResult(emailAddressProperty, errDesc);
                    }
                }
            }
        }

        /// <summary>
        /// Reports a duplicate SQL login id found by the server check.
        /// </summary>
        private class ValidateSameSqlLoginRule : CPBusinessRule {
            public ValidateSameSqlLoginRule(Csla.Core.IPropertyInfo loginIdProperty)
                : base(loginIdProperty, string.Empty, string.Empty, -9) {
                //Set the input properties of this rule.                
                InputProperties = new List<Csla.Core.IPropertyInfo>() { loginIdProperty };
            }

            protected override void Execute(IRuleContext context) {
                //Get the target business object which has called the rule 
                ResourceEntity target = (ResourceEntity)context.Target;

                // Unlike the email rule there is no Trim here, so a login made only of spaces
                // still goes to the server check.
                if (target.LoginId.Length > 0) {
                    string existResId = ResourceCommand.CheckSameSqlLogin(target.LoginId, target.ResourceId).OutputField;
                    if (existResId.Length > 0) {//if the same login ID return, it will not passed the same login id
                        var descriptionObject = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Resource");
                        var pageContent = PageContentNameValueList.GetStrings(new string[] { "94762" });
                        string errDesc = pageContent.GetPageContentValue(pageContent.GetPageContentValue("94762"), new string[] { descriptionObject.Description });
                        context.AddErrorResult(loginIdProperty, errDesc);
                    }
                }
            }
        }

        /// <summary>
        /// Reports a duplicate NT login id found by the server check; it follows the same pattern
        /// as the SQL login rule.
        /// </summary>
        private class ValidateSameNTLoginRule : CPBusinessRule {
            public ValidateSameNTLoginRule(Csla.Core.IPropertyInfo nTLoginIDProperty)
                : base(nTLoginIDProperty, string.Empty, string.Empty, -9) {
                //Set the input properties of this rule.                
                InputProperties = new List<Csla.Core.IPropertyInfo>() { nTLoginIDProperty };
            }

            protected override void Execute(IRuleContext context) {
                //Get the target business object which has called the rule 
                ResourceEntity target = (ResourceEntity)context.Target;

                // An empty NT login skips the call; a non-empty OutputField attaches the error to
                // the NT login property.
                if (target.NTLoginID.Length > 0) {
                    string existResId = ResourceCommand.CheckSameNTLogin(target.NTLoginID, target.ResourceId).OutputField;
                    if (existResId.Length > 0) {
                        var descriptionObject = GetDescriptionCommand.GetCaptionDescription("SingularTitle", "Resource");
                        var pageContent = PageContentNameValueList.GetStrings(new string[] { "94763" });
                        string errDesc = pageContent.GetPageContentValue(pageContent.GetPageContentValue("94763"), new string[] { descriptionObject.Description });
                        context.AddErrorResult(nTLoginIDProperty, errDesc);
                    }
                }
            }
        }

        /// <summary>
        /// Generic required-date rule for SmartDate properties; the message id is supplied per
        /// registration instead of being fixed.
        /// </summary>
        private class ValidateDateMandatoryRule : CPBusinessRule {

            /// <summary>
            /// The page content id is passed to the base rule in the caption slot and read back as
            /// PageContentId; apiErrorCode falls back to API_ERROR_CODE.
            /// </summary>
            public ValidateDateMandatoryRule(Csla.Core.IPropertyInfo primaryProperty, string pageContentId, int apiErrorCode = API_ERROR_CODE)
                : base(primaryProperty, pageContentId, string.Empty, apiErrorCode) {
                //Set the input properties of this rule.        
                InputProperties = new List<Csla.Core.IPropertyInfo>() { primaryProperty };
            }

            protected override void Execute(IRuleContext context) {
                ResourceEntity target = (ResourceEntity)context.Target; //Get the target business object which has called the rule 

                // The type name is compared without regard to case; for a property of any other
                // type the rule adds nothing.
                if (this.PrimaryProperty.Type.Name.Equals("SmartDate", StringComparison.OrdinalIgnoreCase)) {
                    // ReadProperty reads the raw value from the target; an empty SmartDate means
                    // no date has been entered.
                    if (((SmartDate)ReadProperty(target, PrimaryProperty)).IsEmpty) {
                        string errDesc = PageContentNameValueList.GetStrings(new string[] { PageContentId }).GetPageContentValue(PageContentId);
                        context.AddErrorResult(PrimaryProperty, errDesc);
                    }
                }
            }
        }

        //DCSC-4120
        private class ValidateWebPasswordRequiredRule : CPBusinessRule {
            /// <summary>
            /// Requires a web password whenever the resource has an email address.
            /// </summary>
            public ValidateWebPasswordRequiredRule(Csla.Core.IPropertyInfo webPasswordProperty)
                : base(webPasswordProperty, string.Empty, string.Empty, -9) {
                //Set the input properties of this rule.                
                InputProperties = new List<Csla.Core.IPropertyInfo>() { webPasswordProperty };
            }

            protected override void Execute(IRuleContext context) {
                //Get the target business object which has called the rule 
                ResourceEntity target = (ResourceEntity)context.Target;

                // The password is compared to string.Empty exactly, so a password of only spaces
                // is not treated as missing here.
                if (target.EmailAddress.Length != 0 && target.WebPassword == string.Empty) {
                    var pageContent = PageContentNameValueList.GetStrings(new string[] { "97502" });
                    string errDesc = pageContent.GetPageContentValue(pageContent.GetPageContentValue("97502"));
                    context.AddErrorResult(webPasswordProperty, errDesc);
                }
            }
        }

        /// <summary>
        /// Rejects a web password that contains a space.
        /// </summary>
        private class ValidateWebPasswordNoSpaceRule : CPBusinessRule {
            public ValidateWebPasswordNoSpaceRule(Csla.Core.IPropertyInfo webPasswordProperty)
                : base(webPasswordProperty, string.Empty, string.Empty, -9) {
                //Set the input properties of this rule.                
                InputProperties = new List<Csla.Core.IPropertyInfo>() { webPasswordProperty };
            }

            protected override void Execute(IRuleContext context) {
                //Get the target business object which has called the rule 
                ResourceEntity target = (ResourceEntity)context.Target;

                // Only the ordinary space character is searched for; tabs and other whitespace are
                // not matched.
                if (target.WebPassword.IndexOf(' ') != -1) {
                    var pageContent = PageContentNameValueList.GetStrings(new string[] { "64432" });
                    string errDesc = pageContent.GetPageContentValue(pageContent.GetPageContentValue("64432"));
                    context.AddErrorResult(webPasswordProperty, errDesc);
                }
            }
        }


        //DCSC-1690
        private class ValidateSamePrimaryAltExpApproverRule : CPBusinessRule {
            /// <summary>
            /// Requires the alternate expense approver to differ from the primary expense approver.
            /// </summary>
            public ValidateSamePrimaryAltExpApproverRule(Csla.Core.IPropertyInfo delegateExpenseApproverProperty)
                : base(delegateExpenseApproverProperty, string.Empty, string.Empty, -9) {
                //Set the input properties of this rule.                
                InputProperties = new List<Csla.Core.IPropertyInfo>() { nameProperty };
            }

            protected override void Execute(IRuleContext context) {
                //Get the target business object which has called the rule 
                ResourceEntity target = (ResourceEntity)context.Target;

                // Example: both ids equal with the primary set gives the error; with the primary
                // empty, equal ids pass, so two blank approvers are allowed.
                if (target.DelegateExpenseApprover.Id == target.ExpenseApprover.Id && target.ExpenseApprover.IsEmpty == false) {

                    var pageContent = PageContentNameValueList.GetStrings(new string[] { "94434" });
                    string errDesc = pageContent.GetPageContentValue(pageContent.GetPageContentValue("94434"));
                    context.AddErrorResult(delegateExpenseApproverProperty, errDesc);
                }
            }
        }

        //DCSC-1691
        private class ValidateAltTimeApproverRule : CPBusinessRule {
            /// <summary>
            /// Requires a primary time approver whenever an alternate time approver is chosen.
            /// </summary>
            public ValidateAltTimeApproverRule(Csla.Core.IPropertyInfo delegateTimeApproverProperty)
                : base(delegateTimeApproverProperty, string.Empty, string.Empty, -9) {
                //Set the input properties of this rule.                
                InputProperties = new List<Csla.Core.IPropertyInfo>() { nameProperty };
            }

            protected override void Execute(IRuleContext context) {
                //Get the target business object which has called the rule 
                ResourceEntity target = (ResourceEntity)context.Target;

                // Example: alternate set and primary empty gives the error on the alternate
                // property; both empty or both set pass.
                if (target.DelegateTimeApprover.IsEmpty == false && target.TimeApprover.IsEmpty == true) {

                    var pageContent = PageContentNameValueList.GetStrings(new string[] { "96195" });
                    string errDesc = pageContent.GetPageContentValue(pageContent.GetPageContentValue("96195"));
                    context.AddErrorResult(delegateTimeApproverProperty, errDesc);
                }
            }
        }

        //DCSC-1692
        private class ValidateAltExpenseApproverRule : CPBusinessRule {
            /// <summary>
            /// Requires a primary expense approver whenever an alternate expense approver is
            /// chosen.
            /// </summary>
            public ValidateAltExpenseApproverRule(Csla.Core.IPropertyInfo delegateExpenseApproverProperty)
                : base(delegateExpenseApproverProperty, string.Empty, string.Empty, -9) {
                //Set the input properties of this rule.                
                InputProperties = new List<Csla.Core.IPropertyInfo>() { nameProperty };
            }

            protected override void Execute(IRuleContext context) {
                //Get the target business object which has called the rule 
                ResourceEntity target = (ResourceEntity)context.Target;

                // Same pattern as the time approver rule: only an alternate without a primary
                // fails.
                if (target.DelegateExpenseApprover.IsEmpty == false && target.ExpenseApprover.IsEmpty == true) {

                    var pageContent = PageContentNameValueList.GetStrings(new string[] { "96196" });
                    string errDesc = pageContent.GetPageContentValue(pageContent.GetPageContentValue("96196"));
                    context.AddErrorResult(delegateExpenseApproverProperty, errDesc);
                }
            }
        }

        //DCRM 38096
        private class ValidateFeaturesMandatoryRule : CPBusinessRule {
            /// <summary>
            /// No primary property goes to the base rule; Features is listed as the input so the
            /// error can still be attached to it.
            /// </summary>
            public ValidateFeaturesMandatoryRule()
                : base(null, string.Empty, string.Empty, -9) {
                //Set the input properties of this rule.                
                InputProperties = new List<Csla.Core.IPropertyInfo>() { FeaturesProperty };
            }

            protected override void Execute(IRuleContext context) {
                //Get the target business object which has called the rule 
                ResourceEntity target = (ResourceEntity)context.Target;

                // The metadata entry keyed Resource|Features decides whether the field is
                // required; an empty list fails only when it is.
                if (target.MetaData["Resource|Features"].IsFieldMandatory() && target.Features.Count == 0) {
                    var pageContent = PageContentNameValueList.GetStrings(new string[] { "61037" });
                    string errDesc = pageContent.GetPageContentValue(pageContent.GetPageContentValue("61037"));
                    context.AddErrorResult(FeaturesProperty, errDesc);
                }
            }
        }

        /// <summary>
        /// Rejects removing features or roles when the usage counts returned for those removals
        /// include any value of zero or less.
        /// </summary>
        private class ValidateRemovedSpecialFeaturesRule : CPBusinessRule {
            /// <summary>
            /// The monitored property is passed in by the caller, and the error is attached to it.
            /// </summary>
            public ValidateRemovedSpecialFeaturesRule(Csla.Core.IPropertyInfo monitoredProperty)
                : base(monitoredProperty, String.Empty, String.Empty, 68391) {
                //Set the input properties of this rule.        
                InputProperties = new List<Csla.Core.IPropertyInfo>() { monitoredProperty };
            }

            protected override void Execute(IRuleContext context) {
                ResourceEntity target = (ResourceEntity)context.Target; //Get the target business object which has called the rule 

                // Both removal lists must be non-null and at least one must hold entries before
                // the server query runs; the query's pairs are then checked for any value at or
                // below zero.
                if (target.removedFeatures != null &&
                target.removedRoles != null &&
                (target.removedFeatures.Any() || target.removedRoles.Any()) &&
                FeaturesRolesCommand.FindUsedFeatureCount(target.ResourceId, target.removedRoles, target.removedFeatures).Any(x => x.Value <= 0)) {

                    var pageContent = PageContentNameValueList.GetStrings(new string[] { "68391" });
                    string errDesc = pageContent.GetPageContentValue(pageContent.GetPageContentValue("68391"));
                    // InputProperties[0] is the monitored property given to the constructor.
                    context.AddErrorResult(this.InputProperties[0], errDesc);
                }
            }
        }

        //DCSC-1638
        private class ValidateRolesMandatoryRule : CPBusinessRule {
            /// <summary>
            /// Neither a primary property nor input properties are set; the rule only reads the
            /// role list and its metadata.
            /// </summary>
            public ValidateRolesMandatoryRule()
                : base(null, string.Empty, string.Empty, -9) {
            }

            protected override void Execute(IRuleContext context) {
                //Get the target business object which has called the rule 
                ResourceEntity target = (ResourceEntity)context.Target;

                // Like the features rule, keyed on Resource|Roles: an empty role list fails only
                // when metadata marks the field mandatory.
                if (target.MetaData["Resource|Roles"].IsFieldMandatory() && target.Roles.Count == 0) {
                    var pageContent = PageContentNameValueList.GetStrings(new string[] { "61038" });
                    string errDesc = pageContent.GetPageContentValue(pageContent.GetPageContentValue("61038"));
                    // No property is named here, so the error is recorded against the object as a
                    // whole.
                    context.AddErrorResult(errDesc);
                }
            }
        }

        //DCPN-2368
        private class ValidateHaveActiveDateforRateRule : CPBusinessRule {

            /// <summary>
            /// The given property is only an input; the base gets no primary property, so the error
            /// below is not tied to a field.
            /// </summary>
            public ValidateHaveActiveDateforRateRule(Csla.Core.IPropertyInfo primaryProperty)
                : base(null, string.Empty, string.Empty, -9)
            {
                //Set the input properties of this rule.        
                InputProperties = new List<Csla.Core.IPropertyInfo>() { primaryProperty };
            }
            protected override void Execute(IRuleContext context)
            {
                // Copies Rates into a new list, keeps the active rates and groups them by
                // EffectiveDate; the group count is zero exactly when no rate is active, so the
                // ordering does not affect the result. Example: three inactive rates give zero
                // groups and the error; one active rate gives one group and passes.
                if((from a in (from r in new List<RateEntity>(((ResourceEntity)context.Target).Rates)
                                    where r.Active == true
                                    group r by r.EffectiveDate into g
                                    select new { g, count = g.Count() })
                    orderby a.count descending
                    select new { iCnt = a.count }).Count() == 0){

                    var pageContent = PageContentNameValueList.GetStrings(new string[] {"95761"
                                                                   });
                    string errDesc = pageContent.GetPageContentValue(pageContent.GetPageContentValue("95761"));
                    context.AddErrorResult(errDesc);
                }
            }
        }

        //DCPN-2366
        private class ValidateEffectiveDateforRateRule : CPBusinessRule {

            /// <summary>
            /// Rejects two or more active rates that share the same effective date.
            /// </summary>
            public ValidateEffectiveDateforRateRule(Csla.Core.IPropertyInfo primaryProperty)
                : base(null, string.Empty, string.Empty, -9) {
                //Set the input properties of this rule.        
                InputProperties = new List<Csla.Core.IPropertyInfo>() { primaryProperty };
            }

            protected override void Execute(IRuleContext context) {
                // Groups the active rates of a copied list by effective date and orders the group
                // sizes largest first.
                var result = from a in (from r in new List<RateEntity>(((ResourceEntity)context.Target).Rates)
                                        where r.Active == true
                                        group r by r.EffectiveDate into g
                                        select new { g, count = g.Count() })
                             orderby a.count descending
                             select new { a.count };

                // Example: active rates with dates A, A and B give group sizes 2 and 1; the first
                // size is 2, so the error is raised. With no active rates Any() is false and the
                // rule passes.
                if (result.Any() && result.Take(1).First().count > 1) {
                    var pageContent = PageContentNameValueList.GetStrings(new string[] { "94457" });
                    string errDesc = pageContent.GetPageContentValue(pageContent.GetPageContentValue("94457"));
                    context.AddErrorResult(errDesc);
                }
            }
        }

        #endregion

        #region Criteria

        #region CriteriaCreateFromGlobalWorkgroup

        /// <summary>
        /// Marked [Serializable] so the criteria can be serialized along with the call it
        /// parameterizes.
        /// </summary>
        [Serializable]
        protected internal class CriteriaCreateFromGlobalWorkgroup : CPCriteriaBase<CriteriaCreateFromGlobalWorkgroup> {

            /// <summary>
            /// The no-argument constructor leaves both ids at Guid.Empty.
            /// </summary>
            internal CriteriaCreateFromGlobalWorkgroup() { }

            /// <summary>
            /// Pairs the id for the new resource with the id of the global workgroup it is created
            /// from.
            /// </summary>
            internal CriteriaCreateFromGlobalWorkgroup(Guid resId, Guid GWgId) {
                NewResourceId = resId;
                GlobalWorkgroupId = GWgId;
            }

            internal Guid NewResourceId { get; set; }

            internal Guid GlobalWorkgroupId { get; set; }
        }

        #endregion

        #region CriteriaCreateFromWorkgroup

        /// <summary>
        /// Serializable holder of the new resource id, workgroup id and global workgroup id.
        /// </summary>
        [Serializable]
        protected internal class CriteriaCreateFromWorkgroup : CPCriteriaBase<CriteriaCreateFromWorkgroup> {

            /// <summary>
            /// The no-argument constructor leaves all three ids at Guid.Empty.
            /// </summary>
            internal CriteriaCreateFromWorkgroup() { }

            /// <summary>
            /// All three ids are stored as given; nothing here checks that they belong together.
            /// </summary>
            internal CriteriaCreateFromWorkgroup(Guid resId, Guid WgId, Guid GWgId) {
                NewResourceId = resId;
                WorkgroupId = WgId;
                GlobalWorkgroupId = GWgId;
            }
            internal Guid NewResourceId { get; set; }

            internal Guid WorkgroupId { get; set; }

            internal Guid GlobalWorkgroupId { get; set; }
        }

        #endregion

        #region CriteriaCopyResource

        /// <summary>
        /// Carries the id of the resource to copy plus one flag for each of the eight copyable
        /// sections.
        /// </summary>
        [Serializable]
        protected internal class CriteriaCopyResource : CPCriteriaBase<CriteriaCopyResource> {

            internal CriteriaCopyResource() { }

            /// <summary>
            /// One flag sets all eight section flags: true selects every section, false selects
            /// none.
            /// </summary>
            internal CriteriaCopyResource(Guid copiedId, bool allSections) {
                CopiedResourceId = copiedId;
                ResourceInformation = allSections;
                UserManagedInformation = allSections;
                PayrollInformation = allSections;
                Confidential = allSections;
                Qualifications = allSections;
                SecurityAccess = allSections;
                Organizational = allSections;
                UDFSection = allSections;
            }

            /// <summary>
            /// Each section is chosen on its own; the argument order matches the order of the
            /// properties below.
            /// </summary>
            internal CriteriaCopyResource(Guid copiedId, bool resourceInformation, bool userManagedInformation, bool payrollInformation, bool confidential
                , bool qualifications, bool securityAccess, bool organizational, bool _UDFSection) {
                CopiedResourceId = copiedId;
                ResourceInformation = resourceInformation;
                UserManagedInformation = userManagedInformation;
                PayrollInformation = payrollInformation;
                Confidential = confidential;
                Qualifications = qualifications;
                SecurityAccess = securityAccess;
                Organizational = organizational;
                UDFSection = _UDFSection;
            }
            internal Guid CopiedResourceId { get; set; }

            internal bool ResourceInformation { get; set; }

            internal bool UserManagedInformation { get; set; }

            internal bool PayrollInformation { get; set; }

            internal bool Confidential { get; set; }

            internal bool Qualifications { get; set; }

            internal bool SecurityAccess { get; set; }

            internal bool Organizational { get; set; }

            internal bool UDFSection { get; set; }
        }

        #endregion

        #region CriteriaGetCopyResource

        /// <summary>
        /// Serializable holder of the single resource id used to read a resource for copying.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetCopyResource : CPCriteriaBase<CriteriaGetCopyResource> {

            internal CriteriaGetCopyResource() { }

            internal CriteriaGetCopyResource(Guid resourceId) {
                ResourceId = resourceId;
            }

            internal Guid ResourceId { get; set; }
        }

        #endregion

        #region ForgotPasswordCriteria
        /// <summary>
        /// Holds the resource id, the new password string and a token id together in one
        /// serializable object.
        /// </summary>
        [Serializable]
        protected internal class ForgotPasswordCriteria : CPCriteriaBase<ForgotPasswordCriteria>
        {
            internal ForgotPasswordCriteria() { }

            internal ForgotPasswordCriteria(Guid resourceId, string password, Guid tokenId)
            {
                ResourceId = resourceId;
                Password = password;
                TokenId = tokenId;
            }

            internal Guid ResourceId { get; set; }

            internal string Password { get; set; }

            internal Guid TokenId { get; set; }
        }
        #endregion
        #region TemporaryPasswordCriteria

        /// <summary>
        /// Carries only a token id; the no-argument constructor leaves it at Guid.Empty.
        /// </summary>
        [Serializable]
        protected internal class TemporaryPasswordCriteria : CPCriteriaBase<TemporaryPasswordCriteria>
        {
            internal TemporaryPasswordCriteria() { }

            internal TemporaryPasswordCriteria(Guid tokenId)
            {
                TokenId = tokenId;
            }

            internal Guid TokenId { get; set; }
        }
        #endregion
        #region UpdatePasswordCriteria

        /// <summary>
        /// Holds a resource id and a password string for a password update.
        /// </summary>
        [Serializable]
        protected internal class UpdatePasswordCriteria: CPCriteriaBase<UpdatePasswordCriteria>
        {
            internal UpdatePasswordCriteria() { }

            internal UpdatePasswordCriteria(Guid resourceId, string password)
            {
                ResourceId = resourceId;
                Password = password;
            }

            internal Guid ResourceId { get; set; }
            internal string Password { get; set; }
        }
        #endregion

        #region SetForgotPasswordCriteria

        /// <summary>
        /// Pairs a resource id with one Boolean value.
        /// </summary>
        [Serializable]
        protected internal class SetForgotPasswordCriteria : CPCriteriaBase<SetForgotPasswordCriteria>
        {
            internal SetForgotPasswordCriteria() { }

            internal SetForgotPasswordCriteria(Guid resourceId, Boolean value)
            {
                ResourceId = resourceId;
                Value = value;
            }

            internal Guid ResourceId { get; set; }
            internal Boolean Value { get; set; }
        }
        #endregion

        #region CriteriaGetResource

        /// <summary>
        /// Carries a resource id together with the AccessCheck flag.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetResource : CPCriteriaBase<CriteriaGetResource> {

            internal CriteriaGetResource() { }

            /// <summary>
            /// AccessCheck travels with the id so the fetch can tell whether an access check was
            /// asked for.
            /// </summary>
            internal CriteriaGetResource(Guid resourceId, bool accessCheck) {
                ResourceId = resourceId;
                AccessCheck = accessCheck;
            }

            internal Guid ResourceId { get; set; }

            internal bool AccessCheck { get; set; }
        }

        #endregion

        #endregion

        //For Addition Approver Name and Alternative Approver Name. DCPE-329
        public partial class DeafaultApproversResult
        {
            /// <summary>
            /// Holds an id and two name strings for the time approver and again for the expense
            /// approver; every member is public and settable, so an instance can be filled one
            /// property at a time.
            /// </summary>
            public System.Guid timeApproverId { get; set; }
            public string timeApproverName { get; set; }
            public string timeApproverAltName { get; set; }
            public System.Guid expenseApproverId { get; set; }
            public string expenseApproverName { get; set; }
            public string expenseApproverAltName { get; set; }
            /// <summary>
            /// The public parameterless constructor leaves the ids at Guid.Empty and the names null
            /// until they are set.
            /// </summary>
            public DeafaultApproversResult() { }
        }
    }

    #endregion
}
