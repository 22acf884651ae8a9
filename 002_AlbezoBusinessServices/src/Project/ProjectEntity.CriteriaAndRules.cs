/*
 * Defines criteria objects, validation rules and plain result types inside the partial
 * ProjectEntity class. Each criteria class is a serializable CSLA object that carries one Guid;
 * CriteriaGetProject also carries a bypass flag. Each rule casts context.Target to ProjectEntity
 * and reads its current properties. Some rules also call a CheckCommand lookup. A failing rule
 * adds an error to the rule context. Its message text normally comes from
 * PageContentNameValueList: GetStrings first loads the requested entries, and GetPageContentValue
 * then reads one entry, optionally filling in format arguments. The result classes at the end only
 * hold values set through their constructors or setters.
 */
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.BO.Rules;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices.Shared.CommandObjects;
using Csla;
using Csla.Core;
using Csla.Rules;
using Csla.Rules.CommonRules;
using Dapper;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data.SqlClient;
using System.Security.Permissions;
using Albezo.WebApi.Models;

namespace Albezo.BusinessServices.Project
{
    public partial class ProjectEntity : CPBusinessBase<ProjectEntity>, IPNDMetadata, IMetadata
    {
        #region Infrastructure
        #region Fetch/Save

        /// <summary>
        /// Criteria carrying the Guid of a new project. The class is marked serializable so CSLA
        /// can move it through the data portal with its managed property values.
        /// </summary>
        [Serializable]
        protected internal class CriteriaNewProject : CPCriteriaBase<CriteriaNewProject>
        {
            #region Business Methods

            /// <summary>
            /// Registering the property with CSLA makes it a managed property. ReadProperty and
            /// LoadProperty store the value in CSLA's field manager instead of a backing field,
            /// which is what gets serialized with the criteria.
            /// </summary>
            public static readonly PropertyInfo<Guid> NewProjectIdProperty = RegisterProperty<Guid>(c => c.NewProjectId);
            internal Guid NewProjectId
            {
                get { return ReadProperty(NewProjectIdProperty); }
                // LoadProperty stores the value without running business rules or authorization
                // checks, so filling in criteria never triggers validation.
                set { LoadProperty(NewProjectIdProperty, value); }
            }

            #endregion
            #region Constructor
            /// <summary>
            /// The parameterless constructor leaves NewProjectId at Guid.Empty. CSLA's serializer
            /// needs a constructor without arguments to recreate the object on the other side of
            /// the data portal.
            /// </summary>
            internal CriteriaNewProject() { }
            internal CriteriaNewProject(Guid newProjectId)
            {
                NewProjectId = newProjectId;
            }
            #endregion
        }

        /// <summary>
        /// Criteria whose only value is CustomerId. It is stored and serialized the same way as
        /// NewProjectId above.
        /// </summary>
        [Serializable]
        protected internal class CriteriaCreateFromCust : CPCriteriaBase<CriteriaCreateFromCust>
        {
            #region Business Methods

            public static readonly PropertyInfo<Guid> CustomerIdProperty = RegisterProperty<Guid>(c => c.CustomerId);
            internal Guid CustomerId
            {
                get { return ReadProperty(CustomerIdProperty); }
                set { LoadProperty(CustomerIdProperty, value); }
            }

            #endregion
            #region Constructor
            internal CriteriaCreateFromCust() { }
            internal CriteriaCreateFromCust(Guid customerId)
            {
                CustomerId = customerId;
            }
            #endregion
        }

        /// <summary>
        /// Criteria whose only value is EngagementId, built the same way as the other single-Guid
        /// criteria.
        /// </summary>
        [Serializable]
        protected internal class CriteriaCreateFromEng : CPCriteriaBase<CriteriaCreateFromEng>
        {
            #region Business Methods

            public static readonly PropertyInfo<Guid> EngagementIdProperty = RegisterProperty<Guid>(c => c.EngagementId);
            internal Guid EngagementId
            {
                get { return ReadProperty(EngagementIdProperty); }
                set { LoadProperty(EngagementIdProperty, value); }
            }
            #endregion
            #region Constructor
            internal CriteriaCreateFromEng() { }
            internal CriteriaCreateFromEng(Guid engagementId)
            {
                EngagementId = engagementId;
            }
            #endregion
        }

