/*
 * Defines a CSLA editable business object for one time entry booked against a request, with its
 * validation rules, load paths and save paths. Rules come from entity metadata and page-content
 * text. CSLA runs them when the object is created, when it is fetched without suppression, and
 * when a property changes. Many rules call TimesheetCommand and PlanningInDays to compare the
 * entry with stored data for the same resource. Data comes in through Child_Fetch, from a reader a
 * parent supplies, or through two DataPortal_Fetch overloads that run inline SQL. It goes out
 * through stored procedures in DataPortal_Insert, Child_Update and Child_DeleteSelf; before insert
 * or update, day quantities for day-unit resources are converted into hours.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Text;
using Albezo.CommonServices;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.MetaDataV2;
using Albezo.CommonServices.Shared;
using Albezo.BusinessServices.Shared;
using Csla;
using Csla.Core;
using System.ComponentModel;
using Csla.Rules;
using Albezo.CommonServices.BO.Data;

namespace Albezo.BusinessServices.Timesheet
{
    /// <summary>
    /// Serializable so the object can travel through the CSLA data portal between tiers. The class
    /// adds request-specific fields, rules and persistence. Properties used here but not declared
    /// here, such as StartTime, TimeCode1-3, the PNDH/PNDD quantities and the adjustment fields,
    /// are inherited from BaseTimeEntity.
    /// </summary>
    [Serializable()]
    public class RequestTimeEntity : BaseTimeEntity<RequestTimeEntity>, ITime, IPNDMetadata
    {

        #region Public Static PropertyInfo Fields

        /// <summary>
        /// PNDUnitType
        /// </summary>
        public static readonly PropertyInfo<string> PNDUnitTypeProperty = RegisterProperty<string>(p => p.PNDUnitType);

        /// <summary>
        /// RequestId
        /// </summary>
        public static readonly PropertyInfo<IdentityField<Guid?>> RequestIdProperty = RegisterProperty<IdentityField<Guid?>>(p => p.RequestId);

        /// <summary>
        /// RequestTimeId
        /// </summary>
        public static readonly PropertyInfo<Guid> RequestTimeIdProperty = RegisterProperty<Guid>(p => p.RequestTimeId);

        /// <summary>
        /// TimeZone
        /// </summary>
        public static readonly PropertyInfo<string> TimeZoneProperty = RegisterProperty<string>(p => p.TimeZone);

        /// <summary>
        /// RequestType
        /// </summary>
        public static readonly PropertyInfo<string> RequestTypeProperty = RegisterProperty<string>(p => p.RequestType);

        /// <summary>
        /// ProductName
        /// </summary>
        public static readonly PropertyInfo<string> ProductNameProperty = RegisterProperty<string>(p => p.ProductName);

        /// <summary>
        /// RequestDescription
        /// </summary>
        public static readonly PropertyInfo<string> RequestDescriptionProperty = RegisterProperty<string>(p => p.RequestDescription);

        /// <summary>
        /// RequestTypeId
        /// </summary>
        public static readonly PropertyInfo<string> RequestTypeIdProperty = RegisterProperty<string>(p => p.RequestTypeId);

        /// <summary>
        /// RequestStatusId
        /// </summary>
        public static readonly PropertyInfo<string> RequestStatusIdProperty = RegisterProperty<string>(p => p.RequestStatusId);

        /// <summary>
        /// ReqAvail
        /// </summary>
        public static readonly PropertyInfo<int?> ReqAvailProperty = RegisterProperty<int?>(p => p.ReqAvail);

        /// <summary>
        /// CanBookTime
        /// </summary>
        public static readonly PropertyInfo<bool?> CanBookTimeProperty = RegisterProperty<bool?>(p => p.CanBookTime);

        /// <summary>
        /// InvoiceStatus
        /// </summary>
        public static readonly PropertyInfo<int> InvoiceStatusProperty = RegisterProperty<int>(p => p.InvoiceStatus);

        #region Lookups

        #region Resource

        /// <summary>
        /// ResourceName
        /// </summary>
        public static readonly PropertyInfo<string> ResourceNameProperty = RegisterProperty<string>(p => p.ResourceName);

        /// <summary>
        /// ResourceAltName
        /// </summary>
        public static readonly PropertyInfo<string> ResourceAltNameProperty = RegisterProperty<string>(p => p.ResourceAltName);

        #endregion

        #region CreatedBy

        /// <summary>
        /// CreatedByName
        /// </summary>
        public static readonly PropertyInfo<string> CreatedByNameProperty = RegisterProperty<string>(p => p.CreatedByName);

        /// <summary>
        /// CreatedByAltName
        /// </summary>
        public static readonly PropertyInfo<string> CreatedByAltNameProperty = RegisterProperty<string>(p => p.CreatedByAltName);

        #endregion

        #region UpdatedBy

        /// <summary>
        /// UpdatedByName
        /// </summary>
        public static readonly PropertyInfo<string> UpdatedByNameProperty = RegisterProperty<string>(p => p.UpdatedByName);

        /// <summary>
        /// UpdatedByAltName
        /// </summary>
        public static readonly PropertyInfo<string> UpdatedByAltNameProperty = RegisterProperty<string>(p => p.UpdatedByAltName);

        #endregion

        /// <summary>
        /// BookedByName
        /// </summary>
        public static readonly PropertyInfo<string> BookedByNameProperty = RegisterProperty<string>(p => p.BookedByName);

        /// <summary>
        /// BookedByAltName
        /// </summary>
        public static readonly PropertyInfo<string> BookedByAltNameProperty = RegisterProperty<string>(p => p.BookedByAltName);

        /// <summary>
        /// TimeZoneDesc
        /// </summary>
        public static readonly PropertyInfo<string> TimeZoneDescProperty = RegisterProperty<string>(p => p.TimeZoneDesc);

        #endregion

        /// <summary>
        /// Set to true to by-pass the payroll lag day check.
        /// </summary>
        public static readonly PropertyInfo<bool> ByPassLagDayCheckProperty = RegisterProperty<bool>(p => p.ByPassLagDayCheck);

        #endregion

        #region Meta Data Implementation

        /// <summary>
        /// Per-instance cache; it stays null until MetaData is first read.
        /// </summary>
        private Albezo.CommonServices.MetaDataV2.MetaDataEntityList _metaData = null;

        /// <summary>
        /// Loads the metadata for the "TimeEntity" entity on first access and returns the same list
        /// on every later read from this instance.
        /// </summary>
        public Albezo.CommonServices.MetaDataV2.MetaDataEntityList MetaData
        {
            get
            {
                if (_metaData == null)
                {
                    _metaData = MetaDataEntityList.GetMetaDataByEntity("TimeEntity");
                }
                return _metaData;
            }
        }
        #endregion

        #region BusinessRules Implementation

        /// <summary>
        /// CSLA runs AddBusinessRules once per type, not per instance, so every instance shares the
        /// rules and any message text captured here. The base call comes first so the base class's
        /// rules stay registered alongside these.
        /// </summary>
        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();

            // A single command returns both the page-content strings for the listed ids and the
            // "TimeEntity" metadata. AddRules reads rule messages and captions from that page
            // content.
            BusinessRulesLoaderCommand cmd = BusinessRulesLoaderCommand.Execute(new MobileList<string>() { "60224", "71606", "71615", "71616", "71617", "71618", "71619", "71620", "71621", "94667", "93422", "99801" }, "TimeEntity");
            AddRules(cmd.PageContent, cmd.MetaData);
        }

        /// <summary>
        /// Metadata-driven rules are added before the hand-written ones. Each part is skipped when
        /// its input is null: missing page content leaves only the metadata rules, and missing
        /// metadata leaves only the hand-written rules.
        /// </summary>
        private void AddRules(PageContentNameValueList pc, MetaDataEntityList metaData)
        {
            if (metaData != null)
            {
                // Metadata rules are attached to this object's rule set and use its FieldManager
                // to reach the registered properties.
                metaData.AddMetaDataRules(this.BusinessRules, FieldManager);
            }
            if (pc != null)
            {
                // TimeZone is required and limited to 4 characters. Both rules take their text
                // from page-content id 60224.
                this.BusinessRules.AddRule(new StringRequiredRule(TimeZoneProperty, pc.GetPageContentValue("60224")));
                this.BusinessRules.AddRule(new StringMaxLengthRule(TimeZoneProperty, pc.GetPageContentValue("60224"), 4));
                // A rule built with a null primary property is an object-level rule: it reads the
                // whole entity through context.Target instead of one field value. The trailing
                // negative number is the API error code handed to CPBusinessRule.
                this.BusinessRules.AddRule(new ValidateTimeEntryValue(null, string.Empty, -544));
                this.BusinessRules.AddRule(new ValidateTimeEntry(null, string.Empty, -513));
                this.BusinessRules.AddRule(new ValidateMaxHoursPerDay(null, string.Empty, -543));

                //Validate if ResourceId is valid.
                this.BusinessRules.AddRule(new IsValidResourceId(null, string.Empty, -13));

                //Validate referent entities
                this.BusinessRules.AddRule(new ValidateReferentEntitiesRule(null, string.Empty, -13));

                //Validate use of feature.
                this.BusinessRules.AddRule(new ValidateFeature(null, string.Empty, -578));

                //Validate Adjusted Time Business Rule and Time Code Rules
                this.BusinessRules.AddRule(new ValidateCanAdjustTime(null, string.Empty, -583));

                //Payroll Lag Date Check
                this.BusinessRules.AddRule(new ValidatePayrollLagRule(null, "71613", string.Empty, -564));

                //Billing Cutoff Date Check
                this.BusinessRules.AddRule(new ValidateCutoffDateRule(StartTimeProperty, "71615", string.Empty, -559));

                //Code Details Check
                this.BusinessRules.AddRule(new ValidateCodeDetailsRule(TimeCode1Property, "", string.Empty, -506));
                // One instance of the same rule class is attached to each of the three time-code
                // properties. The rule derives the code name from the property it is attached to,
                // so each instance checks only its own code.
                this.BusinessRules.AddRule(new ValidateCodeDetailsRule(TimeCode2Property, "", string.Empty, -507));
                this.BusinessRules.AddRule(new ValidateCodeDetailsRule(TimeCode3Property, "", string.Empty, -508));

                //Federal Audit Check
                this.BusinessRules.AddRule(new ValidateFedAuditRule(RequestIdProperty, "94667", string.Empty, -1517));
                // The fed-audit rule is attached to RequestId, Description and Comments.
                // PropertyHasChanged re-runs it across these three, so editing one of them
                // re-validates the other two.
                this.BusinessRules.AddRule(new ValidateFedAuditRule(DescriptionProperty, "94667", string.Empty, -1517));
                // Comments uses a different page-content id and error code from the other two
                // fed-audit registrations, so its message differs.
                this.BusinessRules.AddRule(new ValidateFedAuditRule(CommentsProperty, "93422", string.Empty, -512));


                // Option Values Existence
                this.BusinessRules.AddRule(new ValidateCodeOptionsValuesRule(null, string.Empty, string.Empty, -2206));
            }
        }

        /// <summary>
        /// CSLA calls this after a property value is set. In CSLA the base call checks the changed
        /// property's own rules; the switch below then adds cross-checks.
        /// </summary>
        protected override void PropertyHasChanged(IPropertyInfo property)
        {
            base.PropertyHasChanged(property);

            // Each of RequestId, Description and Comments re-checks the other two, because the
            // fed-audit result for each depends on the request and the text fields together. Any
            // other property name adds no extra checks. Example: setting RequestId to a fed-audit
            // request makes an empty Description fail immediately, without Description itself
            // being touched.
            switch (property.Name)
            {
                case "RequestId":
                    this.BusinessRules.CheckRules(DescriptionProperty);
                    this.BusinessRules.CheckRules(CommentsProperty);
                    break;
                case "Description":
                    this.BusinessRules.CheckRules(RequestIdProperty);
                    this.BusinessRules.CheckRules(CommentsProperty);
                    break;
                case "Comments":
                    this.BusinessRules.CheckRules(DescriptionProperty);
                    this.BusinessRules.CheckRules(RequestIdProperty);
                    break;
            }
        }

        /// <summary>
        /// Business rule executes falied asserts.
        /// </summary>
        internal class ValidateTimeEntryValue : CPBusinessRule
        {
            /// <summary>
            /// Constructor for the rule.
            /// </summary>
            /// <param name="primaryProperty">Primary property that the rule executes on.</param>
            /// <param name="fieldCaption">Field caption for the property.</param>
            /// <param name="apiErrorCode">API error code, if applicable.</param>
            public ValidateTimeEntryValue(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode) : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode) { }

            /// <summary>
            /// Applies only to new, non-adjustment entries that have a resource. An error is added
            /// when both the regular and overtime quantities are zero in the resource's time unit;
            /// null counts as zero. The message names the start date and, when a request is set,
            /// the task name. Unit codes other than "D" and "H" add nothing.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                RequestTimeEntity timeSheet = (RequestTimeEntity)context.Target;

                if (timeSheet.IsNew && timeSheet.ResourceID != null && timeSheet.ResourceID != Guid.Empty && timeSheet.AdjustmentStatus != true)
                {
                    // The two message strings are fetched only when the entry qualifies for the
                    // check.
                    PageContentNameValueList pc = PageContentNameValueList.GetStrings("62100", "62095");
                    string errorMessage = string.Empty;
                    // The unit is looked up for the entry's resource, not for the logged-in user.
                    // It decides whether the day (PNDD) or hour (PNDH) quantities are tested.
                    string planningInDaysUnit = PlanningInDays.UserUnitType(timeSheet.ResourceID.Value, "TIM", timeSheet.ExternalClient);
                    switch (planningInDaysUnit)
                    {
                        case "D":
                            {
                                if ((timeSheet.PNDDRegularTime ?? 0) == 0 && (timeSheet.PNDDOverTime ?? 0) == 0)
                                {
                                    // errorMessage here carries the task name that is inserted
                                    // into the message, not the message itself. It stays empty
                                    // when RequestId or its Id is null, and the message then shows
                                    // an empty task slot.
                                    errorMessage = timeSheet.RequestId?.Id == null ? errorMessage : TimesheetCommand.GetTaskName(timeSheet.RequestId.Id.Value).OutputField;
                                    // Example: unit "D", PNDDRegularTime null and PNDDOverTime 0.
                                    // Both count as 0, so an error is added with StartTime's short
                                    // date string.
                                    context.AddErrorResult(pc.GetPageContentValue("62100", timeSheet.StartTime.Date.ToShortDateString(), errorMessage));
                                }
                            }
                            break;
                        case "H":
                            {
                                if ((timeSheet.PNDHRegularTime ?? 0) == 0 && (timeSheet.PNDHOverTime ?? 0) == 0)
                                {
                                    // Same lookup as the day branch; only the page-content id
                                    // differs.
                                    errorMessage = timeSheet.RequestId?.Id == null ? errorMessage : TimesheetCommand.GetTaskName(timeSheet.RequestId.Id.Value).OutputField;
                                    context.AddErrorResult(pc.GetPageContentValue("62095", timeSheet.StartTime.Date.ToShortDateString(), errorMessage));
                                }
                            }
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Validates total hours for the day. Total can not be greater than MaxTimePerDayForResource
        /// </summary>
        private class ValidateMaxHoursPerDay : CPBusinessRule
        {
            public ValidateMaxHoursPerDay(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode) : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode) { }

            /// <summary>
            /// Adds the entry's own regular and overtime quantities to the total the resource has
            /// already booked for the day, then compares the sum with the resource's daily maximum.
            /// The date, resource, this entry's RequestTimeId and the external-client flag are all
            /// passed to the total query.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                RequestTimeEntity requestTimeSheet = (RequestTimeEntity)context.Target;

                // Without a resource there is nothing to total, so the rule passes.
                if (requestTimeSheet.ResourceID == null || requestTimeSheet.ResourceID == Guid.Empty)
                    return;

                // The resource's workgroup is needed for the maximum lookup below.
                ResourceInformation resourceInfo = ResourceInformation.GetResourceInformation(requestTimeSheet.ResourceID.Value, null);

                decimal resourceTotalHours = TimesheetCommand.GetResourceTotalHoursForDay(requestTimeSheet.StartTime, requestTimeSheet.ResourceID.Value, requestTimeSheet.RequestTimeId, requestTimeSheet.ExternalClient).OutputDecimal;
                // The daily maximum depends on both the workgroup and the resource.
                decimal maxTimePerDay = TimesheetCommand.MaxTimePerDayForTimeSheetResource(resourceInfo.WorkgroupId, requestTimeSheet.ResourceID.Value, requestTimeSheet.ExternalClient).OutputDecimal;

                PageContentNameValueList pc = PageContentNameValueList.GetStrings("61262", "62065");

                // The unit chooses which pair of quantities is added to the day total.
                string planningInDaysUnit = PlanningInDays.UserUnitType(requestTimeSheet.ResourceID.Value, "TIM", requestTimeSheet.ExternalClient);
                switch (planningInDaysUnit)
                {
                    case "D":
                        {
                            // Example: PNDDRegularTime 1, PNDDOverTime null, resourceTotalHours
                            // 6.5, maxTimePerDay 8 gives 1 + 0 + 6.5 = 7.5, which is not above 8,
                            // so there is no error. With a regular value of 2 the sum is 8.5 and
                            // the error shows "8". A sum exactly equal to the maximum passes,
                            // because the test is strictly greater than.
                            if (((requestTimeSheet.PNDDRegularTime ?? 0) + (requestTimeSheet.PNDDOverTime ?? 0) + resourceTotalHours) > maxTimePerDay)
                            {
                                context.AddErrorResult(pc.GetPageContentValue("62065", maxTimePerDay.ToString()));
                            }
                        }
                        break;
                    case "H":
                        {
                            // Same comparison using the hour quantities; the message uses
                            // page-content id 61262 instead of 62065.
                            if (((requestTimeSheet.PNDHRegularTime ?? 0) + (requestTimeSheet.PNDHOverTime ?? 0) + resourceTotalHours) > maxTimePerDay)
                            {
                                context.AddErrorResult(pc.GetPageContentValue("61262", maxTimePerDay.ToString()));
                            }
                        }
                        break;
                }
            }
        }

        /// <summary>
        /// Validates the Cut-Off date for the Request's EngagementId.
        /// </summary>
        private class ValidateCutoffDateRule : CPBusinessRule
        {
            /// <summary>
            /// Only the two-argument constructor uses this id. The four-argument form, which
            /// AddRules uses, takes the id from its caller.
            /// </summary>
            private const string DEFAULT_PAGECONTENTID = "71615";

            public ValidateCutoffDateRule(IPropertyInfo primaryProperty, string fieldCaption)
                : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, -9)
            {
                // Declaring the primary property as an input makes CSLA supply its value to
                // Execute through context.InputPropertyValues.
                this.InputProperties = new List<IPropertyInfo>
	                {
		                primaryProperty
	                };
            }

            public ValidateCutoffDateRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
                this.InputProperties = new List<IPropertyInfo>
	                {
		                primaryProperty
	                };
            }

            /// <summary>
            /// Compares the entry's date with the cut-off dates of the billing office that owns the
            /// request. The rule is skipped when there is no resource, when there is no request id,
            /// or when the logged-in user has feature "PPP".
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                RequestTimeEntity timeSheet = (RequestTimeEntity)context.Target;

                // The feature check decides whether the cut-off test applies at all: when it
                // returns true, the rule adds nothing.
                if (timeSheet.ResourceID != null && timeSheet.ResourceID != Guid.Empty &&
                    timeSheet.RequestId != null && timeSheet.RequestId.Id.HasValue &&
                    !CPFeatures.CheckFeature(ApplicationContext.GlobalContext["LoggedInUser"].ToString()
                    , "PPP", false, true))
                {
                    string errorMessage = string.Empty;
                    string hasStartDateRecordId = string.Empty;
                    string hasEndDateRecordId = string.Empty;
                    string hasBetweenStartEndDate = string.Empty;
                    // StartTime.Date yields a DateTime, and the second Date drops the time of day,
                    // so only the calendar day is checked.
                    DateTime dateToCheck = timeSheet.StartTime.Date.Date;

                    // The billing office is found from the request, and the cut-off check then
                    // returns one string. That string is split on "|1||" with empty parts removed.
                    // The code reads parts 0 to 2, so a result with fewer than three parts throws
                    // IndexOutOfRangeException.
                    string[] cutoffDatesAttributes = TimesheetCommand.CheckCutoffDates(TimesheetCommand.GetBillingOfficeIdByRequest(new Guid(timeSheet.RequestId.Id.ToString())).OutputGuid,
                        timeSheet.ResourceID.Value, "T", dateToCheck).CutOffDatesArray.Split(new string[] { "|1||" }, StringSplitOptions.RemoveEmptyEntries);

                    hasStartDateRecordId = cutoffDatesAttributes[0].ToString();
                    hasEndDateRecordId = cutoffDatesAttributes[1].ToString();
                    hasBetweenStartEndDate = cutoffDatesAttributes[2].ToString(); ;

                    bool result = true;
                    // && binds tighter than ||, so a new entry fails when the first flag is "0"
                    // and an existing entry fails when the second flag is "0". Example: IsNew true
                    // with parts "0", "1", "1" sets result to false and adds the error.
                    if (timeSheet.IsNew && hasStartDateRecordId == "0" || !timeSheet.IsNew && hasEndDateRecordId == "0")
                        result = false;
                    if (!result)
                    {
                        // The message comes from the rule's own page-content id (71615 as
                        // registered in AddRules) and is attached to the primary property, so it
                        // shows against StartTime.
                        errorMessage = PageContentNameValueList.GetStrings(this.PageContentId).GetPageContentValue(this.PageContentId);
                        context.AddErrorResult(this.PrimaryProperty, errorMessage);
                    }
                }
                
            }
        }

        /// <summary>
        ///     Validates that all required timecodes for the Request's EngagementId
        ///     have been provided.
        /// </summary>
        private class ValidateCodeDetailsRule : CPBusinessRule
        {
            private const string DEFAULT_PAGECONTENTID = "71616";

            public ValidateCodeDetailsRule(IPropertyInfo primaryProperty, string fieldCaption)
                : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, -9)
            {
                this.InputProperties = new List<IPropertyInfo>
	                {
		                primaryProperty
	                };
            }

            public ValidateCodeDetailsRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
                this.InputProperties = new List<IPropertyInfo>
	                {
		                primaryProperty
	                };
            }

            /// <summary>
            /// Validates one time-code property against two flags configured for that code. If the
            /// first flag is "1", an empty value fails. If that check passed and the second flag is
            /// "1", any difference from the original value fails. Only one error is added, and it
            /// is chosen by the code name.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                RequestTimeEntity requestTime = (RequestTimeEntity)context.Target;

                string errorMessage = string.Empty;
                // The default original is the empty-Guid string, so an entry without
                // OriginalValues is compared as if it had no original code.
                string originalFieldValue = Guid.Empty.ToString();
                // Reads the attached time-code value as text. An empty string and the empty-Guid
                // string both count as "not supplied" below.
                string PrimaryPropertyValue = context.InputPropertyValues[PrimaryProperty].ToString();
                // Drops the last two characters of the property name. For a name such as
                // "TimeCode1Id" this gives "TimeCode1", which serves as the key for
                // GetCodeDetails, the switches below and the OriginalValues dictionary.
                string primaryPropName = this.PrimaryProperty.Name.Substring(0, this.PrimaryProperty.Name.Length - 2);
                // The flags come back as one "|1||"-delimited string. Part 0 is the required flag
                // and part 1 is the change flag; fewer than two parts would throw
                // IndexOutOfRangeException.
                string[] codeDetailsAttributes = TimesheetCommand.GetCodeDetails(primaryPropName.ToString()).CodeDetailsArray.Split(new string[] { "|1||" }, StringSplitOptions.RemoveEmptyEntries);
                string requiredCode = codeDetailsAttributes[0].ToString();
                string editableCode = codeDetailsAttributes[1].ToString();
                bool result = true;

                // Example: required flag "1" and a value equal to the empty-Guid string set result
                // to false, and the message id is picked from the code name.
                if (requiredCode == "1")
                {
                    if (PrimaryPropertyValue.Length == 0 || PrimaryPropertyValue == Guid.Empty.ToString())
                    {
                        result = false;
                        // Lower-casing lets "timecode1" to "timecode3" match whatever the case of
                        // the derived name. Any other name gets the default id.
                        switch (primaryPropName.ToLower())
                        {
                            case "timecode1":
                                errorMessage = DEFAULT_PAGECONTENTID;
                                break;
                            case "timecode2":
                                errorMessage = "71618";
                                break;
                            case "timecode3":
                                errorMessage = "71620";
                                break;
                            default:
                                errorMessage = DEFAULT_PAGECONTENTID;
                                break;
                        }
                    }
                }
                // Reached only when the required check passed. Blank values are normalised to the
                // empty-Guid string so that they compare equal to a missing original.
                if (result && editableCode == "1")
                {
                    PrimaryPropertyValue = !string.IsNullOrWhiteSpace(PrimaryPropertyValue) ? PrimaryPropertyValue : Guid.Empty.ToString();

                    if (requestTime.OriginalValues != null)
                        originalFieldValue = (((Dictionary<string, IDataField>)requestTime.OriginalValues)[primaryPropName].Value ?? Guid.Empty).ToString();

                    // The comparison is ordinal and ignores case, so Guid strings that differ only
                    // in letter case count as equal. Example: an uppercase and a lowercase form of
                    // the same Guid pass, while a different code sets result to false.
                    if (string.Compare(PrimaryPropertyValue, originalFieldValue, StringComparison.OrdinalIgnoreCase) != 0)
                    {
                        result = false;
                        // Unlike the switch above, this one is case-sensitive. A derived name
                        // whose case differs from "TimeCode1" to "TimeCode3" therefore falls
                        // through to the default id.
                        switch (primaryPropName)
                        {
                            case "TimeCode1":
                                errorMessage = "71617";
                                break;
                            case "TimeCode2":
                                errorMessage = "71619";
                                break;
                            case "TimeCode3":
                                errorMessage = "71621";
                                break;
                            default:
                                errorMessage = "71617";
                                break;
                        }
                    }
                }

                if (!result)
                {
                    // At this point errorMessage holds a page-content id rather than text; it is
                    // resolved to the message here.
                    string error = PageContentNameValueList.GetStrings(errorMessage).GetPageContentValue(errorMessage);
                    context.AddErrorResult(this.PrimaryProperty, error);
                }
            }
        }

        /// <summary>
        /// Validates if comments/description is filled out for Fedaudit request
        /// This rule fires in 2 instances:
        /// 1. When request ID changes: Original is equal to current. That means there is no change or no unsaved change in Comments or Description
        /// 2. Save: Original does't equal to current. That means text is changed for comments
        /// </summary>
        private class ValidateFedAuditRule : CPBusinessRule
        {
            private const string DEFAULT_PAGECONTENTID = "94667";

            public ValidateFedAuditRule(IPropertyInfo primaryProperty, string fieldCaption)
                : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, -9)
            {
                this.InputProperties = new List<IPropertyInfo>
	                {
		                primaryProperty
	                };
            }

            public ValidateFedAuditRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {
                this.InputProperties = new List<IPropertyInfo>
	                {
		                primaryProperty
	                };
            }

            /// <summary>
            /// Applies only when RequestId holds a non-empty stored value and that request is
            /// marked fed-audit. In that case an empty Description always fails. Empty Comments
            /// fail only for saved entries whose combined adjustment approval status is non-blank
            /// and not "RAS". For any other primary property name the condition is false, and
            /// nothing is added.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                RequestTimeEntity requestTime = (RequestTimeEntity)context.Target;
                // Check rule only if requestId is valid
                if (requestTime.RequestId != null)
                {
                    // The value comes from the InputProperties set in the constructor.
                    string InputPropertyValue = context.InputPropertyValues[PrimaryProperty].ToString();
                    // The stored value must be non-empty text and not the empty Guid before it is
                    // cast to Guid for the fed-audit lookup.
                    if (requestTime.RequestId.DBValue.ToString().Length > 0 && !Utility.IsEmptyGuid(requestTime.RequestId.DBValue.ToString()))
                    {
                        // One database check per rule run decides whether the request is
                        // fed-audit.
                        bool isFedAuditRequestTime = TimesheetCommand.IsFedAuditRequestTime((Guid)requestTime.RequestId.DBValue).OutputBoolean;
                        if (isFedAuditRequestTime)
                        {
                            string overallAdjApprovalStatus;

                            // Example: AdjustmentStatus true with AdjustedApprovalStatus "R" gives
                            // "RAS", and true with any other status gives "AS". AdjustmentStatus
                            // false or null passes AdjustedApprovalStatus through unchanged, which
                            // may be null.
                            overallAdjApprovalStatus = requestTime.AdjustmentStatus == true ? requestTime.AdjustedApprovalStatus == "R" ? "RAS" : "AS" : requestTime.AdjustedApprovalStatus;

                            // The property-name comparisons ignore case. Example: Comments "",
                            // IsNew false and status "AS" add an error. The same case with status
                            // "RAS", or with a null status, adds none.
                            if ((string.Compare(PrimaryProperty.Name.ToString(), "Comments", true) == 0 && InputPropertyValue.Length == 0 && !requestTime.IsNew &&
                                !string.IsNullOrWhiteSpace(overallAdjApprovalStatus) && overallAdjApprovalStatus != "RAS")
                                || (string.Compare(PrimaryProperty.Name.ToString(), "Description", true) == 0 && InputPropertyValue.Length == 0))
                            {
                                // The message uses the id passed at construction, so Comments and
                                // the other two properties can show different texts.
                                string error = PageContentNameValueList.GetStrings(this.PageContentId).GetPageContentValue(this.PageContentId);
                                context.AddErrorResult(this.PrimaryProperty, error);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        ///     Validates that the RequestId / ResourceId referent data is valid.
        /// </summary>
        private class ValidateReferentEntitiesRule : CPBusinessRule
        {
            public ValidateReferentEntitiesRule(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            {
            }
            /// <summary>
            /// Skipped for external clients and when no resource is set. With a request id, it asks
            /// TimesheetCommand whether that request and resource form a valid pair for request
            /// time and adds an error when the pair is not found. Without a request id, it reports
            /// RequestId as missing.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                RequestTimeEntity requestTimeSheet = (RequestTimeEntity)context.Target;

                if (requestTimeSheet.ExternalClient == true || requestTimeSheet.ResourceID == null || requestTimeSheet.ResourceID == Guid.Empty)
                    return;

                // These page-content ids are integers, unlike the string ids used elsewhere. The
                // extra arguments below fill placeholders in the messages.
                PageContentNameValueList pc = PageContentNameValueList.GetStrings(56831, 56832);

                if (requestTimeSheet.RequestId?.Id != null)
                {
                    // Found false means the request/resource pair was not located.
                    if (!TimesheetCommand.ValidateReferentEntities(TimesheetCommand.TimeType.RequestTime, requestTimeSheet.RequestId.Id.Value, requestTimeSheet.ResourceID.Value).Found)
                        context.AddErrorResult(pc.GetPageContentValue(56831, "RequestId", "ResourceId"));
                }
                else
                    context.AddErrorResult(pc.GetPageContentValue(56832, "RequestId"));
            }
        }


        /// <summary>
        ///     Validates if Resource ID sent to RTS is valid or not. If not valid then it is likely ID of permission group not the resource.
        /// </summary>
        private class IsValidResourceId : CPBusinessRule
        {
            public IsValidResourceId(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            {
            }
            /// <summary>
            /// Fails on a null or empty-Guid ResourceID and uses fixed English text instead of page
            /// content.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                RequestTimeEntity requestTimeSheet = (RequestTimeEntity)context.Target;

                // The other resource-dependent rules in this class skip themselves when ResourceID
                // is missing, so this is the rule that reports it.
                if (requestTimeSheet.ResourceID == null || requestTimeSheet.ResourceID == Guid.Empty)
                    context.AddErrorResult("ResourceId is not valid.");
            }
        }


        /// <summary>
        ///     Validates if loggedin user has access to perform time entry.
        /// </summary>
        private class ValidateFeature : CPBusinessRule
        {
            public ValidateFeature(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            {
            }
            /// <summary>
            /// Runs only for internal callers, not external clients. It asks the database for an
            /// access result code for this entry and maps three known codes to messages; any other
            /// code adds nothing.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                RequestTimeEntity requestTimeSheet = (RequestTimeEntity)context.Target;

                if (requestTimeSheet.ExternalClient)
                    return;

                PageContentNameValueList pc = PageContentNameValueList.GetStrings(56833, 56834, 56835);

                // IsNew is passed so the access check can tell creation from editing.
                // ExternalClient is always false at this point because of the early return above.
                int outputErr = TimesheetCommand.AccessCheckTime(requestTimeSheet.RequestTimeId, TimesheetCommand.TimeType.RequestTime, requestTimeSheet.ExternalClient, requestTimeSheet.IsNew).OutputNumeric;
                switch (outputErr)
                {
                    case -578:       // No permissions or not authorized
                        context.AddErrorResult(pc.GetPageContentValue(56833));
                        break;
                    case -18:       // Time Entry Exists in Invoice
                        context.AddErrorResult(pc.GetPageContentValue(56834));
                        break;
                    case -10:       // Approver has Request Line Work Approved
                        context.AddErrorResult(pc.GetPageContentValue(56835));
                        break;
                }
            }
        }


        /// <summary>
        ///     Validates if the task-time can be saved as an adjustment.
        /// </summary>
        private class ValidateCanAdjustTime : CPBusinessRule
        {
            public ValidateCanAdjustTime(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            {
            }
            /// <summary>
            /// Applies only to internal adjustments with NegativeTimeStatus "P". Three independent
            /// checks can each add an error: PreventAdjustment, the "AT" feature for the logged-in
            /// user, and TimesheetCommand.CanAdjustTime.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                RequestTimeEntity requestTimeSheet = (RequestTimeEntity)context.Target;

                if (requestTimeSheet.ExternalClient == true || requestTimeSheet.ResourceID == null || requestTimeSheet.ResourceID == Guid.Empty)
                    return;

                // A non-adjustment entry, or an adjustment with any other NegativeTimeStatus,
                // passes without any database calls.
                if (requestTimeSheet.AdjustmentStatus != true || requestTimeSheet.NegativeTimeStatus != "P")
                    return;
                PageContentNameValueList pc = PageContentNameValueList.GetStrings(56837, 78293);

                // PreventAdjustment is loaded during fetch. The by-id query computes it from the
                // invoice status and the billing-office setting.
                if (requestTimeSheet.PreventAdjustment)
                    context.AddErrorResult(pc.GetPageContentValue(78293));

                if (CPFeatures.CheckFeature(ApplicationContext.GlobalContext["LoggedInUser"].ToString()
                    , "AT", false, true) == false)
                {
                    context.AddErrorResult(pc.GetPageContentValue(56837));
                }

                // Checked even when the errors above were already added. The last two checks share
                // message 56837, so if both fail the same text appears twice.
                if (!TimesheetCommand.CanAdjustTime(requestTimeSheet.RequestTimeId, TimesheetCommand.TimeType.RequestTime).Found)
                    context.AddErrorResult(pc.GetPageContentValue(56837));
            }
        }


        /// <summary>
        ///     Validates if the time can be submitted for approval.
        ///     Check Certified and Editable flags.
        /// </summary>
        private class ValidateTimeEntry : CPBusinessRule
        {
            public ValidateTimeEntry(IPropertyInfo primaryProperty, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, string.Empty, fieldCaption, apiErrorCode)
            {
            }
            /// <summary>
            /// Applies only to saved, internal entries that have a resource; new entries are
            /// skipped.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                RequestTimeEntity requestTimeSheet = (RequestTimeEntity)context.Target;

                if (requestTimeSheet.ExternalClient == true || requestTimeSheet.ResourceID == null || requestTimeSheet.ResourceID == Guid.Empty || requestTimeSheet.IsNew)
                    return;

                // A non-adjustment entry fails when it is certified or not editable. A null
                // Editable counts as not editable, because the test is != true. Adjustments skip
                // this check.
                if (requestTimeSheet.AdjustmentStatus != true && (requestTimeSheet.Certified == true || requestTimeSheet.Editable != true))
                {
                    PageContentNameValueList pc = PageContentNameValueList.GetStrings("56838");
                    context.AddErrorResult(pc.GetPageContentValue("56838"));
                }
            }
        }


        /// <summary>
        ///     Validates the requestline Payroll Date against the attached resource's Pay Cycle details.
        /// </summary>
        private class ValidatePayrollLagRule : CPBusinessRule
        {
            private const string DEFAULT_PAGECONTENTID = "71613";
            public ValidatePayrollLagRule(IPropertyInfo primaryProperty, string fieldCaption)
                : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, -9)
            {
            }
            public ValidatePayrollLagRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode)
                : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode)
            {

            }
            /// <summary>
            /// Setting ByPassLagDayCheck skips the rule entirely. It also passes when no resource
            /// is set.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                RequestTimeEntity requestTime = (RequestTimeEntity)context.Target;

                if (requestTime.ByPassLagDayCheck)
                    return;

                if (requestTime.ResourceID == null || requestTime.ResourceID == Guid.Empty)
                    return;

                // Only the calendar day of StartTime takes part in the comparison.
                DateTime dateToCheck = requestTime.StartTime.Date.Date;

                ResourceInformation objResourceInfo = ResourceInformation.GetResourceInformation(requestTime.ResourceID.Value, null);

                // TimesheetCommand.AdjustPayroll derives the payroll date from the resource's
                // first payroll date, payroll cycle and lag days; only its date part is kept.
                DateTime adjustedPayrollDate = TimesheetCommand.AdjustPayroll(requestTime.ResourceID.Value, objResourceInfo.FirstPayroll,
                objResourceInfo.PayrollCycle, objResourceInfo.PayrollLagDays).OutputDate.Date;

                // Entries on or before the adjusted payroll date fail. Example: with an adjusted
                // date of the 15th, a StartTime on the 15th makes Compare return 0 and adds the
                // error. A StartTime on the 16th returns 1 and passes.
                if (DateTime.Compare(dateToCheck, adjustedPayrollDate) <= 0)
                {
                    // The message uses the page-content id given at construction. AddRules passes
                    // "71613", which is not among the ids loaded in AddBusinessRules, so it is
                    // fetched here.
                    PageContentNameValueList pc = PageContentNameValueList.GetStrings(this.PageContentId);
                    context.AddErrorResult(pc.GetPageContentValue(this.PageContentId));
                }
            }
        }

        /// <summary>
        /// Validates that option values supplied for code fields exist.
        /// </summary>
        private class ValidateCodeOptionsValuesRule : CPBusinessRule
        {
            private const string DEFAULT_PAGECONTENTID = "71616";

            public ValidateCodeOptionsValuesRule(IPropertyInfo primaryProperty, string fieldCaption) : base(primaryProperty, DEFAULT_PAGECONTENTID, fieldCaption, -9)
            {
                this.InputProperties = new List<IPropertyInfo>() { primaryProperty };
            }

            /// <summary>
            /// This constructor does not set InputProperties. Execute reads the three time codes
            /// directly from the target.
            /// </summary>
            public ValidateCodeOptionsValuesRule(IPropertyInfo primaryProperty, string pageContentId, string fieldCaption, int apiErrorCode) : base(primaryProperty, pageContentId, fieldCaption, apiErrorCode) { }

            /// <summary>
            /// Each non-empty code id is checked against the options of its own code name, and each
            /// unknown id adds its own error naming the id. Example: a valid TimeCode1, an unknown
            /// TimeCode2 and an empty TimeCode3 produce exactly one error, for Time code 2.
            /// </summary>
            protected override void Execute(IRuleContext context)
            {
                var requestTime = (RequestTimeEntity)context.Target;

                // When all three codes are empty there is nothing to look up, so no database calls
                // are made.
                if (requestTime.TimeCode1Id.EmptyIdIsNull && requestTime.TimeCode2Id.EmptyIdIsNull && requestTime.TimeCode3Id.EmptyIdIsNull)
                    return;

                // code 1
                var timeCode1Id = requestTime.TimeCode1Id.Id == null ? Guid.Empty : requestTime.TimeCode1Id.Id.Value;
                if (timeCode1Id != Guid.Empty && !TimesheetCommand.ValidateCodeOptionsValues("TimeCode1", timeCode1Id).Found)
                {
                    context.AddErrorResult($"Invalid field option '{timeCode1Id}' supplied for: [Time code 1].");
                }

                // code 2
                var timeCode2Id = requestTime.TimeCode2Id.Id == null ? Guid.Empty : requestTime.TimeCode2Id.Id.Value;
                if (timeCode2Id != Guid.Empty && !TimesheetCommand.ValidateCodeOptionsValues("TimeCode2", timeCode2Id).Found)
                {
                    context.AddErrorResult($"Invalid field option '{timeCode2Id}' supplied for: [Time code 2].");
                }

                // code 3
                var timeCode3Id = requestTime.TimeCode3Id.Id == null ? Guid.Empty : requestTime.TimeCode3Id.Id.Value;
                if (timeCode3Id != Guid.Empty && !TimesheetCommand.ValidateCodeOptionsValues("TimeCode3", timeCode3Id).Found)
                {
                    context.AddErrorResult($"Invalid field option '{timeCode3Id}' supplied for: [Time code 3].");
                }
            }
        }
        #endregion

        #region Factory Methods

        /// <summary>
        /// Factory method. Creates a new <see cref="RequestTimeEntity"/> collection.
        /// </summary>
        /// <returns>A reference to the created <see cref="RequestTimeEntity"/> object.</returns>
        public static RequestTimeEntity NewRequestTime()
        {
            // A new random Guid goes through the criteria; DataPortal_Create loads it into
            // RequestTimeId and then runs all rules on the new object.
            return DataPortal.Create<RequestTimeEntity>(new SingleCriteria<RequestTimeEntity, Guid>(Guid.NewGuid()));
        }

        /// <summary>
        /// Factory method. Creates a new <see cref="RequestTimeEntity"/> collection.
        /// </summary>
        /// <param name="newRequestTimeEntityId"> new request time id</param>
        /// <returns>A reference to the created <see cref="RequestTimeEntity"/> object.</returns>
        public static RequestTimeEntity NewRequestTime(Guid newRequestTimeEntityId)
        {
            // Same as the overload above, but the caller chooses the id that DataPortal_Create
            // loads into RequestTimeId.
            return DataPortal.Create<RequestTimeEntity>(new SingleCriteria<RequestTimeEntity, Guid>(newRequestTimeEntityId));
        }

        /// <summary>
        /// Factory method. Loads a <see cref="RequestTimeEntity" /> object from the SafeDataReader.
        /// </summary>
        /// <param name="reader">The SafeDataReader to use.</param>
        /// <returns>A reference to the fetched <see cref="RequestTimeEntity" /> object.</returns>
        internal static RequestTimeEntity GetItem(CPSafeDataReader reader)
        {
            // Delegates with rule checking left on.
            return GetItem(reader, false);
        }

        /// <summary>
        /// Factory method. Loads a <see cref="RequestTimeEntity" /> object from the SafeDataReader.
        /// </summary>
        /// <param name="reader">The SafeDataReader to use.</param>
        /// <param name="suppressRuleCheck">Flag to set variable that skips running rules.</param>
        /// <returns>A reference to the fetched <see cref="RequestTimeEntity" /> object.</returns>
        internal static RequestTimeEntity GetItem(CPSafeDataReader reader, bool suppressRuleCheck = false)
        {
            // FetchChild makes CSLA call Child_Fetch(reader, suppressRuleCheck) and mark the
            // result as a child object, which is then saved through its parent.
            return DataPortal.FetchChild<RequestTimeEntity>(reader, suppressRuleCheck);
        }

        /// <summary>
        /// Factory method. Loads a <see cref="RequestTimeEntity"/> object.
        /// </summary>
        /// <param name="requestId">The Request ID parameter.</param>
        /// <returns>A reference to the fetched <see cref="RequestTimeEntity"/> object.</returns>
        public static RequestTimeEntity GetRequestTimeDefaults(Guid requestId)
        {
            // Returns a new object carrying only the engagement work defaults for the request. It
            // throws RecordNotFoundException when the query finds no complete defaults row.
            return DataPortal.Fetch<RequestTimeEntity>(new CriteriaGetRequestTimeDefaults(requestId));
        }

        /// <summary>
        /// Factory method. Loads a <see cref="RequestTimeEntity"/> object.
        /// </summary>
        /// <param name="requesttimeid">The Request ID parameter.</param>
        /// <returns>A reference to the fetched <see cref="RequestTimeEntity"/> object.</returns>
        public static RequestTimeEntity GetRequestTimeById(Guid requesttimeid)
        {
            // Loads one non-adjustment entry by its id through inline SQL. It throws
            // RecordNotFoundException when no row matches.
            return DataPortal.Fetch<RequestTimeEntity>(new CriteriaGetRequestTimeById(requesttimeid));
        }

        #endregion

        #region Criteria


        /// <summary>
        /// Used by DataPortal_Fetch.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetRequestTimeDefaults : CPCriteriaBase<CriteriaGetRequestTimeDefaults>
        {
            /// <summary>
            /// Request ID
            /// </summary>
            internal Guid RequestId
            {
                // ReadProperty and LoadProperty use this criteria class's own Guid
                // RequestIdProperty, declared below, which hides the entity's IdentityField
                // property of the same name.
                get { return ReadProperty(RequestIdProperty); }
                set { LoadProperty(RequestIdProperty, value); }
            }

            internal CriteriaGetRequestTimeDefaults()
            { /* Required by child classes. */ }

            internal CriteriaGetRequestTimeDefaults(Guid requestId)
            {
                this.RequestId = requestId;
            }

            #region Public Static PropertyInfo Fields

            /// <summary>
            /// RequestId
            /// </summary>
            public static readonly PropertyInfo<Guid> RequestIdProperty = RegisterProperty<Guid>(c => c.RequestId);

            #endregion
        }



        /// <summary>
        /// Used by DataPortal_Fetch.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaGetRequestTimeById : CPCriteriaBase<CriteriaGetRequestTimeById>
        {
            /// <summary>
            /// RequestTime Id
            /// </summary>
            internal Guid RequestTimeId
            {
                // Backed by the criteria class's own RequestTimeIdProperty, not the entity's.
                get { return ReadProperty(RequestTimeIdProperty); }
                set { LoadProperty(RequestTimeIdProperty, value); }
            }

            internal CriteriaGetRequestTimeById()
            { /* Required by child classes. */ }

            internal CriteriaGetRequestTimeById(Guid requesttimeId)
            {
                this.RequestTimeId = requesttimeId;
            }

            #region Public Static PropertyInfo Fields
            /// <summary>
            /// RequestTimeId
            /// </summary>
            public static readonly PropertyInfo<Guid> RequestTimeIdProperty = RegisterProperty<Guid>(c => c.RequestTimeId);

            #endregion
        }
        #endregion

        #region Constructor

        /// <summary>
        ///  Initializes a new instance of the <see cref="RequestTimeEntity"/> class.
        /// </summary>
        public RequestTimeEntity()
            : base()
        {
            // Turns off CSLA's IEditableObject handling, so BeginEdit, CancelEdit and EndEdit
            // calls made through that interface by data binding do not add or undo edit levels on
            // this object.
            this.DisableIEditableObject = true;
        }
        #endregion


        /// <summary>
        /// Explicit ITime member: the parent id reported to ITime consumers is this entry's own
        /// RequestTimeId.
        /// </summary>
        Guid ITime.ParentId
        {
            get { return GetProperty(RequestTimeIdProperty); }
        }

        #region Lookups

        #region MetaData Display Properties

        #region PND Properties



        /// <summary>
        /// Fetch fills this from the logged-in user's unit type, whereas the rules look up the unit
        /// of the entry's resource. The two can differ when one user books time for another
        /// resource.
        /// </summary>
        public string PNDUnitType
        {
            get { return GetProperty(PNDUnitTypeProperty); }
            set { SetProperty(PNDUnitTypeProperty, value); }
        }

        #endregion

        /// <summary>
        /// RequestId
        /// </summary>
        public IdentityField<Guid?> RequestId
        {
            get { return GetProperty(RequestIdProperty); }
            set { SetProperty(RequestIdProperty, value); }
        }

        /// <summary>
        /// RequestTimeId
        /// </summary>
        public Guid RequestTimeId
        {
            get { return GetProperty(RequestTimeIdProperty); }
            set { SetProperty(RequestTimeIdProperty, value); }
        }

        /// <summary>
        /// TimeZone
        /// </summary>
        public string TimeZone
        {
            get { return GetProperty(TimeZoneProperty); }
            set { SetProperty(TimeZoneProperty, value); }
        }

        #endregion

        /// <summary>
        /// RequestType
        /// </summary>
        public string RequestType
        {
            get { return GetProperty(RequestTypeProperty); }
            set { SetProperty(RequestTypeProperty, value); }
        }


        /// <summary>
        /// ProductName
        /// </summary>
        public string ProductName
        {
            get { return GetProperty(ProductNameProperty); }
            set { SetProperty(ProductNameProperty, value); }
        }

        /// <summary>
        /// RequestDescription
        /// </summary>
        public string RequestDescription
        {
            get { return GetProperty(RequestDescriptionProperty); }
            set { SetProperty(RequestDescriptionProperty, value); }
        }

        /// <summary>
        /// RequestTypeId
        /// </summary>
        public string RequestTypeId
        {
            get { return GetProperty(RequestTypeIdProperty); }
            set { SetProperty(RequestTypeIdProperty, value); }
        }

        /// <summary>
        /// RequestStatusId
        /// </summary>
        public string RequestStatusId
        {
            get { return GetProperty(RequestStatusIdProperty); }
            set { SetProperty(RequestStatusIdProperty, value); }
        }

        /// <summary>
        /// ReqAvail
        /// </summary>
        public int? ReqAvail
        {
            get { return GetProperty(ReqAvailProperty); }
            set { SetProperty(ReqAvailProperty, value); }
        }

        /// <summary>
        /// CanBookTime
        /// </summary>
        public bool? CanBookTime
        {
            get { return GetProperty(CanBookTimeProperty); }
            set { SetProperty(CanBookTimeProperty, value); }
        }

        /// <summary>
        /// InvoiceStatus
        /// </summary>
        public int InvoiceStatus
        {
            get { return GetProperty(InvoiceStatusProperty); }
            set { SetProperty(InvoiceStatusProperty, value); }
        }



        #region Resource
        /// <summary>
        /// ResourceName
        /// </summary>
        public string ResourceName
        {
            get
            {
                return GetProperty(ResourceNameProperty);
            }
            set
            {
                SetProperty(ResourceNameProperty, value);
            }
        }

        /// <summary>
        /// ResourceAltName
        /// </summary>
        public string ResourceAltName
        {
            get
            {
                return GetProperty(ResourceAltNameProperty);
            }
            set
            {
                SetProperty(ResourceAltNameProperty, value);
            }
        }
        #endregion

        #region CreatedBy
        /// <summary>
        /// CreatedByName
        /// </summary>
        public string CreatedByName
        {
            get
            {
                return GetProperty(CreatedByNameProperty);
            }
            set
            {
                SetProperty(CreatedByNameProperty, value);
            }
        }

        /// <summary>
        /// CreatedByAltName
        /// </summary>
        public string CreatedByAltName
        {
            get
            {
                return GetProperty(CreatedByAltNameProperty);
            }
            set
            {
                SetProperty(CreatedByAltNameProperty, value);
            }
        }
        #endregion

        #region UpdatedBy
        /// <summary>
        /// UpdatedByName
        /// </summary>
        public string UpdatedByName
        {
            get
            {
                return GetProperty(UpdatedByNameProperty);
            }
            set
            {
                SetProperty(UpdatedByNameProperty, value);
            }
        }

        /// <summary>
        /// UpdatedByAltName
        /// </summary>
        public string UpdatedByAltName
        {
            get
            {
                return GetProperty(UpdatedByAltNameProperty);
            }
            set
            {
                SetProperty(UpdatedByAltNameProperty, value);
            }
        }
        #endregion

        /// <summary>
        /// BookedByName
        /// </summary>
        public string BookedByName
        {
            get
            {
                return GetProperty(BookedByNameProperty);
            }
            set
            {
                SetProperty(BookedByNameProperty, value);
            }
        }

        /// <summary>
        /// BookedByAltName
        /// </summary>
        public string BookedByAltName
        {
            get
            {
                return GetProperty(BookedByAltNameProperty);
            }
            set
            {
                SetProperty(BookedByAltNameProperty, value);
            }
        }

        /// <summary>
        /// TimeZoneDesc
        /// </summary>
        public string TimeZoneDesc
        {
            get
            {
                return GetProperty(TimeZoneDescProperty);
            }
            set
            {
                SetProperty(TimeZoneDescProperty, value);
            }
        }
        #endregion

        /// <summary>
        /// Set to true to by-pass the payroll lag day check.
        /// </summary>
        public bool ByPassLagDayCheck
        {
            get
            {
                return GetProperty(ByPassLagDayCheckProperty);
            }
            set
            {
                SetProperty(ByPassLagDayCheckProperty, value);
            }
        }

        /// <summary>
        /// Initializes the 'Lookup' lists.
        /// </summary>
        protected void InitializeLists()
        {

        }

        #region Data Access

        #region Create

        /// <summary>
        /// Creation path when a parent creates this object as a child. Identity fields are
        /// initialised, property tracking starts from the defaults, and then all rules run.
        /// </summary>
        protected void Child_Create(SingleCriteria<RequestTimeEntity, TimesheetEntity> criteria)
        {
            this.InitializeIdentityFields();
            InitializeLists();
            SetupPropertyTracking();

            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Root creation path. All rules run at the end, so required values that are still missing
        /// show as broken on the new object.
        /// </summary>
        protected void DataPortal_Create(SingleCriteria<RequestTimeEntity, Guid> criteria)
        {
            this.InitializeIdentityFields();
            InitializeLists();

            // RequestTimeId is loaded before SetupPropertyTracking, so the tracked starting state
            // already contains the id.
            LoadProperty(RequestTimeIdProperty, criteria.Value);

            SetupPropertyTracking();

            BusinessRules.CheckRules();
        }


        #endregion

        #region Fetch

        protected void Child_Fetch(CPSafeDataReader reader)
        {
            Child_Fetch(reader, false);
        }

        /// <summary>
        /// Order matters. Identity fields are initialised before Fetch overwrites them with reader
        /// values, and SetupPropertyTracking runs after Fetch so tracking starts from the loaded
        /// values.
        /// </summary>
        protected void Child_Fetch(CPSafeDataReader reader, bool suppressRuleCheck = false)
        {
            this.InitializeIdentityFields();
            InitializeLists();
            Fetch(reader);
            SetupPropertyTracking();
            // With suppressRuleCheck true, the object keeps no rule results and avoids the
            // database calls several rules make.
            if (suppressRuleCheck) return;
            BusinessRules.CheckRules();
        }

        /// <summary>
        /// Copies one reader row into properties with LoadProperty, which in CSLA neither runs
        /// rules nor marks the object dirty. Every column named here must exist in the reader the
        /// parent supplies.
        /// </summary>
        private void Fetch(CPSafeDataReader reader)
        {
            // The adjustment reject reason is read first so that a placeholder value can be
            // replaced before it is loaded.
            string sTempAdjRejectReason = reader.GetString("AdjRejectReason");
                        
            //If data is byte code get text from page-content and place it in the the textbox for display.
            if (string.Compare(sTempAdjRejectReason, "PC_99999|", StringComparison.OrdinalIgnoreCase) == 0)
                sTempAdjRejectReason = PageContentNameValueList.GetStrings("78294").GetPageContentValue("78294");
                        
            // The adjustment approval status loaded here feeds the combined status used by the
            // fed-audit rule.
            this.LoadProperty(AdjustedApprovalStatusProperty, reader.GetString("AdjApprovalStatus"));
            this.LoadProperty(AdjustedRejectReasonProperty, sTempAdjRejectReason);
            this.LoadProperty(AdjustedDescriptionProperty, reader.GetString("AdjDescription"));

            LoadProperty(CustomerIdProperty, reader.GetNullableIdentityField("CustomerID", "Cname", "CAlternateName"));
            LoadProperty(RequestIdProperty, reader.GetNullableIdentityField("RequestId", "RequestNum"));
            LoadProperty(RequestTimeIdProperty, reader.GetGuid("RequestTimeId"));
            LoadProperty(EditableProperty, reader.GetNullableBoolean("Editable"));
            LoadProperty(CertifiedProperty, reader.GetNullableBoolean("Certified"));
            // Hour and day quantities are loaded separately, exactly as supplied. Unlike the by-id
            // query, nothing is summed with adjusted values.
            LoadProperty(PNDHRegularTimeProperty, reader.GetNullableDecimal("RegularHours"));
            LoadProperty(PNDHOvertimeProperty, reader.GetNullableDecimal("OvertimeHours"));
            LoadProperty(PNDDRegularTimeProperty, reader.GetNullableDecimal("RegularDays"));
            LoadProperty(PNDDOverTimeProperty, reader.GetNullableDecimal("Overtimedays"));
            LoadProperty(ApprovalStatusProperty, reader.GetString("ApprovalStatus"));
            LoadProperty(StartTimeProperty, reader.GetSmartDate("StartTime"));
            LoadProperty(SubmittedForApprovalProperty, reader.GetNullableBoolean("SubmittedForApproval"));

            LoadProperty(RejectReasonProperty, reader.GetString("RejectReason"));
            LoadProperty(AdjustmentTimeParentProperty, reader.GetNullableGuid("AdjustmentTimeParent"));
            LoadProperty(AdjustmentStatusProperty, reader.GetNullableBoolean("AdjustmentStatus"));
            LoadProperty(AdjustmentTimeStatusProperty, reader.GetString("AdjustmentTimeStatus"));
            LoadProperty(DescriptionProperty, reader.GetString("Description"));
            LoadProperty(TimeCode1Property, reader.GetNullableIdentityField("Timecode1", "Code1Description"));
            LoadProperty(TimeCode2Property, reader.GetNullableIdentityField("Timecode2", "Code2Description"));
            LoadProperty(TimeCode3Property, reader.GetNullableIdentityField("Timecode3", "Code3Description"));
            LoadProperty(TimeZoneProperty, reader.GetString("Timezone"));

            LoadProperty(WorkLocationGroupIdProperty, reader.GetNullableIdentityField("WorkLocationGroupId", "WlgName"));
            LoadProperty(WorkLocationIdProperty, reader.GetNullableIdentityField("WorklocationId", "WlName"));
            LoadProperty(WorkcodeCategoryIdProperty, reader.GetNullableIdentityField("WorkcodeCategoryId", "WccName"));
            LoadProperty(WorkCodeIdProperty, reader.GetNullableIdentityField("WorkcodeId", "WcName"));

            LoadProperty(AllowTaLocOverrideProperty, reader.GetNullableBoolean("AllowTaLocOverride"));
            LoadProperty(AllowTaWorkcodeOverrideProperty, reader.GetNullableBoolean("AllowTaWorkcodeOverride"));
            LoadProperty(FedAuditProperty, reader.GetNullableBoolean("FedAudit"));
            LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));

            LoadProperty(EngagementIdProperty, reader.GetNullableIdentityField("EngagementID", "Ename", "EAlternateName"));

            LoadProperty(RequestTypeProperty, reader.GetString("ReqType"));
            LoadProperty(ProductNameProperty, reader.GetString("ProductName"));
            LoadProperty(RequestDescriptionProperty, reader.GetString("ReqDesc"));
            LoadProperty(BillingOfficeIdProperty, reader.GetNullableGuid("BillingOfficeId"));
            LoadProperty(CutoffDateProperty, reader.GetSmartDate("CutoffDate"));
            LoadProperty(RequestTypeIdProperty, reader.GetString("RequestTypeId"));
            LoadProperty(RequestStatusIdProperty, reader.GetString("RequestStatusId"));
            LoadProperty(ReqAvailProperty, reader.GetNullableInt32("ReqAvail"));
            LoadProperty(CanBookTimeProperty, reader.GetNullableBoolean("CanBookTime"));
            LoadProperty(BookedByIDProperty, reader.GetNullableGuid("BookedByResourceId"));

            // ResourceID drives most rules, so a null here makes those rules skip themselves, and
            // IsValidResourceId reports the missing resource.
            LoadProperty(ResourceIDProperty, reader.GetNullableGuid("Resourceid"));

            LoadProperty(DefaultTaskProperty, reader.GetBoolean("DefaultTask"));
            LoadProperty(AdjustRegularHoursProperty, reader.GetNullableDecimal("Adjustedregularhours"));
            LoadProperty(AdjustOvertimeHoursProperty, reader.GetNullableDecimal("AdjustedOvertimeHours"));
            LoadProperty(AdjustRegularDaysProperty, reader.GetNullableDecimal("AdjustedRegularDay"));
            LoadProperty(AdjustOvertimeDaysProperty, reader.GetNullableDecimal("AdjustedOvertimeDay"));
            LoadProperty(ProjectIdProperty, reader.GetNullableIdentityField("ProjectId", "ProjectName"));
            LoadProperty(ConversionToDayProperty, reader.GetNullableDecimal("ConversionToDay"));
            LoadProperty(CreatedByProperty, reader.GetNullableGuid("CreatedBy"));
            LoadProperty(CreatedByNameProperty, reader.GetString("CreatedByName"));
            LoadProperty(CreatedByAltNameProperty, reader.GetString("CreatedByAltName"));
            LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
            LoadProperty(UpdatedByProperty, reader.GetNullableGuid("UpdatedBy"));
            LoadProperty(UpdatedByNameProperty, reader.GetString("UpdatedByName"));
            LoadProperty(UpdatedByAltNameProperty, reader.GetString("UpdatedByAltName"));
            LoadProperty(TimeZoneDescProperty, reader.GetString("TimeZoneDesc"));
            // PreventAdjustment is read as a non-nullable boolean, so the reader must supply a
            // value for it.
            LoadProperty(PreventAdjustmentProperty, reader.GetBoolean("PreventAdjustment"));

            // The logged-in user is read from GlobalContext, and its text must be a Guid or the
            // Guid constructor throws FormatException.
            LoadProperty(PNDUnitTypeProperty, PlanningInDays.UserUnitType(new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString()), "TIM"));
        }

        /// <summary>
        /// Fills defaults for a new entry from the request's engagement work defaults. Only the
        /// first row returned is used.
        /// </summary>
        protected void DataPortal_Fetch(CriteriaGetRequestTimeDefaults criteria)
        {
            Guid resourceId;
            Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder selectCommand = new StringBuilder();

            selectCommand.Append("SELECT EWD.WorkLocationGroupID, EWD.WorkLocationID, EWD.WorkCodeCategoryID, EWD.WorkCodeID, ");
            selectCommand.Append("    WLG.Name As WLGName, WL.Name As WLName, WCC.Name As WCCName, WC.Name As WCName, ");
            selectCommand.Append("    EWD.AllowRequestTimeLocOverride AS AllowTALocOverride, EWD.AllowRequestTimeWorkOverride AS AllowTAWorkCodeOverride, ");
            selectCommand.Append("    E.BillingOfficeId, E.FedAudit ");

            selectCommand.Append("FROM Request R  WITH (NOLOCK) ");
            // Every join here is an inner join, so a request without a defaults row, or without
            // any of the four named lookups, returns nothing.
            selectCommand.Append("    INNER JOIN EngagementWorkDefaults EWD  WITH (NOLOCK) ON R.EngagementId = EWD.EngagementId ");
            selectCommand.Append("    INNER JOIN Engagement E WITH (NOLOCK) ON R.EngagementId = E.EngagementId ");
            selectCommand.Append("    INNER JOIN WorkLocationGroups WLG  WITH (NOLOCK) ON WLG.WorkLocationGroupID = EWD.WorkLocationGroupID ");
            selectCommand.Append("    INNER JOIN WorkLocations WL  WITH (NOLOCK) ON WL.WorkLocationID = EWD.WorkLocationID ");
            selectCommand.Append("    INNER JOIN WorkCodeCategories WCC  WITH (NOLOCK) ON WCC.WorkCodeCategoryID = EWD.WorkCodeCategoryID ");
            selectCommand.Append("    INNER JOIN WorkCodes WC  WITH (NOLOCK) ON WC.WorkCodeID = EWD.WorkCodeID ");
            // The request id is bound as a parameter rather than written into the SQL text.
            selectCommand.Append("WHERE R.requestId=@requestId");


            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, selectCommand.ToString()))
            {
                db.AddInParameter(cmd, "@requestId", DbType.Guid, criteria.RequestId);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    // No row leads to RecordNotFoundException in the else branch.
                    if (reader.Read())
                    {
                        LoadProperty(WorkLocationGroupIdProperty, reader.GetNullableIdentityField("WorkLocationGroupId", "WLGName"));
                        LoadProperty(WorkLocationIdProperty, reader.GetNullableIdentityField("WorklocationId", "WLName"));
                        LoadProperty(WorkcodeCategoryIdProperty, reader.GetNullableIdentityField("WorkcodeCategoryId", "WCCName"));
                        LoadProperty(WorkCodeIdProperty, reader.GetNullableIdentityField("WorkcodeId", "WCName"));

                        LoadProperty(AllowTaLocOverrideProperty, reader.GetNullableBoolean("AllowTaLocOverride"));
                        LoadProperty(AllowTaWorkcodeOverrideProperty, reader.GetNullableBoolean("AllowTaWorkcodeOverride"));
                        LoadProperty(FedAuditProperty, reader.GetNullableBoolean("FedAudit"));
                        LoadProperty(BillingOfficeIdProperty, reader.GetNullableGuid("BillingOfficeId"));
                        // Unit type and day conversion come from the logged-in user, because this
                        // method loads no resource onto the entry.
                        resourceId = new Guid(ApplicationContext.GlobalContext["LoggedInUser"].ToString());
                        LoadProperty(PNDUnitTypeProperty, PlanningInDays.UserUnitType(resourceId, "TIM"));
                        LoadProperty(ConversionToDayProperty, PlanningInDays.GetConversionToDay(resourceId));

                    }
                    else
                        throw new RecordNotFoundException();
                }
            }
        }

        /// <summary>
        /// Used by the TimeEntryDatagridExt page.
        /// The FetchRequestTime stored procedure was too slow.
        /// The FetchRequestTimeById stored procedure is a simpler version implemented in the Middle-Ware.
        /// Use when Business objects are no longer used.
        /// </summary>
        /// <param name="criteria"></param>
        protected void DataPortal_Fetch(CriteriaGetRequestTimeById criteria)
        {
            // Loads one entry by id with inline SQL and the same placeholder handling as Fetch,
            // plus the resolved names of the people involved.
            Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase db = CPUtilities.CreateDatabase();
            StringBuilder selectStmt = new StringBuilder();
            // The leading semicolon ends any preceding statement so that WITH starts the CTE. The
            // CTE gathers the non-null adjustment parents of invoiced rows (InvoiceStatus 1) that
            // have this id.
            selectStmt.Append(";WITH CTE (AdjustmentTimeParent) ");
            selectStmt.Append("  AS (SELECT DISTINCT AdjustmentTimeParent ");
            selectStmt.Append("      FROM	RequestTime WITH (NOLOCK) ");
            selectStmt.Append("      WHERE	RequestTimeId = @requesttimeid ");
            selectStmt.Append("        AND InvoiceStatus = 1 ");
            selectStmt.Append("        AND AdjustmentTimeParent IS NOT NULL ");
            selectStmt.Append("      ) ");
            selectStmt.Append("SELECT DISTINCT c.customerid 'CustomerID', ");
            selectStmt.Append("                c.name 'Cname', ");
            selectStmt.Append("                c.alternatename 'CAlternateName', ");
            selectStmt.Append("                r.requestnum, ");
            selectStmt.Append("                r.requestid, ");
            selectStmt.Append("                r.requesttype 'Requesttypeid', ");
            selectStmt.Append("                r.requeststatus 'Requeststatusid', ");
            // T-SQL SUBSTRING counts position 0 toward the length, so ReqDesc holds at most the
            // first 99 characters.
            selectStmt.Append("                Substring(r.[Description],0,100) 'ReqDesc', ");
            selectStmt.Append("                e.engagementid 'EngagementID', ");
            selectStmt.Append("                e.name 'Ename', ");
            selectStmt.Append("                e.alternatename 'EAlternateName', ");
            selectStmt.Append("                e.fedaudit, ");
            selectStmt.Append("                e.billingofficeid, ");
            selectStmt.Append("                rt.requesttimeid, ");
            selectStmt.Append("                rt.editable, ");
            selectStmt.Append("                rt.certified, ");
            // Stored hours plus adjusted hours, with nulls as 0. Example: regular 6 and adjusted 2
            // give RegularHours 8, which loads into PNDHRegularTime.
            selectStmt.Append("                Isnull(rt.regularhours,0) ");
            selectStmt.Append("                  + Isnull(rt.adjustedregularhours,0) 'RegularHours', ");
            selectStmt.Append("                rt.approvalstatus, ");
            selectStmt.Append("                Isnull(rt.overtimehours,0) ");
            selectStmt.Append("                  + Isnull(rt.adjustedovertimehours,0) 'Overtimehours', ");
            selectStmt.Append("                rt.starttime, ");
            selectStmt.Append("                rt.rejectreason, ");
            selectStmt.Append("                rt.adjustmenttimeparent, ");
            selectStmt.Append("                rt.adjustmentstatus, ");
            selectStmt.Append("                rt.adjustmenttimestatus, ");
            selectStmt.Append("                rt.[Description] 'Description', ");
            selectStmt.Append("                rt.timecode1, ");
            selectStmt.Append("                (SELECT x.[Description] "); //TimeCode1Name
            selectStmt.Append("                 FROM   codedetail x WITH (NOLOCK) ");
            selectStmt.Append("                 WHERE  x.codedetail = rt.timecode1) 'Code1description', ");
            selectStmt.Append("                rt.timecode2, ");
            selectStmt.Append("                (SELECT x.[Description] "); //TimeCode2Name
            selectStmt.Append("                 FROM   codedetail x WITH (NOLOCK) ");
            selectStmt.Append("                 WHERE  x.codedetail = rt.timecode2) 'Code2description', ");
            selectStmt.Append("                rt.timecode3, ");
            selectStmt.Append("                (SELECT x.[Description] "); //TimeCode3Name
            selectStmt.Append("                 FROM   codedetail x WITH (NOLOCK) ");
            selectStmt.Append("                 WHERE  x.codedetail = rt.timecode3) 'Code3description', ");
            selectStmt.Append("                rt.timezone, ");
            selectStmt.Append("                rt.createdon, ");
            selectStmt.Append("                rt.worklocationgroupid, ");
            selectStmt.Append("                rt.worklocationid, ");
            selectStmt.Append("                rt.workcodecategoryid, ");
            selectStmt.Append("                rt.workcodeid, ");
            selectStmt.Append("                wlg.name 'Wlgname', ");
            selectStmt.Append("                wl.name 'Wlname', ");
            selectStmt.Append("                wcc.name 'Wccname', ");
            selectStmt.Append("                wc.name 'Wcname', ");
            selectStmt.Append("                rt.bookedbyresourceid, ");
            selectStmt.Append("                rt.adjustedregularhours, ");
            selectStmt.Append("                rt.adjustedovertimehours, ");
            selectStmt.Append("                rt.resourceid, ");
            selectStmt.Append("                bookedby.name bookedbyname, ");
            selectStmt.Append("                bookedby.alternatename bookedbyaltname, ");
            selectStmt.Append("                res.name resourcename, ");
            selectStmt.Append("                res.alternatename resourcealtname, ");
            selectStmt.Append("                rt.createdby, ");
            selectStmt.Append("                createdby.name createdbyname, ");
            selectStmt.Append("                createdby.alternatename createdbyaltname, ");
            selectStmt.Append("                rt.updatedon, ");
            selectStmt.Append("                rt.updatedby, ");
            selectStmt.Append("                updatedby.name updatedbyname, ");
            selectStmt.Append("                updatedby.alternatename updatedbyaltname, ");
            selectStmt.Append("                rt.createdby, ");
            selectStmt.Append("                tz.exchdescription timezonedesc, ");
            // PreventAdjustment is 1 only when the entry is invoiced (InvoiceStatus 1) and its
            // billing office has PreventTimeAdjustment equal to 0x01. ValidateCanAdjustTime reads
            // this flag.
            selectStmt.Append("                CASE WHEN rt.InvoiceStatus = 1 AND boid.PreventTimeAdjustment = 0x01 ");
            selectStmt.Append("                     THEN CAST(1 AS BIT) ");
            selectStmt.Append("                     ELSE CAST(0 AS BIT) ");
            selectStmt.Append("                END PreventAdjustment ");
            selectStmt.Append("FROM   customer c WITH (NOLOCK) ");
            selectStmt.Append("       INNER JOIN request r WITH (NOLOCK) ");
            selectStmt.Append("         ON c.customerid = r.customerid ");
            selectStmt.Append("       INNER JOIN requesttime rt WITH (NOLOCK) ");
            selectStmt.Append("         ON r.requestid = rt.requestid ");
            // This join condition keeps only rows that are not adjustments. Asking for an
            // adjustment row's id therefore finds nothing, and the fetch throws
            // RecordNotFoundException.
            selectStmt.Append("            AND rt.adjustmenttimeparent IS NULL ");
            selectStmt.Append("       INNER JOIN engagementworkdefaults ewd WITH (NOLOCK) ");
            selectStmt.Append("         ON r.engagementid = ewd.engagementid ");
            selectStmt.Append("       INNER JOIN engagement e WITH (NOLOCK) ");
            selectStmt.Append("         ON e.engagementid = r.engagementid ");
            selectStmt.Append("       INNER JOIN worklocationgroups wlg WITH (NOLOCK) ");
            selectStmt.Append("         ON wlg.worklocationgroupid = rt.worklocationgroupid ");
            selectStmt.Append("       INNER JOIN worklocations wl WITH (NOLOCK) ");
            selectStmt.Append("         ON wl.worklocationid = rt.worklocationid ");
            selectStmt.Append("       INNER JOIN workcodecategories wcc WITH (NOLOCK) ");
            selectStmt.Append("         ON wcc.workcodecategoryid = rt.workcodecategoryid ");
            selectStmt.Append("       INNER JOIN workcodes wc WITH (NOLOCK) ");
            selectStmt.Append("         ON wc.workcodeid = rt.workcodeid ");
            selectStmt.Append("       INNER JOIN requesttype rtype WITH (NOLOCK) ");
            selectStmt.Append("         ON r.requesttype = rtype.code ");
            // The inner joins on the work lookups, request type and billing-office invoice
            // defaults mean a missing row in any of them also produces no result.
            selectStmt.Append("       INNER JOIN BillingOfficeInvoiceDefaults boid WITH (NOLOCK) ");
            selectStmt.Append("         ON boid.BillingOfficeId = e.BillingOfficeId ");
            selectStmt.Append("       LEFT OUTER JOIN CTE ");
            selectStmt.Append("         ON ISNULL(rt.AdjustmentTimeParent, rt.RequestTimeId) = CTE.AdjustmentTimeParent ");
            // Left joins: a missing person or time-zone row leaves the name columns null instead
            // of dropping the entry.
            selectStmt.Append("       LEFT OUTER JOIN resources bookedby WITH (NOLOCK) ");
            selectStmt.Append("         ON rt.bookedbyresourceid = bookedby.resourceid ");
            selectStmt.Append("       LEFT OUTER JOIN resources res WITH (NOLOCK) ");
            selectStmt.Append("         ON rt.resourceid = res.resourceid ");
            selectStmt.Append("       LEFT OUTER JOIN resources createdby WITH (NOLOCK) ");
            selectStmt.Append("         ON rt.createdby = createdby.resourceid ");
            selectStmt.Append("       LEFT OUTER JOIN resources updatedby WITH (NOLOCK) ");
            selectStmt.Append("         ON rt.updatedby = updatedby.resourceid ");
            selectStmt.Append("       LEFT OUTER JOIN timezone tz WITH (NOLOCK) ");
            selectStmt.Append("         ON tz.code = rt.timezone ");
            selectStmt.Append("WHERE  rt.requesttimeid = @requesttimeid");


            using (DbCommand cmd = CPUtilities.GetSqlStringCommand(db, selectStmt.ToString()))
            {
                db.AddInParameter(cmd, "@requesttimeid", DbType.Guid, criteria.RequestTimeId);

                using (CPSafeDataReader reader = new CPSafeDataReader(db.ExecuteReader(cmd)))
                {
                    // Only the first row is used; DISTINCT in the query collapses duplicate rows.
                    if (reader.Read())
                    {
                        string rejectReason;

                        // Same placeholder substitution as in Fetch, applied here to the entry's
                        // own reject reason.
                        rejectReason = reader.GetString("rejectreason");

                        //If data is byte code get text from page-content and place it in the the textbox for display.
                        if (string.Compare(rejectReason, "PC_99999|", StringComparison.OrdinalIgnoreCase) == 0)
                            rejectReason = PageContentNameValueList.GetStrings("78294").GetPageContentValue("78294");


                        LoadProperty(CustomerIdProperty, reader.GetNullableIdentityField("CustomerID", "Cname", "CAlternateName"));
                        LoadProperty(RequestIdProperty, reader.GetNullableIdentityField("RequestId", "RequestNum"));
                        LoadProperty(RequestTimeIdProperty, reader.GetGuid("RequestTimeId"));
                        LoadProperty(EditableProperty, reader.GetNullableBoolean("Editable"));
                        LoadProperty(CertifiedProperty, reader.GetNullableBoolean("Certified"));
                        // The PNDH quantities here already include adjusted hours from the query.
                        // The adjusted hours are also loaded separately below.
                        LoadProperty(PNDHRegularTimeProperty, reader.GetNullableDecimal("RegularHours"));
                        LoadProperty(PNDHOvertimeProperty, reader.GetNullableDecimal("OvertimeHours"));
                        LoadProperty(ApprovalStatusProperty, reader.GetString("ApprovalStatus"));
                        LoadProperty(StartTimeProperty, reader.GetSmartDate("StartTime"));
                        LoadProperty(RejectReasonProperty, rejectReason);
                        LoadProperty(AdjustmentTimeParentProperty, reader.GetNullableGuid("AdjustmentTimeParent"));
                        LoadProperty(AdjustmentStatusProperty, reader.GetNullableBoolean("AdjustmentStatus"));
                        LoadProperty(AdjustmentTimeStatusProperty, reader.GetString("AdjustmentTimeStatus"));
                        LoadProperty(DescriptionProperty, reader.GetString("Description"));
                        LoadProperty(TimeCode1Property, reader.GetNullableIdentityField("Timecode1", "Code1Description"));
                        LoadProperty(TimeCode2Property, reader.GetNullableIdentityField("Timecode2", "Code2Description"));
                        LoadProperty(TimeCode3Property, reader.GetNullableIdentityField("Timecode3", "Code3Description"));
                        LoadProperty(TimeZoneProperty, reader.GetString("Timezone"));

                        LoadProperty(WorkLocationGroupIdProperty, reader.GetNullableIdentityField("WorkLocationGroupId", "WlgName"));
                        LoadProperty(WorkLocationIdProperty, reader.GetNullableIdentityField("WorklocationId", "WlName"));
                        LoadProperty(WorkcodeCategoryIdProperty, reader.GetNullableIdentityField("WorkcodeCategoryId", "WccName"));
                        LoadProperty(WorkCodeIdProperty, reader.GetNullableIdentityField("WorkcodeId", "WcName"));

                        LoadProperty(FedAuditProperty, reader.GetNullableBoolean("FedAudit"));
                        LoadProperty(CreatedOnProperty, reader.GetSmartDate("CreatedOn"));

                        LoadProperty(EngagementIdProperty, reader.GetNullableIdentityField("EngagementID", "Ename", "EAlternateName"));

                        LoadProperty(RequestDescriptionProperty, reader.GetString("ReqDesc"));
                        LoadProperty(BillingOfficeIdProperty, reader.GetNullableGuid("BillingOfficeId"));
                        LoadProperty(RequestStatusIdProperty, reader.GetString("RequestStatusId"));
                        LoadProperty(BookedByIDProperty, reader.GetNullableGuid("BookedByResourceId"));
                        LoadProperty(BookedByNameProperty, reader.GetString("BookedByName"));
                        LoadProperty(BookedByAltNameProperty, reader.GetString("BookedByAltName"));
                        LoadProperty(ResourceIDProperty, reader.GetNullableGuid("Resourceid"));
                        LoadProperty(ResourceNameProperty, reader.GetString("ResourceName"));
                        LoadProperty(ResourceAltNameProperty, reader.GetString("ResourceAltName"));
                        LoadProperty(UpdatedByAltNameProperty, reader.GetString("UpdatedByAltName"));
                        LoadProperty(AdjustRegularHoursProperty, reader.GetNullableDecimal("Adjustedregularhours"));
                        LoadProperty(AdjustOvertimeHoursProperty, reader.GetNullableDecimal("AdjustedOvertimeHours"));
                        LoadProperty(CreatedByProperty, reader.GetNullableGuid("CreatedBy"));
                        LoadProperty(CreatedByNameProperty, reader.GetString("CreatedByName"));
                        LoadProperty(CreatedByAltNameProperty, reader.GetString("CreatedByAltName"));
                        LoadProperty(UpdatedOnProperty, reader.GetSmartDate("UpdatedOn"));
                        LoadProperty(UpdatedByProperty, reader.GetNullableGuid("UpdatedBy"));
                        LoadProperty(UpdatedByNameProperty, reader.GetString("UpdatedByName"));
                        LoadProperty(UpdatedByAltNameProperty, reader.GetString("UpdatedByAltName"));
                        LoadProperty(TimeZoneDescProperty, reader.GetString("TimeZoneDesc"));
                        LoadProperty(PreventAdjustmentProperty, reader.GetBoolean("PreventAdjustment"));

                    }
                    else
                        throw new RecordNotFoundException();
                }
            }
        }


        #endregion

        #region Insert

        /// <summary>
        /// Insert path for a root entry. Quantities are normalised before saving: a normal entry
        /// has its days converted to hours, and an adjustment goes through SetAdjustmentTime(true).
        /// COM_AddRequestTime then runs on a connection opened here.
        /// </summary>
        protected override void DataPortal_Insert()
        {
            Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase db = CPUtilities.CreateDatabase();

            // AdjustmentStatus is nullable, so both null and false take the normal path.
            if (ReadProperty(AdjustmentStatusProperty) != true)
            {
                AdjustPlanningInDaysRegularTime();
            }
            else
            {
                // true tells SetAdjustmentTime to fill the main PNDH hour fields rather than the
                // adjusted-hour fields.
                SetAdjustmentTime(true);
            }

            using (SqlConnection connection = (SqlConnection)db.CreateConnection())
            {
                connection.Open();

                using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "COM_AddRequestTime"))
                {
                    cmd.Connection = connection;

                    // Identity fields pass their Id, which may be null. Only hour values (PNDH)
                    // are sent, which is why the conversion above must run first.
                    db.AddInParameter(cmd, "@RequestId", DbType.Guid, ReadProperty(RequestIdProperty).Id);
                    db.AddInParameter(cmd, "@ResourceId", DbType.Guid, ReadProperty(ResourceIDProperty));
                    db.AddInParameter(cmd, "@BookedByResourceId", DbType.Guid, ReadProperty(BookedByIDProperty));
                    db.AddInParameter(cmd, "@RequestTimeId", DbType.Guid, ReadProperty(RequestTimeIdProperty));
                    db.AddInParameter(cmd, "@StartTime", DbType.DateTime, ReadProperty(StartTimeProperty));
                    db.AddInParameter(cmd, "@RegHrs", DbType.Decimal, ReadProperty(PNDHRegularTimeProperty));
                    db.AddInParameter(cmd, "@OTHrs", DbType.Decimal, ReadProperty(PNDHOvertimeProperty));
                    db.AddInParameter(cmd, "@TimeCode1", DbType.Guid, ReadProperty(TimeCode1Property).Id);
                    db.AddInParameter(cmd, "@TimeCode2", DbType.Guid, ReadProperty(TimeCode2Property).Id);
                    db.AddInParameter(cmd, "@TimeCode3", DbType.Guid, ReadProperty(TimeCode3Property).Id);
                    db.AddInParameter(cmd, "@NegTimeParent", DbType.Guid, ReadProperty(NegativeTimeParentProperty));
                    db.AddInParameter(cmd, "@AdjTimeStatus", DbType.Boolean, ReadProperty(AdjustmentStatusProperty));
                    db.AddInParameter(cmd, "@NegTimeStatus", DbType.String, ReadProperty(NegativeTimeStatusProperty));
                    db.AddInParameter(cmd, "@TimeZone", DbType.String, ReadProperty(TimeZoneProperty));

                    db.AddInParameter(cmd, "@GroupId", DbType.Guid, ReadProperty(WorkLocationGroupIdProperty).Id);
                    db.AddInParameter(cmd, "@LocationId", DbType.Guid, ReadProperty(WorkLocationIdProperty).Id);
                    db.AddInParameter(cmd, "@CategoryId", DbType.Guid, ReadProperty(WorkcodeCategoryIdProperty).Id);
                    db.AddInParameter(cmd, "@CodeId", DbType.Guid, ReadProperty(WorkCodeIdProperty).Id);

                    db.AddInParameter(cmd, "@Description", DbType.String, ReadProperty(DescriptionProperty));
                    db.AddInParameter(cmd, "@ConvToDay", DbType.Decimal, ReadProperty(ConversionToDayProperty));

                    cmd.ExecuteNonQuery();
                }

                // Children are saved after the entry's own row, on the same open connection.
                FieldManager.UpdateChildren(connection);
            }

        }

        #endregion

        #region Update

        /// <summary>
        /// Update path used when a parent saves this child with its own connection; no connection
        /// is opened here. It applies the same normalisation as insert.
        /// </summary>
        protected void Child_Update(SqlConnection connection)
        {
            Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase db = CPUtilities.CreateDatabase();

            if (ReadProperty(AdjustmentStatusProperty) != true)
            {
                AdjustPlanningInDaysRegularTime();
            }
            else
            {
                // false makes SetAdjustmentTime write AdjustedRegularHours and
                // AdjustedOvertimeHours, which are sent as @AdjRegHrs and @AdjOTHrs below.
                SetAdjustmentTime(false);
            }

            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "COM_UpdateRequestTimeByTimeId"))
            {
                cmd.Connection = connection;

                db.AddInParameter(cmd, "@TimeId", DbType.Guid, ReadProperty(RequestTimeIdProperty));
                // The entry's ResourceID is sent as the updater.
                db.AddInParameter(cmd, "@UpdatedBy", DbType.Guid, ReadProperty(ResourceIDProperty));
                db.AddInParameter(cmd, "@RegHrs", DbType.Decimal, ReadProperty(PNDHRegularTimeProperty));
                db.AddInParameter(cmd, "@OTHrs", DbType.Decimal, ReadProperty(PNDHOvertimeProperty));

                db.AddInParameter(cmd, "@StartTime", DbType.DateTime, ReadProperty(StartTimeProperty));
                db.AddInParameter(cmd, "@Code1", DbType.Guid, ReadProperty(TimeCode1Property).Id);
                db.AddInParameter(cmd, "@Code2", DbType.Guid, ReadProperty(TimeCode2Property).Id);
                db.AddInParameter(cmd, "@Code3", DbType.Guid, ReadProperty(TimeCode3Property).Id);

                //for adjustments
                db.AddInParameter(cmd, "@AdjRegHrs", DbType.Decimal, ReadProperty(AdjustedRegularHoursProperty));
                db.AddInParameter(cmd, "@AdjOTHrs", DbType.Decimal, ReadProperty(AdjustedOvertimeHoursProperty));
                db.AddInParameter(cmd, "@AdjStatus", DbType.Boolean, ReadProperty(AdjustmentStatusProperty));
                db.AddInParameter(cmd, "@NegTimeStatus", DbType.String, ReadProperty(NegativeTimeStatusProperty));

                db.AddInParameter(cmd, "@TimeZone", DbType.String, ReadProperty(TimeZoneProperty));

                db.AddInParameter(cmd, "@GroupId", DbType.Guid, ReadProperty(WorkLocationGroupIdProperty).Id);
                db.AddInParameter(cmd, "@LocationId", DbType.Guid, ReadProperty(WorkLocationIdProperty).Id);
                db.AddInParameter(cmd, "@CategoryId", DbType.Guid, ReadProperty(WorkcodeCategoryIdProperty).Id);
                db.AddInParameter(cmd, "@CodeId", DbType.Guid, ReadProperty(WorkCodeIdProperty).Id);

                db.AddInParameter(cmd, "@Description", DbType.String, ReadProperty(DescriptionProperty));
                db.AddInParameter(cmd, "@ConvToDay", DbType.Decimal, ReadProperty(ConversionToDayProperty));

                cmd.ExecuteNonQuery();
            }

            // Example for a fed-audit entry: FedAudit true, regular 4 and no audit record yet
            // create and save an insert trace record, then an update trace record. With regular
            // and overtime both 0, only the update trace is created. A null hour value compares
            // false with > 0.
            if (ReadProperty(FedAuditProperty) == true)
            {
                if (ReadProperty(PNDHRegularTimeProperty) > 0 || ReadProperty(PNDHOvertimeProperty) > 0)
                {
                    if (!TimesheetCommand.TimeAuditExists(ReadProperty(RequestTimeIdProperty)).OutputBoolean)
                    {
                        CreateTraceHistoryRecordForInsert();
                        FieldManager.UpdateChildren(connection);
                    }
                }
                // Runs for every fed-audit entry, whatever the hours.
                CreateTraceHistoryRecordForUpdate();
            }

            // Saves child objects on the same connection after the entry's own row.
            FieldManager.UpdateChildren(connection);
        }

        #endregion

        #region Delete

        /// <summary>
        /// Deletes the entry's row by RequestTimeId on the caller's connection.
        /// </summary>
        protected void Child_DeleteSelf(SqlConnection connection)
        {
            Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase db = CPUtilities.CreateDatabase();
            using (DbCommand cmd = CPUtilities.GetStoredProcCommand(db, "DeleteRequestTimeByTimeId"))
            {
                cmd.Connection = connection;
                db.AddInParameter(cmd, "@RequestTimeId", DbType.Guid, ReadProperty(RequestTimeIdProperty));

                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Root delete by id. The id is loaded into this object so that Child_DeleteSelf can read
        /// it, and both the row delete and the child update share one connection opened here.
        /// </summary>
        protected void DataPortal_Delete(CriteriaDeleteRequest criteria)
        {
            LoadProperty(RequestTimeIdProperty, criteria.RequestTimeID);

            using (SqlConnection connection = (SqlConnection)CPUtilities.CreateDatabase().CreateConnection())
            {
                connection.Open();
                // The row is deleted before children are updated. The using block disposes the
                // connection even if Close is never reached.
                this.Child_DeleteSelf(connection);
                FieldManager.UpdateChildren(connection);
                connection.Close();
            }
        }

        /// <summary>
        /// Used by DataPortal_Delete.
        /// </summary>
        [Serializable()]
        protected internal class CriteriaDeleteRequest : CPCriteriaBase<CriteriaDeleteRequest>
        {
            #region Public Static PropertyInfo Fields
            /// <summary>
            /// RequestTimeId 
            /// </summary>
            public static readonly PropertyInfo<Guid> RequestTimeIDProperty = CriteriaBase<CriteriaDeleteRequest>.RegisterProperty<Guid>(c => c.RequestTimeID);

            #endregion
            internal Guid RequestTimeID
            {
                get
                {
                    return ReadProperty(RequestTimeIDProperty);
                }
                set
                {
                    LoadProperty(RequestTimeIDProperty, value);
                }
            }

            internal CriteriaDeleteRequest()
            { /* Required by child classes. */ }

            /// <summary>
            /// Initializes a new instance of the <see cref="CriteriaDeleteRequest"/> class.
            /// </summary>
            /// <param name="requestimeid">The requestime ID.</param>
            internal CriteriaDeleteRequest(Guid requestimeid)
            {
                this.RequestTimeID = requestimeid;
            }
        }
        #endregion
        #region private methods
        /// <summary>
        /// Refreshes ConversionToDay from the resource before any arithmetic, so hour values use
        /// the current factor. For a new adjustment it fills the PNDH hour fields: from the
        /// adjust-day or adjusted-hour fields when a NegativeTimeParent is set, otherwise from the
        /// PNDD day fields for day-unit resources. For an existing adjustment it fills
        /// AdjustedRegularHours and AdjustedOvertimeHours instead. Nothing changes when there is no
        /// resource.
        /// </summary>
        private void SetAdjustmentTime(bool isNewRecord)
        {
            // get the new conversion to day to not calc the wrong hours.
            if (ResourceID == null || ResourceID == Guid.Empty)
                return;
            decimal newConversionToDay = PlanningInDays.GetConversionToDay(ResourceID.Value);

            SetProperty(ConversionToDayProperty, newConversionToDay);

            if (isNewRecord == true)
            {
                // A non-empty NegativeTimeParent selects the adjust fields as the source.
                if (this.NegativeTimeParent != Guid.Empty)
                {
                    if (PlanningInDays.UserUnitType(ResourceID.Value, "TIM") == "D")
                    {
                        // Example: AdjustRegularDays 0.5 with a factor of 8 gives PNDHRegularTime
                        // 4. Null days count as 0.
                        SetProperty(PNDHRegularTimeProperty, (ReadProperty(AdjustRegularDaysProperty) ?? 0) * newConversionToDay);
                        SetProperty(PNDHOvertimeProperty, (ReadProperty(AdjustOvertimeDaysProperty) ?? 0) * newConversionToDay);
                    }
                    else
                    {
                        //Hours are the primary unit in use.
                        SetProperty(PNDHRegularTimeProperty, ReadProperty(AdjustedRegularHoursProperty) ?? 0);
                        // Hour-unit resources copy the adjusted hours directly, with null replaced
                        // by 0.
                        SetProperty(PNDHOvertimeProperty, ReadProperty(AdjustedOvertimeHoursProperty) ?? 0);
                    }
                }
                else
                {
                    /* If adjusting in Days, update the PND properties using the adjust day properties */
                    if (PlanningInDays.UserUnitType(ResourceID.Value, "TIM") == "D")
                    {

                        // Without a NegativeTimeParent, day-unit resources convert their entered
                        // days; hour-unit resources keep their PNDH values unchanged.
                        SetProperty(PNDHRegularTimeProperty, (ReadProperty(PNDDRegularTimeProperty) ?? 0) * newConversionToDay);
                        SetProperty(PNDHOvertimeProperty, (ReadProperty(PNDDOverTimeProperty) ?? 0) * newConversionToDay);

                    }
                }

            }
            else
            {
                if (PlanningInDays.UserUnitType(ResourceID.Value, "TIM") == "D")
                {

                    // Example: AdjustOvertimeDays null with a factor of 8 gives
                    // AdjustedOvertimeHours 0.
                    SetProperty(AdjustedRegularHoursProperty, (ReadProperty(AdjustRegularDaysProperty) ?? 0) * newConversionToDay);
                    SetProperty(AdjustedOvertimeHoursProperty, (ReadProperty(AdjustOvertimeDaysProperty) ?? 0) * newConversionToDay);
                }
                else
                {
                    // In the hour-unit branch the values are written back to themselves with nulls
                    // replaced by 0; for example, null becomes 0.
                    SetProperty(AdjustedRegularHoursProperty, (ReadProperty(AdjustedRegularHoursProperty) ?? 0));
                    SetProperty(AdjustedOvertimeHoursProperty, (ReadProperty(AdjustedOvertimeHoursProperty) ?? 0));
                }
            }
        }

        /// <summary>
        /// Conversion for non-adjustment entries: refresh ConversionToDay, then for day-unit
        /// resources overwrite the hour fields with days times the factor. Example: PNDDRegularTime
        /// 1.5, PNDDOverTime null and a factor of 8 give PNDHRegularTime 12 and PNDHOvertime 0.
        /// External clients and entries without a resource are left untouched, including
        /// ConversionToDay.
        /// </summary>
        private void AdjustPlanningInDaysRegularTime()
        {
            // Skip conversion if resource id is null or empty and if the request is coming from external service.
            if (this.ResourceID == null || this.ResourceID == Guid.Empty || this.ExternalClient)
                return;

            // get the new conversion to day to not calc the wrong hours.
            decimal newConversionToDay = PlanningInDays.GetConversionToDay(this.ResourceID.Value);

            SetProperty(ConversionToDayProperty, newConversionToDay);

            // ExternalClient was already handled above, so only the unit test decides here;
            // hour-unit resources keep the hours they entered.
            if (this.ExternalClient || PlanningInDays.UserUnitType(this.ResourceID.Value, "TIM") != "D")
                return;

            SetProperty(PNDHRegularTimeProperty, (ReadProperty(PNDDRegularTimeProperty) ?? 0) * newConversionToDay);
            SetProperty(PNDHOvertimeProperty, (ReadProperty(PNDDOverTimeProperty) ?? 0) * newConversionToDay);
        }
        #endregion

        #endregion
    }


}
