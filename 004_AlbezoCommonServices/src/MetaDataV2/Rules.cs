/*
 * Applies metadata-driven validation to CSLA business objects. MetaDataRule walks each
 * MetaDataEntity in the target's MetaData list and matches it by name to a registered property. It
 * then runs the required, duplicate, maximum, minimum, not-editable and locked-after-entry checks.
 * Each check returns a localized message from PageContentNameValueList, or an empty string when it
 * passes. ErrorMessage gathers the non-empty messages with their API codes and property names, and
 * Execute turns them into one error result plus query entries on RuleUri. The static helpers
 * unwrap IdentityField values to their ids and compare original values against current ones.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Text;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.DataTypes;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.Shared;
using Albezo.CommonServices.Shared.CommandObjects;
using Csla;
using Csla.Core;
using Csla.Core.FieldManager;
using Csla.Rules;

namespace Albezo.CommonServices.MetaDataV2
{
    internal class Rules
    {
        internal class MetaDataRule : Csla.Rules.BusinessRule
        {

            /// <summary>
            /// Gathers the failing checks of one Execute call. Every message is appended as a new
            /// line, while codes and fields are kept in sets, so repeated failures list each code
            /// or field only once.
            /// </summary>
            internal class ErrorMessage
            {
                internal StringBuilder Message { get; set; } = new StringBuilder(1024);

                internal HashSet<int> ApiErrorCodes { get; } = new HashSet<int>();
                internal HashSet<string> ApiErrorFields { get; } = new HashSet<string>();

                internal void AddToErrorMessage(string message, string apiErrorField, int apiErrorCode)
                {
                    // An empty or whitespace message means the check passed, so nothing is
                    // recorded, not even the code or the field.
                    if (string.IsNullOrWhiteSpace(message))
                        return;

                    Message.AppendLine(message);

                    if (!this.ApiErrorCodes.Contains(apiErrorCode))
                        this.ApiErrorCodes.Add(apiErrorCode);

                    if (!ApiErrorFields.Contains(apiErrorField))
                        ApiErrorFields.Add(apiErrorField);
                }
            }

            public MetaDataRule(Csla.Rules.BusinessRules rules, FieldDataManager manager, CPMetadataMode mode)
            {
                CPMetadataMode = mode;
            }

            /// <summary>
            /// CheckWhenNew and CheckWhenDirty gate Execute on IsNew and IsDirty; any other value
            /// lets the checks run whatever the object's state.
            /// </summary>
            public CPMetadataMode CPMetadataMode { get; }

            protected override void Execute(IRuleContext context)
            {
                BusinessBase targetObject = (BusinessBase)context.Target;

                FieldDataManager dataManager =  ((IFieldManager)context.Target).FieldDataManager;
                // An object with no field data has nothing to validate, so the rule exits before
                // it reads any metadata.
                if (!dataManager.HasFields) return;

				switch (CPMetadataMode)
				{
					case CPMetadataMode.CheckWhenNew:
						if (!targetObject.IsNew)
							return;
						break;

					case CPMetadataMode.CheckWhenDirty:
						if (!targetObject.IsDirty)
							return;
						break;
				}

				// Targets that do not implement IMetaDataCheck get the full set of checks.
				var mode = CPMetadataCheck.CheckAll;

                if (context.Target is IMetaDataCheck)
                    mode = ((IMetaDataCheck)context.Target).MetaDataCheck;

                // These three modes skip the whole rule. Every metadata item below runs the
                // required check, so modes that exclude it do no work here at all.
                switch (mode)
                {
                    case CPMetadataCheck.BypassAll:
                    case CPMetadataCheck.OnlyDuplicate:
                    case CPMetadataCheck.CheckAllButMandatory:
                        return;
                    default:
                        break;
                }

                // If GetRegisteredProperties returns null, an empty list is used instead, and
                // every metadata item is then skipped.
                List<IPropertyInfo> registeredProperties = dataManager?.GetRegisteredProperties() ?? new List<IPropertyInfo>();
                MetaDataEntityList metaData = ((IMetadata)context.Target).MetaData;
                // Computed once per target and used in the loop to decide whether the checks after
                // the required one run.
                bool isExternalClient = IsExternalClient(context.Target);
                var errorMessage = new MetaDataRule.ErrorMessage();

                foreach (MetaDataEntity metaDataItem in metaData)
                {
                    // Matching is by exact, case-sensitive name; a metadata item with no matching
                    // registered property is skipped.
                    IPropertyInfo boProperty = GetPropertyByName(registeredProperties,metaDataItem.BOPropertyName);

                    if (boProperty == null)
                        continue; //Continue code execution logic if metadata field does not exist.
                    // For IPNDMetadata targets, a property whose friendly name starts with PND is
                    // checked only when its fourth character equals PNDUnitType. For example, a
                    // name beginning PNDA is checked only if PNDUnitType is "A".
                    if (context.Target is IPNDMetadata && boProperty.FriendlyName.StartsWith("PND"))
                        if (boProperty.FriendlyName.Substring(3, 1) != ((IPNDMetadata)context.Target).PNDUnitType)
                            continue;

                    // A Request's RequestSubCategory is exempt from every check when the target's
                    // RequestType reads as "PR".
                    if (metaDataItem.Entity == "Request" && boProperty.Name == "RequestSubCategory")
                    {
                        var requestType = CPUtilities.CallByName(targetObject, "RequestType", CallType.Get);
                        if (requestType != null && requestType.ToString() == "PR")
                        {
                            boProperty = null;
                            continue;
                        }
                    }

					// In PSO, Opportunity AwardedToCompetitorId is not a mandatory pick list, for the rest they are
					if (((HybridDictionary)ApplicationContext.GlobalContext)["CompanyProfile"].ToString().ToUpper().Equals("PSO") &&
						metaDataItem.Entity == "Opportunity" && boProperty.Name == "AwardedToCompetitorId")
					{
						boProperty = null;
						continue;
					}

					// For AssignmentEntity targets (the type name is compared ignoring case), the
					// TaskAssignment Resource field is skipped when TaskRestriction reads true.
					if (targetObject.GetType().Name.Equals("AssignmentEntity",StringComparison.OrdinalIgnoreCase) &&
						metaDataItem.Entity == "TaskAssignment" && boProperty.Name == "Resource")
					{
						var isEstimatingTask = CPUtilities.CallByName(targetObject, "TaskRestriction", CallType.Get);
						if (isEstimatingTask != null && (bool)isEstimatingTask)
							continue;
					}

                    // The required check runs for every item that reaches this point. Its message,
                    // if any, is recorded with code -80 and the property name.
                    errorMessage.AddToErrorMessage(ExecuteValueRequiredRule(context, boProperty,  "60055", metaDataItem,-80), boProperty.Name, -80);

					// Internal clients always get the remaining checks; external clients skip them
					// only in OnlyMandatory mode.
					if (!isExternalClient || mode != CPMetadataCheck.OnlyMandatory)
					{
						errorMessage.AddToErrorMessage(ExecuteDuplicateCheckRule(context, boProperty, "93356", metaDataItem,-85), boProperty.Name, -85);

						// The range checks depend on the type returned by
						// Csla.Utilities.GetPropertyType. Strings get length limits with messages
						// 60056 and 60057, and the listed numeric types get value limits with
						// 60058 and 60059. Any other type, such as a date, gets no range check.
						switch (Csla.Utilities.GetPropertyType(boProperty.Type).Name)
						{
							case "String":
								errorMessage.AddToErrorMessage(ExecuteMaxValueRule(context, boProperty, "60056", metaDataItem,-84), boProperty.Name, -84);
								errorMessage.AddToErrorMessage(ExecuteMinValueRule(context, boProperty, "60057", metaDataItem,-83), boProperty.Name, -83);
								break;
							case "Byte":
							case "Int16":
							case "Int32":
							case "Int64":
							case "Decimal":
							case "Single":
							case "Double":
								errorMessage.AddToErrorMessage(ExecuteMaxValueRule(context, boProperty, "60058", metaDataItem,-84), boProperty.Name, -84);
								errorMessage.AddToErrorMessage(ExecuteMinValueRule(context, boProperty, "60059", metaDataItem,-83), boProperty.Name, -83);
								break;
						}

						errorMessage.AddToErrorMessage(ExecuteValueNotEditableRule(context, boProperty, "43599", metaDataItem, -87), boProperty.Name, -87);
						errorMessage.AddToErrorMessage(ExecuteValueLockedAfterEntryRule(context, boProperty, "43602", metaDataItem, -82), boProperty.Name, -82);
					}
                }

                // All messages go into a single error result, one per line. Codes and fields are
                // joined with semicolons; for example, codes -80 and -84 produce a value such as
                // "-80;-84".
                if (errorMessage.Message.Length>0)
                {
                    context.AddErrorResult(errorMessage.Message.ToString());

                    if (errorMessage.ApiErrorCodes.Count > 0)
                        UpdateRuleUri("ApiErrorCode", string.Join(";", errorMessage.ApiErrorCodes));

                    if (errorMessage.ApiErrorFields.Count > 0)
                        UpdateRuleUri("ApiErrorField", string.Join(";", errorMessage.ApiErrorFields));
                }
            }

            /// <summary>
            /// Runs only when DuplicateCheck is "2". A value that is null after IdentityField
            /// unwrapping gives the NULL message, and a zero or empty value of the listed types
            /// passes. Otherwise the record's own id is read through GetIdentityField, and
            /// DuplicateCheckCommand is queried with the entity, field, value text and that id.
            /// </summary>
            private string ExecuteDuplicateCheckRule(IRuleContext context, IPropertyInfo boProperty, string pageContentId, MetaDataEntity metaDataItem, int apiErrorCode)
            {
                int errorID = 0;
                object target = context.Target;
                string duplicateCheck = metaDataItem.DuplicateCheck;
                // DuplicateCheck is read without a null check, so the metadata must always supply
                // it.
                if (!duplicateCheck.Equals("2"))
                    return string.Empty;
                var fieldValue = CPUtilities.CallByName(target, boProperty.Name, CallType.Get);
                GetId(fieldValue, ref fieldValue); //need to get the id out if we have one.
                if (fieldValue == null)
                {
                    errorID = 2;
                }
                else
                {
                    switch (fieldValue?.GetType().Name.ToUpper())
                    {
                        case "STRING":
                            if (((string)fieldValue).Length == 0)
                                return string.Empty;
                            break;
                        case "GUID":
                            if ((Guid)fieldValue == Guid.Empty)
                                return string.Empty;
                            break;
                        case "BYTE":
                            if ((Byte)fieldValue == 0)
                                return string.Empty;
                            break;
                        case "INT16":
                            if ((Int16)fieldValue == 0)
                                return string.Empty;
                            break;
                        case "INT32":
                            if ((Int32)fieldValue == 0)
                                return string.Empty;
                            break;
                        case "INT64":
                            if ((Int64)fieldValue == 0)
                                return string.Empty;
                            break;
                        case "DECIMAL":
                            if ((Decimal)fieldValue == 0M)
                                return string.Empty;
                            break;
                        case "SINGLE":
                            if ((Single)fieldValue == 0.0F)
                                return string.Empty;
                            break;
                        case "DOUBLE":
                            if ((Double)fieldValue == 0.0D)
                                return string.Empty;
                            break;
                    }

                    // For BO names it does not list, GetIdentityField returns "Not Found", and
                    // that text is then used as the name of the property to read.
                    var RecordIdValue = CPUtilities.CallByName(target, GetIdentityField(metaDataItem.BOName), CallType.Get);

                    // A record id that is missing, or that unwraps to null, is reported with
                    // errorID 1 and the field's value rather than being skipped.
                    if (RecordIdValue == null) { errorID = 1; }
                    else {
                        GetId(RecordIdValue, ref RecordIdValue);

                        if (RecordIdValue == null) { errorID = 1; }
                        else
                        {
	                        // The unwrapped record id must be a Guid for this cast to succeed.
	                        var checkDupe = DuplicateCheckCommand.GetDuplicateCheck(metaDataItem.Entity, metaDataItem.Field, fieldValue.ToString(), (Guid)RecordIdValue, false);
	                        if (checkDupe.DuplicateFound)
		                        errorID = 1;
                        }
                    }
                }
                // A zero errorID means no failure, so no page content is loaded.
                if (errorID <= 0)
                    return string.Empty;

                PageContentNameValueList strings = PageContentNameValueList.GetStrings(new[] { pageContentId });
                string errorMessage = string.Empty;
                // errorID 1 fills the message with the caption and the value; errorID 2 fills it
                // with the caption and the literal text NULL.
                switch (errorID.ToString())
                {
                    case "1":
                        errorMessage = strings.GetPageContentValue(pageContentId, new[] { metaDataItem.FieldCaption, fieldValue.ToString() });
                        break;
                    case "2":
                        errorMessage = strings.GetPageContentValue(pageContentId, new[] { metaDataItem.FieldCaption, "NULL" });
                        break;
                }
                return errorMessage;
            }
            /// <summary>
            /// The limit is Maximum when non-zero, otherwise SystemMaximum, and there is no limit
            /// when both are zero. Strings compare their length and other types their decimal
            /// value. For example, with Maximum 0 and SystemMaximum 50, a 51-character string fails
            /// and a 50-character one passes.
            /// </summary>
            private string ExecuteMaxValueRule(IRuleContext context, IPropertyInfo boProperty, string pageContentId, MetaDataEntity metaDataItem, int apiErrorCode)
            {
                int errorID = 0;
                object target = context.Target;
                int systemMaximum = metaDataItem.SystemMaximum;
                decimal maximumDecimal = metaDataItem.Maximum;
                if ((systemMaximum == 0 && (maximumDecimal == 0M)))
                    return string.Empty;
                decimal maximumValue = maximumDecimal == 0M ? (Decimal)systemMaximum : maximumDecimal;
                object fieldValue = CPUtilities.CallByName(target, boProperty.Name, CallType.Get);
                if (Csla.Utilities.GetPropertyType(boProperty.Type).Name.Equals("String",StringComparison.InvariantCultureIgnoreCase))
                {
                    if (fieldValue == null)
                        fieldValue = string.Empty;
                    // An empty string never fails, whatever the limit.
                    if (!string.IsNullOrEmpty(fieldValue.ToString()) && fieldValue.ToString().Length > maximumValue)
                        errorID = 1;
                }
                else
                {
                    // A null number counts as 0, so it fails only when the limit is negative.
                    if (fieldValue == null)
                        fieldValue = 0;
                    int compareValue = Convert.ToDecimal(fieldValue).CompareTo(maximumValue);
                    if (compareValue >= 1)
                        errorID = 1;
                }
                if (errorID <= 0)
                    return string.Empty;

                PageContentNameValueList strings = PageContentNameValueList.GetStrings(new[] { pageContentId });
                string errorMessage = string.Empty;
                switch (errorID.ToString())
                {
                    case "1":
                        // The inner Format builds "{0:}", an empty format specifier, so the limit
                        // is shown with default decimal formatting.
                        string formattedMaximum = string.Format(string.Format("{{0:{0}}}", "".ToString()), (object)maximumValue);
                        errorMessage = strings.GetPageContentValue(pageContentId, new[] { metaDataItem.FieldCaption, formattedMaximum });
                        break;
                }
                return errorMessage;
            }
            /// <summary>
            /// Skipped only when both Minimum and Maximum are zero, so a Minimum of 0 with a
            /// non-zero Maximum still runs. Null values and empty strings pass. Otherwise strings
            /// fail when shorter than Minimum and numbers fail when below it; for example, Minimum
            /// 3 rejects "ab" and 2.5.
            /// </summary>
            private string ExecuteMinValueRule(IRuleContext context, IPropertyInfo boProperty, string pageContentId, MetaDataEntity metaDataItem, int apiErrorCode)
            {
                int errorID = 0;
                object target = context.Target;
                decimal minimum = metaDataItem.Minimum;
                decimal maximum = metaDataItem.Maximum;
                if ((minimum == 0M) && (maximum == 0M) == true)
                    return string.Empty;
                object fieldValue = CPUtilities.CallByName(target, boProperty.Name, CallType.Get);
                if (fieldValue == null) return string.Empty;
                if (Csla.Utilities.GetPropertyType(boProperty.Type).Name.Equals("String",StringComparison.InvariantCultureIgnoreCase))
                {
                    if (!string.IsNullOrEmpty(fieldValue.ToString()))
                    {
                        if (((String)fieldValue).Length < minimum)
                            errorID = 1;
                    }
                }
                else
                {
                    int compareValue = Convert.ToDecimal(fieldValue).CompareTo(minimum);
                    if (compareValue <= -1)
                        errorID = 1;
                }
                if (errorID <= 0)
                    return string.Empty;

                PageContentNameValueList strings = PageContentNameValueList.GetStrings(new[] { pageContentId });
                string errorMessage = string.Empty;

                switch (errorID.ToString())
                {
                    case "1":
                        string formattedMinimum = string.Format(string.Format("{{0:{0}}}", "".ToString()), (object)minimum);
                        errorMessage = strings.GetPageContentValue(pageContentId, new[] { metaDataItem.FieldCaption, formattedMinimum });
                        break;
                }
                return errorMessage;
            }

            /// <summary>
            /// Applies only to existing records whose LockedAfterEntry is "1" and whose AllowWF is
            /// false. Once the original value in OriginalValueMaps is non-empty, any change to the
            /// current value fails.
            /// </summary>
            private string ExecuteValueLockedAfterEntryRule(IRuleContext context, IPropertyInfo boProperty, string pageContentId, MetaDataEntity metaDataItem, int apiErrorCode)
            {
                object target = context.Target;
                int errorID = 0;
                string messageID = "43602";

                BusinessBase targetObject = (BusinessBase)target;
                if (targetObject.IsNew)
                    return string.Empty;

                string lockedAfterEntry = metaDataItem.LockedAfterEntry;
                bool allowWf = metaDataItem.AllowWF;

                // The non-short-circuit | evaluates both sides; a flag other than "1", or AllowWF
                // set to true, turns the check off.
                if (!lockedAfterEntry.Equals("1") | allowWf)
                    return string.Empty;
				// The target must expose OriginalValueMaps as a MobileDictionary keyed by property
				// name. A property absent from it, or with a null entry, is never locked.
				MobileDictionary<string, IDataField> originalValues = (MobileDictionary<string, IDataField>) CPUtilities.CallByName(target, "OriginalValueMaps", CallType.Get);
				if (originalValues.ContainsKey(boProperty.Name) && originalValues[boProperty.Name] != null)
				{
					var originalValue = originalValues[boProperty.Name].Value;

					// IsEmpty treats false, blank strings, Guid.Empty, DateTime.MinValue, empty
					// SmartDate and null ids as empty. A field whose original value is one of
					// these can still be changed.
					if (!IsEmpty(originalValue))
					{
						// A Boolean original keeps message 43602, and any other type switches to
						// message 43603.
						messageID = string.Compare(originalValue.GetType().Name.ToUpper(), "BOOLEAN", true) == 0 ? "43602" : "43603";
						var currentValue = CPUtilities.CallByName(target, boProperty.Name, CallType.Get);
						if (!IsFieldsValueEqual(originalValue, currentValue))
							errorID = 1;
					}
				}

				if (errorID <= 0)
                    return string.Empty;

                PageContentNameValueList strings = PageContentNameValueList.GetStrings(new[] { messageID });
                return strings.GetPageContentValue(messageID, new[] { metaDataItem.FieldCaption });
			}

			/// <summary>
			/// Fails when a field marked NotEditable differs from its original value, unless
			/// AllowWF is set. New objects are skipped unless the target is an external client, so
			/// creates made by external clients are checked as well.
			/// </summary>
			private string ExecuteValueNotEditableRule(IRuleContext context,IPropertyInfo boProperty, string pageContentId, MetaDataEntity metaDataItem, int apiErrorCode)
            {
                object target = context.Target;
                int errorID = 0;
                string notEditable = metaDataItem.NotEditable;
                bool allowWf = metaDataItem.AllowWF;
                // We want to check for New records on External Clients. Accept hours generate a timsheet line thru Create that is new.
                if (!notEditable.Equals("1") | allowWf)
                    return string.Empty;
                BusinessBase targetObject = (BusinessBase)target;
                bool isExternalClient = IsExternalClient(target);
                if (targetObject.IsNew && !isExternalClient)

                    return string.Empty;

				MobileDictionary<string, IDataField> originalValues = (MobileDictionary<string, IDataField>) CPUtilities.CallByName(target, "OriginalValueMaps", CallType.Get);
                // A key with a null entry compares against null, so any non-null current value
                // counts as a change.
                if (originalValues.ContainsKey(boProperty.Name))
                {
                    object originalValue = null;
                    if (originalValues[boProperty.Name] != null)
                    {
                        originalValue = originalValues[boProperty.Name].Value;
                    }
                    object currentValue = CPUtilities.CallByName(target, boProperty.Name, CallType.Get);
                    // A field with FieldFormat 5, Mandatory "1" and a current value that reads
                    // true is allowed to differ from its original value.
                    if (metaDataItem.FieldFormat.ToString() == "5" && metaDataItem.Mandatory == "1" && currentValue.ToString().ToLower() == "true")
                    {
                        return string.Empty;
                    }
                    if (!IsFieldsValueEqual(originalValue, currentValue))
                    {
                        errorID = 1;
                    }
                }

                if (errorID <= 0)
                    return string.Empty;

                PageContentNameValueList strings = PageContentNameValueList.GetStrings(new[] { pageContentId });
                return strings.GetPageContentValue(pageContentId, new[] { metaDataItem.FieldCaption });
            }

            /// <summary>
            /// Runs when SystemMandatory or Mandatory is "1". Null values, empty strings,
            /// DateTime.MinValue, empty SmartDate and Guid.Empty fail. Numbers, booleans and
            /// unlisted types always pass, so 0 or false satisfies a required field.
            /// </summary>
            private string ExecuteValueRequiredRule(IRuleContext context, IPropertyInfo boProperty, string pageContentId, MetaDataEntity metaDataItem, int apiErrorCode)
            {
                object target = context.Target;
                int errorID = 0;
                string MandatoryValue = metaDataItem.SystemMandatory;
                string MandatoryClientValue = metaDataItem.Mandatory;
                if (!MandatoryValue.Equals("1") && !MandatoryClientValue.Equals("1"))
                    return string.Empty;
                // An Engagement's SecondLevelApprover is required only when at least one of the
                // three two-level approval flags is true. Each flag is cast to bool, so the target
                // must expose all three as non-null booleans.
                if ((metaDataItem.Entity == "Engagement") && (boProperty.Name == "SecondLevelApprover"))
                {
                    bool oTwoLevelApproval = (bool)CPUtilities.CallByName(target, "UseTwoLevelApproval", CallType.Get);
                    bool oTwoLevelContractOverage = (bool)CPUtilities.CallByName(target, "UseTwoLevelOnContractOverage", CallType.Get);
                    bool oTwoLevelWriteOffs = (bool)CPUtilities.CallByName(target, "UseTwoLevelOnWOffs", CallType.Get);

                    if (oTwoLevelApproval == false && oTwoLevelContractOverage == false && oTwoLevelWriteOffs == false)
                        return string.Empty;
                }
                object fieldValue = CPUtilities.CallByName(target, boProperty.Name, CallType.Get);
                // An IdentityField is replaced by its Id, so an identity whose id is null or empty
                // fails like a missing value.
                GetId(fieldValue, ref fieldValue); //need to get the id out if we have one.
                if (fieldValue == null) { errorID = 1; }
                else
                {
                    switch (fieldValue.GetType().Name.ToUpper())
                    {
                        case "BYTE":
                        case "INT16":
                        case "INT32":
                        case "INT64":
                        case "DECIMAL":
                        case "SINGLE":
                        case "DOUBLE":
                        case "BOOLEAN":
                            break;
                        case "STRING":
                            if (((string)fieldValue).Length == 0)
                                errorID = 1;
                            break;
                        case "DATETIME":
                            if ((DateTime)fieldValue == DateTime.MinValue)
                                errorID = 1;
                            break;
                        case "SMARTDATE":
                            if (((SmartDate)fieldValue).IsEmpty)
                                errorID = 1;
                            break;
                        case "GUID":
                            if ((Guid)fieldValue == Guid.Empty)
                                errorID = 1;
                            break;
                    }
                }
                if (errorID <= 0)
                    return string.Empty;

                PageContentNameValueList strings = PageContentNameValueList.GetStrings(new[] { pageContentId });
                return strings.GetPageContentValue(pageContentId, new[] { metaDataItem.FieldCaption });
            }

            /// <summary>
            /// A target counts as external only if it implements IExternalClient and ExternalClient
            /// is true.
            /// </summary>
            private static bool IsExternalClient(object target)
            {
                return target is IExternalClient client && client.ExternalClient;
            }

            /// <summary>
            /// Adds the key to RuleUri when the key is missing or holds a different value (compared
            /// ignoring case); an identical value leaves the URI unchanged. A malformed URI is
            /// rethrown as a plain Exception that carries the parse message.
            /// </summary>
            private void UpdateRuleUri(string queryKey, string queryValue)
            {
                try
                {
                    var currentUri = new Uri(RuleUri.ToString());
                    var existingValue = currentUri.GetSafeValueFromQueryString<string>(queryKey);

                    if (string.IsNullOrEmpty(existingValue) || string.Compare(existingValue, queryValue, true) != 0) // SWARM-38370 allow update if there is an uri entry with different value of same key
                        RuleUri.AddQueryParameter(queryKey, queryValue);
                }
                catch (UriFormatException uriEx)
                {
                    throw new Exception("RuleUri is not a valid Uri" + uriEx.Message);
                }
            }
        }

        /// <summary>
        /// Writes the Id of a recognised IdentityField into target and leaves target unchanged for
        /// any other value, including null. Callers pass the same variable as both arguments to
        /// unwrap it in place. Only string, Guid, Guid?, int and int? identities are recognised.
        /// </summary>
        private static void GetId(object value, ref object target)
        {
            if (value == null)
                return;
            if (value is IdentityField<string> s)
                target = s.Id;
            else if (value is IdentityField<Guid> g)
                target = g.Id;
            else if (value is IdentityField<Guid?> gn)
                target = gn.Id;
            else if (value is IdentityField<int> i)
                target = i.Id;
            else if (value is IdentityField<int?> _in)
                target = _in.Id;
        }

        /// <summary>
        /// Maps a BO name to the property that holds its record id. Both customer entities share
        /// CustomerId, and any unknown name returns "Not Found".
        /// </summary>
        private static string GetIdentityField(string boName)
        {
            switch (boName)
            {
                case "RequestEntity":
                    return "RequestId";
                case "TaskEntity":
                    return "TaskId";
                case "ProjectEntity":
                    return "ProjectId";
                case "ProductEntity":
                    return "ProductId";
                case "ProductCategoryEntity":
                    return "ProductCategoryId";
                case "CustomerEntity":
                case "CustomerBillingOfficeEntity":
                    return "CustomerId";
                case "ContactEntity":
                    return "ContactId";
                case "EngagementEntity":
                    return "EngagementId";
                case "ResourceEntity":
                    return "ResourceId";
                case "OpportunityEntity":
                    return "OpportunityId";
                case "TimeEntity":
                    return "TimeId";
                case "ExpenseEntity":
                    return "ExpenseId";
                default:
                    return "Not Found";
            }
        }

        private static IPropertyInfo GetPropertyByName(IEnumerable<IPropertyInfo> list, string name)
        {
            return list.FirstOrDefault(p => p.Name == name);
        }

        /// <summary>
        /// The value is unwrapped with GetId first, so an identity with a null id is empty.
        /// </summary>
        private static bool IsEmpty(object propertyValue)
        {
            if (propertyValue == null)
                return true;

            var value = propertyValue;
            GetId(propertyValue, ref value);

            if (value == null)
                return true;

            switch (value.GetType().Name.ToUpper())
            {
                case "STRING":
                    return (value.ToString().Trim().Equals(string.Empty));
                case "DATETIME":
                    return ((DateTime)value == DateTime.MinValue);
                case "SMARTDATE":
                    return ((SmartDate)value).IsEmpty;
                case "GUID":
                    return (Guid)value == Guid.Empty;
                case "BYTE":
                case "INT16":
                case "INT32":
                case "INT64":
                case "DECIMAL":
                case "SINGLE":
                case "DOUBLE":
                    // A number's text is never blank, so numeric values are never empty.
                    return (value.ToString().Equals(string.Empty));
                case "BOOLEAN":
                    return !((Boolean)value);
                default:
                    return false;
            }
        }

        /// <summary>
        /// Reports whether the original and current values match after IdentityField unwrapping on
        /// both sides. With a null current value, an identity original matches when it is empty,
        /// and any other original matches only when it is also null. Strings, dates, SmartDate and
        /// Guids use Equals. Numbers and booleans compare their text ignoring case, so an int 5
        /// ("5") and a decimal 5.0M ("5.0") differ. Unlisted current types always count as
        /// different.
        /// </summary>
        private static bool IsFieldsValueEqual(object value1, object value2)
        {
            var originalValue = value1;
            var currentValue = value2;
            bool retVal = false;
            if (currentValue == null)
            {
                if (IsIdentityField(originalValue))
                {
                    retVal = IsEmpty(originalValue);
                    return retVal;
                }
                else
                {
                    if (originalValue == null)
                    {
                        retVal = true;
                        return retVal;
                    }
                    return retVal;
                }
            }
            GetId(originalValue, ref originalValue);
            GetId(currentValue, ref currentValue);
            switch (currentValue.GetType().Name.ToUpper())
            {
                case "STRING":
                    retVal = ((string)currentValue).Equals((string)originalValue);
                    break;
                case "DATETIME":
                    retVal = ((DateTime)currentValue).Equals((DateTime)originalValue);
                    break;
                case "SMARTDATE":
                    retVal = ((SmartDate)currentValue).Equals((SmartDate)originalValue);
                    break;
                case "GUID":
                    retVal = ((Guid)currentValue).Equals((Guid)originalValue);
                    break;
                case "BYTE":
                case "INT16":
                case "INT32":
                case "INT64":
                case "DECIMAL":
                case "SINGLE":
                case "DOUBLE":
                case "BOOLEAN":
                    retVal = originalValue != null && string.Compare(currentValue.ToString(), originalValue.ToString(), true) == 0;
                    break;
            }
            return retVal;
        }

        /// <summary>
        /// Recognises the same five IdentityField types that GetId unwraps.
        /// </summary>
        private static bool IsIdentityField(object field)
        {
            return field is IdentityField<string> || 
                field is IdentityField<Guid> || 
                field is IdentityField<Guid?> || 
                field is IdentityField<int> || 
                field is IdentityField<int?>;
        }
    }
}