        /// <summary>
        /// Criteria whose only value is RequestId. The parameterless form leaves it at Guid.Empty.
        /// </summary>
        [Serializable]
        protected internal class CriteriaCreateFromReq : CPCriteriaBase<CriteriaCreateFromReq>
        {
            #region Business Methods

            public static readonly PropertyInfo<Guid> RequestIdProperty = RegisterProperty<Guid>(c => c.RequestId);
            internal Guid RequestId
            {
                get { return ReadProperty(RequestIdProperty); }
                set { LoadProperty(RequestIdProperty, value); }
            }

            #endregion
            #region Constructor
            internal CriteriaCreateFromReq() { }
            internal CriteriaCreateFromReq(Guid requestId)
            {
                RequestId = requestId;
            }
            #endregion
        }

        /// <summary>
        /// Criteria whose only value is TaskId, stored through LoadProperty like the others.
        /// </summary>
        [Serializable]
        protected internal class CriteriaCreateFromTask : CPCriteriaBase<CriteriaCreateFromTask>
        {
            #region Business Methods

            public static readonly PropertyInfo<Guid> TaskIdProperty = RegisterProperty<Guid>(c => c.TaskId);
            internal Guid TaskId
            {
                get { return ReadProperty(TaskIdProperty); }
                set { LoadProperty(TaskIdProperty, value); }
            }

            #endregion
            #region Constructor
            internal CriteriaCreateFromTask() { }
            internal CriteriaCreateFromTask(Guid taskId)
            {
                TaskId = taskId;
            }
            #endregion
        }

        /// <summary>
        /// Criteria with two values: the ProjectId to read and a BypassAccessCheck flag. With the
        /// parameterless constructor they default to Guid.Empty and false.
        /// </summary>
        [Serializable]
        protected internal class CriteriaGetProject : CPCriteriaBase<CriteriaGetProject>
        {
            #region Business Methods

            public static readonly PropertyInfo<Guid> ProjectIdProperty = RegisterProperty<Guid>(c => c.ProjectId);
            internal Guid ProjectId
            {
                get { return ReadProperty(ProjectIdProperty); }
                set { LoadProperty(ProjectIdProperty, value); }
            }

            /// <summary>
            /// The flag only travels with the criteria. This class stores it and enforces nothing
            /// itself.
            /// </summary>
            public static readonly PropertyInfo<bool> BypassAccessCheckProperty = RegisterProperty<bool>(c => c.BypassAccessCheck);
            internal bool BypassAccessCheck
            {
                get { return ReadProperty(BypassAccessCheckProperty); }
                set { LoadProperty(BypassAccessCheckProperty, value); }
            }

            #endregion
            #region Constructor
            internal CriteriaGetProject() { }
            internal CriteriaGetProject(Guid projectId, bool byPassAccessCheck)
            {
                ProjectId = projectId;
                BypassAccessCheck = byPassAccessCheck;
            }
            #endregion
        }
        #endregion
        #endregion

        #region Business Rules (rules on properties only)
        /// <summary>
        /// Rejects a project Name that contains any of 14 listed characters. The error is attached
        /// to the property the rule is registered for.
        /// </summary>
        private class ValidateNameRule : CPBusinessRule
        {
            public ValidateNameRule(IPropertyInfo primaryProperty,
                                    String pageContentId, String pageContentId1,
                                    Int32 apiErrorCode)
                : base(primaryProperty, String.Empty, pageContentId1, apiErrorCode)
            {
                // Listing the primary property as an input tells CSLA to supply its value to the
                // rule each time the rule runs.
                InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                ProjectEntity project = (ProjectEntity)context.Target;

                // IndexOfAny returns the position of the first listed character, or -1 when none
                // is present. For example, "Phase 1/2" finds '/' at index 7 and fails, while
                // "Phase 1-2" returns -1 and passes.
                if (project.Name.IndexOfAny(new[] { '~', '?', '\'', '"', '#', '|', '&', '/', '\\', '%', '*', '<', '>', ':' }) != -1)
                {
                    // Both entries are loaded in one GetStrings call. The value of 73319 is then
                    // passed as a format argument into 90356, together with a literal list of the
                    // characters, so the message can show them to the user.
                    PageContentNameValueList pageContents = PageContentNameValueList.GetStrings(new string[] {"90356","73319"});
                    string specialCharacters = pageContents.GetPageContentValue("73319");
                    string result = pageContents.GetPageContentValue("90356", specialCharacters, "~ ? ' '' # | & / \\ % * < > :");
                    // AddErrorResult records a broken rule with error severity. The project stays
                    // invalid until the name changes and the rule runs again.
                    context.AddErrorResult(this.PrimaryProperty, result);
                }
            }
        }

        /// <summary>
        /// Keeps PNDHPlannedUnit within 0 to 9999999.999, with both bounds allowed.
        /// </summary>
        private class ValidatePlannedHoursRule : CPBusinessRule
        {
            public ValidatePlannedHoursRule(IPropertyInfo primaryProperty,
                                            String fieldCaption, String fieldCaption2,
                                            Int32 apiErrorCode)
                : base(primaryProperty, fieldCaption, String.Empty, apiErrorCode)
            {
                InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                ProjectEntity project = (ProjectEntity)context.Target;
                Decimal maxPNDHPlanned = 9999999.999M;

                // Examples: -0.001 and 10000000 fail, while 0 and 9999999.999 pass.
                if (project.PNDHPlannedUnit < 0 || project.PNDHPlannedUnit > maxPNDHPlanned)
                {
                    // The message receives "0" as the lower bound and the upper bound formatted
                    // with "N", which uses the current culture's group separator and default
                    // decimal digits.
                    string result = PageContentNameValueList.GetStrings("73320").GetPageContentValue("73320", "0", maxPNDHPlanned.ToString("N"));
                    context.AddErrorResult(this.PrimaryProperty, result);
                }
            }
        }

        /// <summary>
        /// Reports an error when PlannedStart is later than PlannedFinish.
        /// </summary>
        private class ValidateDateRule : CPBusinessRule
        {
            public ValidateDateRule(IPropertyInfo primaryProperty,
                                    String fieldCaption, String fieldCaption2,
                                    Int32 apiErrorCode)
                : base(primaryProperty, fieldCaption, String.Empty, apiErrorCode)
            {
                InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                ProjectEntity project = (ProjectEntity)context.Target;
                // The comparison runs only when both dates hold a value. A start with an empty
                // finish, or an empty start, passes.
                if (!project.PlannedStart.IsEmpty)
                {
                    // Only a strictly later start fails, so equal start and finish dates are
                    // accepted.
                    if (!project.PlannedFinish.IsEmpty && project.PlannedStart > project.PlannedFinish)
                    {
                        string result = PageContentNameValueList.GetStrings("64233").GetPageContentValue("64233");
                        context.AddErrorResult(this.PrimaryProperty, result);
                    }
                }
            }
        }

        /// <summary>
        /// Rejects a negative StatusFrequency. Zero and any positive value pass.
        /// </summary>
        private class ValidateStatusFrequencyRule : CPBusinessRule
        {
            public ValidateStatusFrequencyRule(IPropertyInfo primaryProperty,
                                    String fieldCaption, String fieldCaption2,
                                    Int32 apiErrorCode)
                : base(primaryProperty, fieldCaption, String.Empty, apiErrorCode)
            {
                InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                ProjectEntity project = (ProjectEntity)context.Target;
                if (project.StatusFrequency < 0)
                {
                    string result = PageContentNameValueList.GetStrings("97129").GetPageContentValue("97129");
                    context.AddErrorResult(this.PrimaryProperty, result);
                }
            }
        }

        /// <summary>
        /// Rejects a WorkPerformedFor value that equals the project's CustomerId.
        /// </summary>
        private class ValidateWorkPerformedRule : CPBusinessRule
        {
            /// <summary>
            /// Keeps the caption passed to the constructor so Execute can insert it into the error
            /// message.
            /// </summary>
            public String CustomerCaption { get; private set; }
            public ValidateWorkPerformedRule(IPropertyInfo primaryProperty, 
                                             String fieldCaption, 
                                             String customerCaption, 
                                             Int32 apiErrorCode) 
                : base(primaryProperty, fieldCaption, customerCaption, apiErrorCode)
            {
                CustomerCaption = customerCaption;
                InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                ProjectEntity project = (ProjectEntity)context.Target;
                // DBValue is cast to Guid. Guid.Empty means no value was chosen, and then the rule
                // passes without comparing.
                if (((Guid)project.WorkPerformedFor.DBValue) != Guid.Empty)
                {
                    // On a match, entry 95813 is formatted with CustomerCaption, so the message
                    // names the customer field as captioned by the caller.
                    if (((Guid)project.WorkPerformedFor.DBValue) == (Guid)project.CustomerId.DBValue)
                    {
                        string result = PageContentNameValueList.GetStrings("95813").GetPageContentValue("95813", CustomerCaption);
                        context.AddErrorResult(this.PrimaryProperty, result);
                    }
                }
            }
        }

        /// <summary>
        /// With SecondLevelApproval on, reports an error when the alternate approver is set but
        /// SecondLevelApprovalId is empty. The same class can be registered on several properties,
        /// and the message depends on which one it is attached to.
        /// </summary>
        private class ValidateTimeApproverRule : CPBusinessRule
        {
            public ValidateTimeApproverRule(IPropertyInfo primaryProperty,
                                    String fieldCaption, String fieldCaption1,
                                    Int32 apiErrorCode)
                : base(primaryProperty, fieldCaption, fieldCaption1, apiErrorCode)
            {
                InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                ProjectEntity project = (ProjectEntity)context.Target;
                if (project.SecondLevelApproval && project.SecondLevelApprovalId.IsEmpty && !project.AltSecondLevelApprovalId.IsEmpty)
                {
                    // When attached to SecondLevelApproval, entry 90387 is added and the method
                    // returns, so only one error is recorded. For any other primary property,
                    // 71421 is used instead.
                    if (PrimaryProperty.Name == "SecondLevelApproval")
                    {
                        string msg = PageContentNameValueList.GetStrings("90387").GetPageContentValue("90387");
                        context.AddErrorResult(this.PrimaryProperty, msg);
                        return;
                    }
                    string msg1 = PageContentNameValueList.GetStrings("71421").GetPageContentValue("71421");
                    context.AddErrorResult(this.PrimaryProperty, msg1);
                }
            }
        }

        /// <summary>
        /// Mirror of ValidateTimeApproverRule: fails when SecondLevelApprovalId is set but
        /// AltSecondLevelApprovalId is empty. Together the two rules flag cases where exactly one
        /// approver is filled. Both empty or both filled passes both rules.
        /// </summary>
        private class ValidateAltTimeApproverRule : CPBusinessRule
        {
            public ValidateAltTimeApproverRule(IPropertyInfo primaryProperty,
                                    String fieldCaption, String fieldCaption1,
                                    Int32 apiErrorCode)
                : base(primaryProperty, fieldCaption, fieldCaption1, apiErrorCode)
            {
                InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                ProjectEntity project = (ProjectEntity)context.Target;
                if (project.SecondLevelApproval && project.AltSecondLevelApprovalId.IsEmpty && !project.SecondLevelApprovalId.IsEmpty)
                {
                    if (PrimaryProperty.Name == "SecondLevelApproval")
                    {
                        // Same message as the other approver rule when attached to
                        // SecondLevelApproval. Otherwise 71420 is used.
                        string msg = PageContentNameValueList.GetStrings("90387").GetPageContentValue("90387");
                        context.AddErrorResult(this.PrimaryProperty, msg);
                        return;
                    }
                    string msg1 = PageContentNameValueList.GetStrings("71420").GetPageContentValue("71420");
                    context.AddErrorResult(this.PrimaryProperty, msg1);
                }
            }
        }

        /// <summary>
        /// With SecondLevelApproval on, flags both approvers being set to the same Guid.
        /// </summary>
        private class ValidateTimeApproversRule : CPBusinessRule
        {
            public ValidateTimeApproversRule(IPropertyInfo primaryProperty,
                                    String fieldCaption, String fieldCaption1,
                                    Int32 apiErrorCode)
                : base(primaryProperty, fieldCaption, fieldCaption1, apiErrorCode)
            {
                InputProperties = new List<IPropertyInfo> { primaryProperty };
            }
            protected override void Execute(IRuleContext context)
            {
                ProjectEntity project = (ProjectEntity)context.Target;
                // The two IsEmpty checks come before the Guid casts, so the DBValue comparison
                // only runs when both approvers hold a value.
                if (project.SecondLevelApproval && 
                    !project.SecondLevelApprovalId.IsEmpty && 
                    !project.AltSecondLevelApprovalId.IsEmpty &&
                    (Guid)project.SecondLevelApprovalId.DBValue == (Guid)project.AltSecondLevelApprovalId.DBValue)
                {
                    // The error is added only when the rule is attached to one of the two approver
                    // id properties. Attached to any other property, it adds nothing even when the
                    // ids match.
                    if (PrimaryProperty.Name == "SecondLevelApprovalId" || PrimaryProperty.Name == "AltSecondLevelApprovalId")
                    {
                        string msg = PageContentNameValueList.GetStrings("91211").GetPageContentValue("91211");
                        context.AddErrorResult(this.PrimaryProperty, msg);
                    }
                }
            }
        }

        /// <summary>
        /// Keeps ProjectValue within 0 to 9999999999999.99, both bounds allowed.
        /// </summary>
        private class ValidateProjectValueRule : CPBusinessRule
        {
            public ValidateProjectValueRule(IPropertyInfo primaryProperty,
                                    String fieldCaption, String fieldCaption1,
                                    Int32 apiErrorCode)
                : base(primaryProperty, fieldCaption, fieldCaption1, apiErrorCode)
            {
                InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                ProjectEntity project = (ProjectEntity)context.Target;
                Decimal maxValue = 9999999999999.99M;
                if (project.ProjectValue < 0 || project.ProjectValue > maxValue)
                {
                    // Under en-US formatting the upper bound appears in the message as
                    // 9,999,999,999,999.99.
                    string msg = PageContentNameValueList.GetStrings("97420").GetPageContentValue("97420", "0", maxValue.ToString("N"));
                    context.AddErrorResult(this.PrimaryProperty, msg);
                }
            }
        }

        /// <summary>
        /// Requires a positive ProjectValue when ForceProjectStatus is on and the status code is
        /// "C".
        /// </summary>
        private class ValidateProjectValueAndStatusRule : CPBusinessRule
        {
            public ValidateProjectValueAndStatusRule(IPropertyInfo primaryProperty,
                                    String fieldCaption, String fieldCaption1,
                                    Int32 apiErrorCode)
                : base(primaryProperty, fieldCaption, fieldCaption1, apiErrorCode)
            {
                InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                ProjectEntity project = (ProjectEntity)context.Target;
                // Examples: status "C" with value 0 fails, and 0.01 passes. With
                // ForceProjectStatus off, any value passes. A null DBValue casts to a null string,
                // which does not equal "C", so no error is added.
                if (project.ForceProjectStatus && (string)project.ProjectStatus.DBValue == "C" && project.ProjectValue <= 0)
                {
                    string msg = PageContentNameValueList.GetStrings("73321").GetPageContentValue("73321");
                    context.AddErrorResult(this.PrimaryProperty, msg);
                }
            }
        }

        /// <summary>
        /// Blocks switching Billable off while a matching non-committed invoice exists for the
        /// project.
        /// </summary>
        private class ValidateBillableChangeRule : CPBusinessRule
        {
            public ValidateBillableChangeRule(IPropertyInfo primaryProperty,
                                    String fieldCaption, String fieldCaption1,
                                    Int32 apiErrorCode)
                : base(primaryProperty, fieldCaption, fieldCaption1, apiErrorCode)
            {
                InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                ProjectEntity project = (ProjectEntity)context.Target;
                // Chooses the invoice type code from EngagementSplitBilling: "PS" when true, "P"
                // otherwise. The same code is passed to the check and used to pick the message.
                String invType = project.EngagementSplitBilling ? "PS" : "P";

                // The && operators short-circuit, so the invoice lookup runs only after Billable
                // is false and the rule is attached to Billable. Turning Billable on, or running
                // the rule for another property, never calls the command.
                if (!project.Billable &&
                    PrimaryProperty.Name == "Billable" &&
                    Albezo.CommonServices.Shared.CommandObjects.CheckCommand.HasNonCommittedInvoice(project.ProjectId, invType).Found)
                {
                    // Split-billing projects get entry 72082 and return. Other projects get 96132.
                    if (invType == "PS")
                    {
                        string msg = PageContentNameValueList.GetStrings("72082").GetPageContentValue("72082");
                        context.AddErrorResult(this.PrimaryProperty, msg);
                        return;
                    }
                    string msg1 = PageContentNameValueList.GetStrings("96132").GetPageContentValue("96132");
                    context.AddErrorResult(this.PrimaryProperty, msg1);
                }
            }
        }

        /// <summary>
        /// Collects every problem with changing ServiceSchedulerEnabled into one string and reports
        /// it as a single error.
        /// </summary>
        private class ValidateServiceSchedulerChangeRule : CPBusinessRule
        {
            public ValidateServiceSchedulerChangeRule(IPropertyInfo primaryProperty,
                                    Int32 apiErrorCode)
                : base(primaryProperty, String.Empty, String.Empty, apiErrorCode)
            {
                InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                ProjectEntity project = (ProjectEntity)context.Target;
                string msg = String.Empty;

                // For a new project the only check is the billing-office restriction, and it runs
                // only when the scheduler is enabled.
                if (project.IsNew)
                {
                    if (project.ServiceSchedulerEnabled && Albezo.CommonServices.Shared.CommandObjects.CheckCommand.BillingOfficeResourceRestriction(project.ProjectId).Found)
                    {
                        PageContentNameValueList guiLabels = PageContentNameValueList.GetStrings("68424");
                        msg += guiLabels.GetPageContentValue("68424");
                    }
                }
                else if(project.OriginalServiceSchedulerEnabled != project.ServiceSchedulerEnabled)
                { 
                    // For an existing project, checks run only when ServiceSchedulerEnabled
                    // differs from OriginalServiceSchedulerEnabled. An unchanged value adds
                    // nothing. Enabling runs up to five checks, and all five entries are loaded in
                    // one GetStrings call.
                    if (project.ServiceSchedulerEnabled)
                    {
                        PageContentNameValueList guiLabels = PageContentNameValueList.GetStrings("68424", "68425", "68426", "68427", "68428");

                        if (Albezo.CommonServices.Shared.CommandObjects.CheckCommand.ProjectHasAssignments(project.ProjectId).Found)
                        {
                            // Each of the first four findings ends with "\r\n", so findings appear
                            // on separate lines, and the last one is appended without a break. For
                            // example, if only assignments and a dependency are found, msg is the
                            // 68425 text, a line break, the 68428 text and a line break.
                            msg += guiLabels.GetPageContentValue("68425") + "\r\n";
                        }

                        if (Albezo.CommonServices.Shared.CommandObjects.CheckCommand.ProjectHasOpenTask(project.ProjectId).Found)
                        {
                            msg += guiLabels.GetPageContentValue("68426") + "\r\n";
                        }

                        if (Albezo.CommonServices.Shared.CommandObjects.CheckCommand.ProjectIsLinkedToMSP(project.ProjectId).Found)
                        {
                            msg += guiLabels.GetPageContentValue("68427") + "\r\n";
                        }

                        if (Albezo.CommonServices.Shared.CommandObjects.CheckCommand.ProjectHasDependency(project.ProjectId).Found)
                        {
                            msg += guiLabels.GetPageContentValue("68428") + "\r\n";
                        }

                        if (Albezo.CommonServices.Shared.CommandObjects.CheckCommand.ProjectHasResourceRestriction(project.ProjectId).Found)
                        {
                            msg += guiLabels.GetPageContentValue("68424");
                        }
                    }
                    else
                    {
                        // Disabling the scheduler runs only the assignments check, with its own
                        // entry 68429.
                        if (Albezo.CommonServices.Shared.CommandObjects.CheckCommand.ProjectHasAssignments(project.ProjectId).Found)
                        {
                            PageContentNameValueList guiLabels = PageContentNameValueList.GetStrings("68429");
                            msg += guiLabels.GetPageContentValue("68429");
                        }
                    }
                }

                // An empty msg means no check found anything, and no error is added.
                if (msg != String.Empty)
                {
                    context.AddErrorResult(this.PrimaryProperty, msg);
                }
            }
        }

        /// <summary>
        /// Requires split-bill override percentages to total 100. The constructor registers no
        /// input properties, and Execute reads the overrides directly from the project.
        /// </summary>
        private class ValidateSplitBillingOverrideRule : CPBusinessRule
        {
            public ValidateSplitBillingOverrideRule( IPropertyInfo primaryProperty, String fieldCaption,
                                                    Int32 apiErrorCode)
                : base(primaryProperty, String.Empty, fieldCaption, apiErrorCode)
            {
            }

            protected override void Execute(IRuleContext context)
            {
                ProjectEntity project = (ProjectEntity)context.Target;
                // Runs only for ExternalClient projects that are dirty and not deleted.
                if (project.ExternalClient && project.IsDirty && !project.IsDeleted)
                {
                    string msg = string.Empty;

                    // An empty override list skips the check entirely, so a project with no
                    // overrides passes.
                    if (project.SplitBillOverrides.Count() > 0)
                    {
                        PageContentNameValueList guiLabels = PageContentNameValueList.GetStrings("56401");
                        // Each Percentage is converted to decimal and the total is compared
                        // exactly with 100. For example, 60 and 40 pass, 60 and 30 total 90 and
                        // fail, and three overrides of 33.33 total 99.99 and fail.
                        if (project.SplitBillOverrides.Sum(t => Convert.ToDecimal(t.Percentage)) != 100)
                        {
                            msg += guiLabels.GetPageContentValue("56401");
                        }
                    }

                    if (msg != string.Empty)
                    {
                        context.AddErrorResult(msg);
                    }
                }
            }
        }

        /// <summary>
        /// Reports an error when the fiscal-period check finds gaps for the project and its
        /// FPBillingOfficeId.
        /// </summary>
        private class ValidateFPBillingOfficeRule : CPBusinessRule
        {
            public ValidateFPBillingOfficeRule(IPropertyInfo primaryProperty,
                                               String fieldCaption,
                                               String fieldCaption1,
                                               Int32 apiErrorCode)
                : base(primaryProperty, fieldCaption, fieldCaption1, apiErrorCode)
            {
                InputProperties = new List<IPropertyInfo> { primaryProperty };
            }

            protected override void Execute(IRuleContext context)
            {
                ProjectEntity project = (ProjectEntity)context.Target;
                // Skipped for unchanged or deleted projects, and for an FPBillingOfficeId equal to
                // Guid.Empty.
                if(project.IsDirty && !project.IsDeleted)
                { 
                    if (!project.FPBillingOfficeId.Equals(Guid.Empty))
                    {
                        // IsNew is passed to the check as 1 for a new project and 0 otherwise,
                        // together with the project id and billing office id.
                        var result = Albezo.CommonServices.Shared.CommandObjects.CheckCommand.ProjectFiscalPeriodsHaveGaps(project.ProjectId, project.FPBillingOfficeId, project.IsNew ? 1 : 0);
                        if (result.Found)
                        {
                            // This message is a literal string, not a PageContentNameValueList
                            // entry, so it is shown exactly as written.
                            string msg = "Fiscal periods have gaps.";
                            context.AddErrorResult(this.PrimaryProperty, msg);
                        }
                    }
                }
            }
        }
        #endregion

        #region Data Transfer Objects(DTO)
        #region TaskAssignmentResult DTO

        /// <summary>
        /// Holds customer and engagement id/name pairs, the taAssId Guid and two flags. The
        /// parameterless constructor leaves Guids empty, strings null and flags false. The other
        /// constructor sets each property from the parameter of the same name.
        /// </summary>
        public class TaskAssignmentResult
        {
            public Guid custId { get; set; }
            public String custName { get; set; }

            public Guid engId { get; set; }
            public String engName { get; set; }
            public Guid taAssId { get; set; }
            public Boolean forcePrjStatus { get; set; }

            public Boolean engSplitBilling { get; set; }

            public TaskAssignmentResult()
            {
            }

            public TaskAssignmentResult(Guid custId, String custName, 
                                        Guid engId, String engName, 
                                        Guid taAssId, Boolean forcePrjStatus, 
                                        Boolean engSplitBilling)
            {
                this.custId = custId;
                this.custName = custName;
                this.engId = engId;
                this.engName = engName;
                this.taAssId = taAssId;
                this.forcePrjStatus = forcePrjStatus;
                this.engSplitBilling = engSplitBilling;
            }
        }
        #endregion
        #region GetRequestNumberResult DTO

        /// <summary>
        /// Holds request, customer and engagement values plus a found flag. It has two constructors
        /// and no parameterless one.
        /// </summary>
        public class GetRequestNumberResult
        {
            public Guid requestId { get; set; }

            public String requestNumber { get; set; }

            public Guid customerId { get; set; }
            public String customerName { get; set; }
            public String customerAltName { get; set; }

            public String projectName { get; set; }

            public Guid engId { get; set; }

            public Boolean found { get; set; }

            public GetRequestNumberResult(Guid requestId, String requestNumber, 
                                          Guid customerId, String customerName, String customerAltName, 
                                          String projectName, 
                                          Guid engId, Boolean found)
            {
                this.requestId = requestId;
                this.requestNumber = requestNumber;
                this.customerId = customerId;
                this.customerName = customerName;
                this.customerAltName = customerAltName;
                this.projectName = projectName;
                this.engId = engId;
                this.found = found;
            }

            /// <summary>
            /// This form sets only requestNumber and found. requestId, customerId and engId stay
            /// Guid.Empty and the name strings stay null, so only these two properties carry data.
            /// </summary>
            public GetRequestNumberResult(String requestNumber, Boolean found)
            {
                this.requestNumber = requestNumber;
                this.found = found;
            }


        }
        #endregion
        #region BudgetAndRevisionhistoryInfoResult DTO

        /// <summary>
        /// Holds four Guid ids. Its only constructor takes all four, so an instance always gets
        /// every id at creation.
        /// </summary>
        public class BudgetAndRevisionhistoryInfoResult
        {
            public Guid budgetid { get; set; }

            public Guid engagementid { get; set; }

            public Guid revisionid { get; set; }

            public Guid billingofficeid { get; set; }

            public BudgetAndRevisionhistoryInfoResult(Guid budgetid, Guid engagementid, Guid revisionid, Guid billingofficeid)
            {
                this.budgetid = budgetid;
                this.engagementid = engagementid;
                this.revisionid = revisionid;
                this.billingofficeid = billingofficeid;
            }
        }
        #endregion
        #region NewProjectTaxationResult DTO

        /// <summary>
        /// Holds two "all" flags, location and work-code id/name pairs, and group and category
        /// Guids.
        /// </summary>
        public class NewProjectTaxationResult
        {
            public bool AllLocations { get; set; }
            public bool AllWorkCodes { get; set; }
            public Guid worklocationid { get; set; }
            public string WlName { get; set; }
            public Guid workcodeid { get; set; }
            public string WcName { get; set; }
            public Guid worklocationGroupId { get; set; }
            public Guid WorkcodeCategoryid { get; set; }
            public NewProjectTaxationResult(Boolean AllLocations, Boolean AllWorkCodes,
                                            Guid worklocationid, String WlName,
                                            Guid workcodeid, String WcName,
                                            Guid worklocationGroupId, Guid WorkcodeCategoryid)
            {
                // The parameters share the property names, so the bare name refers to the
                // parameter. The this qualifier is what makes each line write to the property.
                this.AllLocations = AllLocations;
                this.AllWorkCodes = AllWorkCodes;
                this.worklocationid = worklocationid;
                this.WlName = WlName;
                this.workcodeid = workcodeid;
                this.WcName = WcName;
                this.worklocationGroupId = worklocationGroupId;
                this.WorkcodeCategoryid = WorkcodeCategoryid;
            }
        }
        #endregion
        #region EngBillingOfficeResult DTO

        /// <summary>
        /// Pairs a billing office id with its Desc text, both set only through the constructor.
        /// </summary>
        public class EngBillingOfficeResult
        {
            public Guid BillingOfficeId { get; set; }

            public string Desc { get; set; }

            public EngBillingOfficeResult(Guid BillingOfficeId, string Desc)
            {
                this.BillingOfficeId = BillingOfficeId;
                this.Desc = Desc;
            }
        }
        #endregion
        #region EngCustomerResult DTO

        /// <summary>
        /// Holds a customer id and name plus the forcePrjStatus and engSplitBilling flags. There is
        /// no parameterless constructor.
        /// </summary>
        public class EngCustomerResult
        {
            public Guid custId { get; set; }
            public String custName { get; set; }
            public Boolean forcePrjStatus { get; set; }

            public Boolean engSplitBilling { get; set; }

            public EngCustomerResult(Guid custId, String custName, 
                                     Boolean forcePrjStatus, Boolean engSplitBilling)
            {
                this.custId = custId;
                this.custName = custName;
                this.forcePrjStatus = forcePrjStatus;
                this.engSplitBilling = engSplitBilling;
            }
        }
        #endregion
        #region LoadFromRequestResult DTO

        /// <summary>
        /// Carries the same values as TaskAssignmentResult without taAssId, and can only be built
        /// with all six values.
        /// </summary>
        public class LoadFromRequestResult
        {
            public Guid custId { get; set; }
            public String custName { get; set; }
            public Guid engId { get; set; }
            public String engName { get; set; }
            public Boolean forcePrjStatus { get; set; }

            public Boolean engSplitBilling { get; set; }

            public LoadFromRequestResult(Guid custId, String custName, 
                                         Guid engId, String engName, 
                                         Boolean forcePrjStatus, Boolean engSplitBilling)
            {
                this.custId = custId;
                this.custName = custName;
                this.engId = engId;
                this.engName = engName;
                this.forcePrjStatus = forcePrjStatus;
                this.engSplitBilling = engSplitBilling;
            }
        } 
        #endregion
        #endregion
    }
}
