/*
 * Builds the pull notifications for one resource from the reminder counts that the resource
 * reminder notification repository returns. GetAsync empties the shared result list, loads the
 * reminders and the workflow entity descriptions, then runs a fixed array of builder methods in
 * order. Each builder looks for the first reminder entry of its own type with a positive
 * TotalRecords and, if one is found, appends one PullNotification. Subjects come from page content
 * strings that are fetched lazily in a single batch on first use and kept for the life of the
 * instance. Several builders gate their link on a CPFeatures check and mark the entry Disabled
 * instead of leaving it out, and the finished list is returned as an already completed task.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;
using Albezo.BusinessServices.Reminder;
using Albezo.BusinessServices.Repositories.ResourceReminder;
using Albezo.BusinessServices.WebEntities.ResourceReminder;
using Albezo.CommonServices;
using Albezo.CommonServices.BO.Globalization;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.Notifications;
using Albezo.CommonServices.Shared.NameValueLists;
using Albezo.WebApi.Models.Notifications;
using Albezo.WebApi.Models.Shell;
using ExecutionContext = Albezo.CommonServices.Framework.ExecutionContext;

namespace Albezo.BusinessServices.PullNotifications
{
    /// <summary>
    /// Instance state (the result list, the workflow descriptions and the cached content strings)
    /// is filled by GetAsync and read by the private builders. The builders therefore only work as
    /// intended when GetAsync calls them after its setup steps.
    /// </summary>
    public class LegacyRemindersNotificationProvider : IPullNotificationProvider
    {
        /// <summary>
        /// Content strings are fetched on the first Subject lookup, not in the constructor. A call
        /// that finds no qualifying reminder never asks the content list for strings.
        /// </summary>
        private readonly Lazy<PageContentNameValueList> _contentStrings;
        /// <summary>
        /// Every builder appends to this one list. GetAsync empties it at the start of each call
        /// and returns this same list instance as its result.
        /// </summary>
        private readonly IList<PullNotification> _notifications = new List<PullNotification>();
        private readonly IPageContentNameValueList _pageContentNameValueList;
        private readonly IResourceReminderNotificationRepository _resourceReminderNotificationRepository;
        /// <summary>
        /// Workflow entity descriptions keyed by the upper-case entity name. The dictionary is
        /// replaced on every GetAsync call before the builders run, and
        /// GetWorkflowEntityDescription treats a null value as "no descriptions".
        /// </summary>
        private IDictionary<string, string> _workflowEnities;

        public LegacyRemindersNotificationProvider(IPageContentNameValueList pageContentNameValueList, IResourceReminderNotificationRepository resourceReminderNotificationRepository)
        {
            // Both dependencies are required, and a null argument throws ArgumentNullException
            // with the parameter name.
            _pageContentNameValueList = pageContentNameValueList ?? throw new ArgumentNullException("pageContentNameValueList");
            _resourceReminderNotificationRepository = resourceReminderNotificationRepository ?? throw new ArgumentNullException("resourceReminderNotificationRepository");
            // PublicationOnly lets several threads run ContentStringFactory at once and keeps the
            // first value published. An exception from the factory is not cached, so a later
            // access runs the factory again.
            _contentStrings = new Lazy<PageContentNameValueList>(ContentStringFactory, LazyThreadSafetyMode.PublicationOnly);
        }

        /// <summary>
        /// Every Subject lookup goes through this property, so the first lookup triggers the single
        /// batch fetch.
        /// </summary>
        private PageContentNameValueList ContentStrings => _contentStrings.Value;

        /// <summary>
        /// Runs synchronously and wraps the list in a completed task. The order of steps matters:
        /// the list is cleared, then reminders and workflow descriptions are loaded, then the
        /// builders run. The builders append to the list and read the descriptions, so that setup
        /// must come first.
        /// </summary>
        public Task<IEnumerable<PullNotification>> GetAsync(ExecutionContext executionContext)
        {
            // Checked first because ResourceId, Language and IsItd are all read from the context
            // below.
            if (executionContext == null)
            {
                throw new ArgumentNullException(nameof(executionContext));
            }
            //clear items from previous requests
            _notifications.Clear();

            // One repository call per request returns all reminder counts for the current
            // resource, and each builder then picks its own entry from this object.
            ResourceReminderNotifications notifications = _resourceReminderNotificationRepository.Get(executionContext.ResourceId);
            // Loaded before the null check below, so the description list is fetched even when the
            // repository returns no reminders.
            _workflowEnities = GetWorkflowEntities(executionContext);

            // The array order sets the order in which entries are appended, and it matches
            // DisplayOrder 1 to 22, from TimeApprove at 1 to RequestedResourceChangesFailed at 22.
            // A builder whose type is absent adds nothing, and the later builders still run. A
            // builder method is only invoked if it is listed here.
            Action<ResourceReminderNotifications, IExecutionContext>[] functions = new Action<ResourceReminderNotifications, IExecutionContext>[]
            {
                TimeApprove,
                ExpenseReportApprove,
                InvoiceApprove,
                CreditNoteApprove,
                OpportunityWorkflow,
                ProjectWorkflow,
                RequestWorkflow,
                ResourceRequestWorkflow,
                UnsubmittedTime,
                RejectedTime,
                UnsubmittedExpenseReports,
                RejectedExpense,
                RejectedExpenseReport,
                UnsubmittedExpense,
                ApprovedExpenseReport,
                KnowledgeItemAccessRequest,
                SupportItemApprove,
                OpenRequests,
                RejectedRequests,
                LateTask,
                UnstatusedTask,
                RequestedResourceChangesFailed
            };
            // With no reminder data, the emptied list is returned and no builder runs.
            if (notifications == null)
            {
                return System.Threading.Tasks.Task.FromResult((IEnumerable<PullNotification>)_notifications);
            }
            // Each builder adds at most one notification, so the result holds between zero and 22
            // entries.
            foreach (Action<ResourceReminderNotifications, IExecutionContext> function in functions)
            {
                function(notifications, executionContext);
            }

            return System.Threading.Tasks.Task.FromResult((IEnumerable<PullNotification>)_notifications);
        }

        /// <summary>
        /// Requests every content ID in one GetPageContentStrings call. Each ID that the builders
        /// below pass to GetPageContentValue appears in this array.
        /// </summary>
        private PageContentNameValueList ContentStringFactory()
        {
            return _pageContentNameValueList.GetPageContentStrings(new[]
            {
                90530,
                63466,
                63488,
                63489,
                63490,
                64182,
                90197,
                90532,
                66155,
                66156,
                90535,
                90536,
                66158,
                90538,
                90546,
                90550,
                90553,
                90556,
                66157,
                90566,
                90568,
                90569,
                90579,
                90627,
                90628,
                92198,
                92659,
                92837,
                92838,
                92881,
                94035,
                50753,
                50748,
                50751,
                50746,
                98493,
                98334,
                98335,
                98882,
                66150,
                90398,
                96501,
                203687,
                203747,
                66522,
                66151,
                66152,
                66153,
                66154,
                66167,
                66168,
                66169,
                66170,
                66171,
                66172,
                66234,
                66235,
                66262
            });
        }

        private void ApprovedAttachmentAccessRequests(ResourceReminders reminders, IExecutionContext executionContext)
        {
            if (!reminders.IsApprovedKMAttAccessReq)
            {
                return;
            }

            _notifications.Add(new PullNotification
            {
                PullNotificationType = GetCaller(),
                Priority = Priority.Normal,
                Subject = ContentStrings.GetPageContentValue(92838, string.Empty).Replace("</a>", string.Empty),
                TargetUri = "/Request_Approval/ApprovedAttachmentRequests.asp",
                UriParams = new Dictionary<string, string>
                {
                    {"resId", $"{executionContext.ResourceId}"},
                    {"u", $"{executionContext.ResourceId}"}
                }
            });
        }

        /// <summary>
        /// This is the shared builder pattern. The null-conditional chain means null reminders or a
        /// null Notifications list yield nothing. Only the first entry of the type with a positive
        /// count is used: if entries of this type have counts 0 and then 4, the one with 4 is
        /// taken. When the VEX check fails, the entry is still added, but with Disabled set and no
        /// TargetUri or UriParams, so it keeps its count and has no target.
        /// </summary>
        private void ApprovedExpenseReport(ResourceReminderNotifications reminders, IExecutionContext executionContext)
        {
            var notification = reminders?.Notifications?.FirstOrDefault(n => n.NotificationType == ResourceReminderNotificationTypes.ExpenseReportApproved && n.TotalRecords > 0);
            if (notification == null)
            {
                return;
            }
            bool canApproveExpRep = CPFeatures.CheckFeature(executionContext.ResourceId, "VEX", false, true);
            // UriParams carries the integer value of ExpenseStatus.Approved as the action
            // parameter. The entry sits at DisplayOrder 15.
            _notifications.Add(new PullNotification
            {
                PullNotificationType = GetCaller(),
                Priority = Priority.Normal,
                Subject = ContentStrings.GetPageContentValue(66168),
                TargetUri = canApproveExpRep ? "/Core/Forms/frExpenseReportStatus.aspx?action=2" : null,
                UriParams =
                    canApproveExpRep ? new Dictionary<string, string> { { "action", ((int)ExpenseStatus.Approved).ToString() } } : null,
                DisplayOrder = 15,
                Disabled = !canApproveExpRep,
                TotalRecords = notification.TotalRecords,
                DiscoveredOn = notification.DiscoveredOn
            });
        }

        /// <summary>
        /// Uses the same VI feature check as InvoiceApprove. A failed check keeps the entry with
        /// Disabled set and a null TargetUri, at Low priority and DisplayOrder 4.
        /// </summary>
        private void CreditNoteApprove(ResourceReminderNotifications reminders, IExecutionContext executionContext)
        {
            var notification = reminders?.Notifications?.FirstOrDefault(n => n.NotificationType == ResourceReminderNotificationTypes.CreditNoteApprove && n.TotalRecords > 0);
            if (notification == null)
            {
                return;
            }
            bool canCreditNote = CPFeatures.CheckFeature(executionContext.ResourceId, "VI", false, true);
            _notifications.Add(new PullNotification
            {
                PullNotificationType = GetCaller(),
                Priority = Priority.Low,
                Subject = ContentStrings.GetPageContentValue(66155),
                TargetUri = canCreditNote ? "/Core/Report/vwApproveCredit.asp" : null,
                DisplayOrder = 4,
                Disabled = !canCreditNote,
                TotalRecords = notification.TotalRecords,
                DiscoveredOn = notification.DiscoveredOn
            });
        }

        /// <summary>
        /// Adds the ExpenseReport entry at DisplayOrder 2. The EA feature check decides whether it
        /// links to the expense report chooser or is added disabled with no target.
        /// </summary>
        private void ExpenseReportApprove(ResourceReminderNotifications reminders, IExecutionContext executionContext)
        {
            var notification = reminders?.Notifications?.FirstOrDefault(n => n.NotificationType == ResourceReminderNotificationTypes.ExpenseReport && n.TotalRecords > 0);
            if (notification == null)
            {
                return;
            }
            bool canApproveExpRep = CPFeatures.CheckFeature(executionContext.ResourceId, "EA", false, true);
            _notifications.Add(new PullNotification
            {
                PullNotificationType = GetCaller(),
                Priority = Priority.Low,
                Subject = ContentStrings.GetPageContentValue(66154),
                TargetUri = canApproveExpRep ? "/Core/Report/uiChooseExpenseRpt.aspx" : null,
                DisplayOrder = 2,
                Disabled = !canApproveExpRep,
                TotalRecords = notification.TotalRecords,
                DiscoveredOn = notification.DiscoveredOn
            });
        }

        private void ExpenseReportsPendingFinancialApproval(ResourceReminders reminders,
            IExecutionContext executionContext)
        {
            if (!reminders.IsPendingFinanceExpRep)
            {
                return;
            }

            _notifications.Add(new PullNotification
            {
                PullNotificationType = GetCaller(),
                Priority = Priority.Normal,
                Subject = ContentStrings.GetPageContentValue(90556, string.Empty).Replace("</a>", string.Empty),
                TargetUri = reminders.IsViewExpFeature ? "/Core/Forms/frExpenseReportStatus.aspx" : null,
                UriParams =
                    reminders.IsViewExpFeature
                        ? new Dictionary<string, string> {{"action", ((int)ExpenseStatus.PendingFinancialApproval).ToString()}}
                        : null
            });
        }
        /// <summary>
        /// CallerMemberName supplies the calling member's name at the call site, so a call from
        /// inside TimeApprove returns "TimeApprove". PullNotificationType therefore equals the
        /// builder's method name, and renaming a builder changes the type string its notifications
        /// carry.
        /// </summary>
        private static string GetCaller([CallerMemberName] string caller = null)
        {
            return caller;
        }

        /// <summary>
        /// The VI feature check decides between the invoice approval link and a disabled entry
        /// without a target. The entry has Low priority and DisplayOrder 3.
        /// </summary>
        private void InvoiceApprove(ResourceReminderNotifications reminders, IExecutionContext executionContext)
        {
            var notification = reminders?.Notifications?.FirstOrDefault(n => n.NotificationType == ResourceReminderNotificationTypes.InvoiceApprove && n.TotalRecords > 0);
            if (notification == null)
            {
                return;
            }
            bool canCreateInvoice = CPFeatures.CheckFeature(executionContext.ResourceId, "VI", false, true);
            _notifications.Add(new PullNotification
            {
                PullNotificationType = GetCaller(),
                Priority = Priority.Low,
                Subject = ContentStrings.GetPageContentValue(66156),
                TargetUri = canCreateInvoice ? "/Core/Report/vwApproveInvoices.asp" : null,
                DisplayOrder = 3,
                Disabled = !canCreateInvoice,
                TotalRecords = notification.TotalRecords,
                DiscoveredOn = notification.DiscoveredOn
            });
        }

        /// <summary>
        /// Has no feature check, so a positive count always produces a linked entry. The
        /// view=resource pair appears both in TargetUri and in UriParams.
        /// </summary>
        private void KnowledgeItemAccessRequest(ResourceReminderNotifications reminders, IExecutionContext executionContext)
        {
            var notification = reminders?.Notifications?.FirstOrDefault(n => n.NotificationType == ResourceReminderNotificationTypes.KnowledgeItemAccessRequest && n.TotalRecords > 0);
            if (notification == null)
            {
                return;
            }
            _notifications.Add(new PullNotification
            {
                PullNotificationType = GetCaller(),
                Priority = Priority.Low,
                Subject = ContentStrings.GetPageContentValue(66169),
                TargetUri = "/Request_Approval/uiApprovalListRQ.asp?view=resource",
                DisplayOrder = 16,
                UriParams = new Dictionary<string, string> { { "view", "resource" } },
                TotalRecords = notification.TotalRecords,
                DiscoveredOn = notification.DiscoveredOn
            });
        }

        private void LateTasks(ResourceReminders reminders, IExecutionContext executionContext)
        {
            if (!reminders.IsTasksLate)
            {
                return;
            }

            _notifications.Add(new PullNotification
            {
                PullNotificationType = GetCaller(),
                Priority = Priority.Normal,
                Subject = ContentStrings.GetPageContentValue(90579, string.Empty).Replace("</a>", string.Empty),
                TargetUri = "/core/forms/frLateTasks.asp"
            });
        }

        private void NewTeamsItems(ResourceReminders reminders, IExecutionContext executionContext)
        {
            if (!reminders.IsNewWebItem)
            {
                return;
            }

            _notifications.Add(new PullNotification
            {
                PullNotificationType = GetCaller(),
                Priority = Priority.Normal,
                Subject = ContentStrings.GetPageContentValue(90628, string.Empty).Replace("</a>", string.Empty),
                TargetUri = "/Core/Forms/frNewItems.asp"
            });
        }

        /// <summary>
        /// The resource id is concatenated straight into TargetUri, with an empty resName and no
        /// UriParams. For resource 42, the target is
        /// /HelpDesk/rpHelpDeskHomePage.asp?resId=42&amp;resName=&amp;resType=R.
        /// </summary>
        private void OpenRequests(ResourceReminderNotifications reminders, IExecutionContext executionContext)
        {
            var notification = reminders?.Notifications?.FirstOrDefault(n => n.NotificationType == ResourceReminderNotificationTypes.OpenRequests && n.TotalRecords > 0);
            if (notification == null)
            {
                return;
            }
            _notifications.Add(new PullNotification
            {
                PullNotificationType = GetCaller(),
                Priority = Priority.Normal,
                Subject = ContentStrings.GetPageContentValue(66167),
                TargetUri = "/HelpDesk/rpHelpDeskHomePage.asp?resId=" + executionContext.ResourceId + "&resName=&resType=R",
                DisplayOrder = 18,
                TotalRecords = notification.TotalRecords,
                DiscoveredOn = notification.DiscoveredOn
            });
        }

        /// <summary>
        /// The four workflow builders share content ID 66150 and differ only in the description
        /// passed with it, the entity query value and DisplayOrder 5 to 8. Here
        /// WorkflowEntityType.Opportunity is looked up under the key OPPORTUNITY, which matches the
        /// entity value.
        /// </summary>
        private void OpportunityWorkflow(ResourceReminderNotifications reminders, IExecutionContext executionContext)
        {
            var notification = reminders?.Notifications?.FirstOrDefault(n => n.NotificationType == ResourceReminderNotificationTypes.OpportunityWorkflow && n.TotalRecords > 0);
            if (notification == null)
            {
                return;
            }
            _notifications.Add(new PullNotification
            {
                PullNotificationType = GetCaller(),
                Priority = Priority.Low,
                Subject = ContentStrings.GetPageContentValue(66150, GetWorkflowEntityDescription(WorkflowEntityType.Opportunity)),
                TargetUri = "/Core/UI/rpWorkflow.aspx?entity=OPPORTUNITY",
                UriParams = new Dictionary<string, string> { { "entity", "OPPORTUNITY" } },
                DisplayOrder = 5,
                TotalRecords = notification.TotalRecords,
                DiscoveredOn = notification.DiscoveredOn
            });
        }

        /// <summary>
        /// This is the project workflow entry at DisplayOrder 6. Its description key is PROJECT,
        /// the same as its entity query value.
        /// </summary>
        private void ProjectWorkflow(ResourceReminderNotifications reminders, IExecutionContext executionContext)
        {
            var notification = reminders?.Notifications?.FirstOrDefault(n => n.NotificationType == ResourceReminderNotificationTypes.ProjectWorkflow && n.TotalRecords > 0);
            if (notification == null)
            {
                return;
            }
            _notifications.Add(new PullNotification
            {
                PullNotificationType = GetCaller(),
                Priority = Priority.Low,
                Subject = ContentStrings.GetPageContentValue(66150, GetWorkflowEntityDescription(WorkflowEntityType.Project)),
                TargetUri = "/Core/UI/rpWorkflow.aspx?entity=PROJECT",
                UriParams = new Dictionary<string, string> { { "entity", "PROJECT" } },
                DisplayOrder = 6,
                TotalRecords = notification.TotalRecords,
                DiscoveredOn = notification.DiscoveredOn
            });
        }

        private void RejectedAttachmentAccessRequests(ResourceReminders reminders,
            IExecutionContext executionContext)
        {
            if (!reminders.IsApprovedKMAttAccessReq)
            {
                return;
            }

            _notifications.Add(new PullNotification
            {
                PullNotificationType = GetCaller(),
                Priority = Priority.Normal,
                Subject = ContentStrings.GetPageContentValue(92837, string.Empty).Replace("</a>", string.Empty),
                TargetUri = "/Request_Approval/RejectedAttachmentRequests.asp",
                UriParams = new Dictionary<string, string>
                {
                    {"resId", $"{executionContext.ResourceId}"},
                    {"u", $"{executionContext.ResourceId}"}
                }
            });
        }

        /// <summary>
        /// The VEX check gates the link, and the action parameter is the integer value of
        /// ExpenseStatus.Rejected. The entry has Normal priority and DisplayOrder 13.
        /// </summary>
        private void RejectedExpenseReport(ResourceReminderNotifications reminders, IExecutionContext executionContext)
        {
            var notification = reminders?.Notifications?.FirstOrDefault(n => n.NotificationType == ResourceReminderNotificationTypes.ExpenseReportRejected && n.TotalRecords > 0);
            if (notification == null)
            {
                return;
            }
            bool canEditExpRep = CPFeatures.CheckFeature(executionContext.ResourceId, "VEX", false, true);
            _notifications.Add(new PullNotification
            {
                PullNotificationType = GetCaller(),
                Priority = Priority.Normal,
                Subject = ContentStrings.GetPageContentValue(66157),
                TargetUri = canEditExpRep ? "/Core/Forms/frExpenseReportStatus.aspx?action=4" : null,
                UriParams =
                    canEditExpRep
                        ? new Dictionary<string, string> { { "action", ((int)ExpenseStatus.Rejected).ToString() } }
                        : null,
                DisplayOrder = 13,
                Disabled = !canEditExpRep,
                TotalRecords = notification.TotalRecords,
                DiscoveredOn = notification.DiscoveredOn
            });
        }

        /// <summary>
        /// Calls the two-argument CheckFeature overload, while the other VEX checks in this class
        /// also pass false and true. Its result alone decides between the expense sheet link and a
        /// disabled entry. No UriParams are set in either case.
        /// </summary>
        private void RejectedExpense(ResourceReminderNotifications reminders, IExecutionContext executionContext)
        {
            var notification = reminders?.Notifications?.FirstOrDefault(n => n.NotificationType == ResourceReminderNotificationTypes.ExpenseRejected && n.TotalRecords > 0);
            if (notification == null)
            {
                return;
            }
            bool isResultStatusEditableField = CPFeatures.CheckFeature(executionContext.ResourceId, "VEX");
            _notifications.Add(new PullNotification
            {
                PullNotificationType = GetCaller(),
                Priority = Priority.Normal,
                Subject = ContentStrings.GetPageContentValue(66151),
                TargetUri =
                    isResultStatusEditableField
                        ? "/core/Expense/vwExpenseSheet.aspx?rbyid=&cusid=&engid=&prjid="
                        : null,
                DisplayOrder = 12,
                Disabled = !isResultStatusEditableField,
                TotalRecords = notification.TotalRecords,
                DiscoveredOn = notification.DiscoveredOn

            });
        }

        /// <summary>
        /// Has no feature check: it links to the rejected requests report at DisplayOrder 19
        /// whenever a RejectedRequests entry has a positive count.
        /// </summary>
        private void RejectedRequests(ResourceReminderNotifications reminders, IExecutionContext executionContext)
        {
            var notification = reminders?.Notifications?.FirstOrDefault(n => n.NotificationType == ResourceReminderNotificationTypes.RejectedRequests && n.TotalRecords > 0);
            if (notification == null)
            {
                return;
            }
            _notifications.Add(new PullNotification
            {
                PullNotificationType = GetCaller(),
                Priority = Priority.Normal,
                Subject = ContentStrings.GetPageContentValue(66170),
                TargetUri = "/HelpDesk/rpAllRequestsByRejectStatus.asp",
                DisplayOrder = 19,
                TotalRecords = notification.TotalRecords,
                DiscoveredOn = notification.DiscoveredOn
            });
        }

        /// <summary>
        /// The description key comes from WorkflowEntityType.HelpDeskRequest, so it is looked up as
        /// HELPDESKREQUEST, while the entity query value stays REQUEST.
        /// </summary>
        private void RequestWorkflow(ResourceReminderNotifications reminders, IExecutionContext executionContext)
        {
            var notification = reminders?.Notifications?.FirstOrDefault(n => n.NotificationType == ResourceReminderNotificationTypes.RequestWorkflow && n.TotalRecords > 0);
            if (notification == null)
            {
                return;
            }
            _notifications.Add(new PullNotification
            {
                PullNotificationType = GetCaller(),
                Priority = Priority.Low,
                Subject = ContentStrings.GetPageContentValue(66150, GetWorkflowEntityDescription(WorkflowEntityType.HelpDeskRequest)),
                TargetUri = "/Core/UI/rpWorkflow.aspx?entity=REQUEST",
                UriParams = new Dictionary<string, string> { { "entity", "REQUEST" } },
                DisplayOrder = 7,
                TotalRecords = notification.TotalRecords,
                DiscoveredOn = notification.DiscoveredOn
            });
        }

        private void ResourceDemandScenariosToApprove(ResourceReminders reminders,
            IExecutionContext executionContext)
        {
            if (!reminders.IsDemandApprovalFeature || !reminders.IsDemandScenario)
            {
                return;
            }

            _notifications.Add(new PullNotification
            {
                PullNotificationType = GetCaller(),
                Priority = Priority.Normal,
                Subject = ContentStrings.GetPageContentValue(98493, string.Empty).Replace("</a>", string.Empty),
                TargetUri = reminders.IsRMVFeature ? "/Core/ResourceDemand/uiAListDS.asp" : null
            });
        }

        /// <summary>
        /// The description key is RESOURCEREQUEST, from the enum name ResourceRequest in upper
        /// case. This entry sits at DisplayOrder 8.
        /// </summary>
        private void ResourceRequestWorkflow(ResourceReminderNotifications reminders, IExecutionContext executionContext)
        {
            var notification = reminders?.Notifications?.FirstOrDefault(n => n.NotificationType == ResourceReminderNotificationTypes.ResourceRequestWorkflow && n.TotalRecords > 0);
            if (notification == null)
            {
                return;
            }
            _notifications.Add(new PullNotification
            {
                PullNotificationType = GetCaller(),
                Priority = Priority.Low,
                Subject = ContentStrings.GetPageContentValue(66150, GetWorkflowEntityDescription(WorkflowEntityType.ResourceRequest)),
                TargetUri = "/Core/UI/rpWorkflow.aspx?entity=RESOURCEREQUEST",
                UriParams = new Dictionary<string, string> { { "entity", "RESOURCEREQUEST" } },
                DisplayOrder = 8,
                TotalRecords = notification.TotalRecords,
                DiscoveredOn = notification.DiscoveredOn
            });
        }

        /// <summary>
        /// Has no feature check. Like KnowledgeItemAccessRequest, it puts view=resource both in
        /// TargetUri and in UriParams, here at DisplayOrder 17.
        /// </summary>
        private void SupportItemApprove(ResourceReminderNotifications reminders, IExecutionContext executionContext)
        {
            var notification = reminders?.Notifications?.FirstOrDefault(n => n.NotificationType == ResourceReminderNotificationTypes.SupportItemApprove && n.TotalRecords > 0);
            if (notification == null)
            {
                return;
            }
            _notifications.Add(new PullNotification
            {
                PullNotificationType = GetCaller(),
                Priority = Priority.Low,
                Subject = ContentStrings.GetPageContentValue(66171),
                TargetUri = "/KB_Approval/uiApprovalListKB.aspx?view=resource",
                DisplayOrder = 17,
                UriParams = new Dictionary<string, string> { { "view", "resource" } },
                TotalRecords = notification.TotalRecords,
                DiscoveredOn = notification.DiscoveredOn
            });
        }

        /// <summary>
        /// Runs first and takes DisplayOrder 1. There is no feature check, so a positive
        /// TimeApprove count always yields a link to the time approval list.
        /// </summary>
        private void TimeApprove(ResourceReminderNotifications reminders, IExecutionContext executionContext)
        {
            var notification = reminders?.Notifications?.FirstOrDefault(n => n.NotificationType == ResourceReminderNotificationTypes.TimeApprove && n.TotalRecords > 0);
            if (notification == null)
            {
                return;
            }
            _notifications.Add(new PullNotification
            {
                PullNotificationType = GetCaller(),
                Priority = Priority.Low,
                Subject = ContentStrings.GetPageContentValue(66522),
                TargetUri = "/Time_Approval/TimeApprovalList.aspx",
                DisplayOrder = 1,
                TotalRecords = notification.TotalRecords,
                DiscoveredOn = notification.DiscoveredOn
            });
        }

        /// <summary>
        /// Needs both a positive UnsubmittedTime entry and a Data value whose text
        /// DateTime.TryParse accepts under the current culture. If parsing fails, nothing is added.
        /// Priority is copied from the repository entry instead of being fixed.
        /// </summary>
        private void UnsubmittedTime(ResourceReminderNotifications reminders, IExecutionContext executionContext)
        {
            var notification = reminders?.Notifications?.FirstOrDefault(n => n.NotificationType == ResourceReminderNotificationTypes.UnsubmittedTime && n.TotalRecords > 0);
            DateTime date;
            // The || short-circuits, so Data is only read after an entry has been found.
            if (notification == null || !DateTime.TryParse(notification.Data.ToString(), out date))
            {
                return;
            }
            // The parsed date is split into day, month and year strings without padding, so day 5
            // becomes "5". Navigation uses TargetRoute with the main frame instead of a TargetUri.
            _notifications.Add(new PullNotification
            {
                PullNotificationType = GetCaller(),
                Priority = notification.Priority,
                Subject = ContentStrings.GetPageContentValue(66152),
                TargetRoute = Route.Timesheet,
                UriParams = new Dictionary<string, string>
                {
                    {"interval", "unsubmit"},
                    {"day", date.Day.ToString()},
                    {"month", date.Month.ToString()},
                    {"year", date.Year.ToString()}
                },
                TargetFrame = "main",
                DisplayOrder = 9,
                TotalRecords = notification.TotalRecords,
                DiscoveredOn = notification.DiscoveredOn
            });
        }

        /// <summary>
        /// Mirrors UnsubmittedTime, but with interval rejected, DisplayOrder 10 and a fixed High
        /// priority. It is the only builder run by GetAsync that uses High.
        /// </summary>
        private void RejectedTime(ResourceReminderNotifications reminders, IExecutionContext executionContext)
        {
            var notification = reminders?.Notifications?.FirstOrDefault(n => n.NotificationType == ResourceReminderNotificationTypes.RejectedTime && n.TotalRecords > 0);
            DateTime date;
            if (notification == null || !DateTime.TryParse(notification.Data.ToString(), out date))
            {
                return;
            }
            _notifications.Add(new PullNotification
            {
                PullNotificationType = GetCaller(),
                Priority = Priority.High,
                Subject = ContentStrings.GetPageContentValue(66153),
                TargetRoute = Route.Timesheet,
                UriParams = new Dictionary<string, string>
                {
                    {"interval", "rejected"},
                    {"day", date.Day.ToString()},
                    {"month", date.Month.ToString()},
                    {"year", date.Year.ToString()}
                },
                TargetFrame = "main",
                DisplayOrder = 10,
                TotalRecords = notification.TotalRecords,
                DiscoveredOn = notification.DiscoveredOn
            });
        }

        private void TimeDelegation(ResourceReminders reminders, IExecutionContext executionContext)
        {
            if (string.IsNullOrEmpty(reminders.DelegatedApproval))
            {
                return;
            }

            _notifications.Add(new PullNotification
            {
                PullNotificationType = GetCaller(),
                Priority = Priority.Normal,
                Subject = ContentStrings.GetPageContentValue(63488, reminders.DelegatedApproval, string.Empty).Replace("</a>", string.Empty),
            });
        }

        /// <summary>
        /// The VEX check gates the link, and the action parameter is the integer value of
        /// ExpenseStatus.AttentionNeeded. The entry sits at DisplayOrder 11.
        /// </summary>
        private void UnsubmittedExpenseReports(ResourceReminderNotifications reminders, IExecutionContext executionContext)
        {
            var notification = reminders?.Notifications?.FirstOrDefault(n => n.NotificationType == ResourceReminderNotificationTypes.UnsubmittedExpenseReports && n.TotalRecords > 0);
            if (notification == null)
            {
                return;
            }
            bool canSubmitExpRep = CPFeatures.CheckFeature(executionContext.ResourceId, "VEX", false, true);
            _notifications.Add(new PullNotification
            {
                PullNotificationType = GetCaller(),
                Priority = Priority.Normal,
                Subject = ContentStrings.GetPageContentValue(66158),
                TargetUri = canSubmitExpRep ? "/Core/Forms/frExpenseReportStatus.aspx?action=5" : null,
                UriParams =
                    canSubmitExpRep
                        ? new Dictionary<string, string> { { "action", ((int)ExpenseStatus.AttentionNeeded).ToString() } }
                        : null,
                DisplayOrder = 11,
                Disabled = !canSubmitExpRep,
                TotalRecords = notification.TotalRecords,
                DiscoveredOn = notification.DiscoveredOn
            });
        }

        /// <summary>
        /// Has Low priority at DisplayOrder 20 and links to the late tasks form without a feature
        /// check.
        /// </summary>
        private void LateTask(ResourceReminderNotifications reminders, IExecutionContext executionContext)
        {
            var notification = reminders?.Notifications?.FirstOrDefault(n => n.NotificationType == ResourceReminderNotificationTypes.LateTask && n.TotalRecords > 0);
            if (notification == null)
            {
                return;
            }
            _notifications.Add(new PullNotification
            {
                PullNotificationType = GetCaller(),
                Priority = Priority.Low,
                Subject = ContentStrings.GetPageContentValue(66262),
                TargetUri = "/core/forms/frLateTasks.asp",
                DisplayOrder = 20,
                TotalRecords = notification.TotalRecords,
                DiscoveredOn = notification.DiscoveredOn
            });
        }

        /// <summary>
        /// Has no feature check. It links to the status form with locked tasks included, at
        /// DisplayOrder 21.
        /// </summary>
        private void UnstatusedTask(ResourceReminderNotifications reminders, IExecutionContext executionContext)
        {
            var notification = reminders?.Notifications?.FirstOrDefault(n => n.NotificationType == ResourceReminderNotificationTypes.UnstatusedTask && n.TotalRecords > 0);
            if (notification == null)
            {
                return;
            }
            _notifications.Add(new PullNotification
            {
                PullNotificationType = GetCaller(),
                Priority = Priority.Normal,
                Subject = ContentStrings.GetPageContentValue(66234),
                TargetUri = "/core/forms/frNeedStatus.asp?includeLockedTask=1",
                DisplayOrder = 21,
                TotalRecords = notification.TotalRecords,
                DiscoveredOn = notification.DiscoveredOn
            });
        }

        /// <summary>
        /// Is the last builder in GetAsync's array, at DisplayOrder 22, and links to the log report
        /// without a feature check.
        /// </summary>
        private void RequestedResourceChangesFailed(ResourceReminderNotifications reminders, IExecutionContext executionContext)
        {
            var notification = reminders?.Notifications?.FirstOrDefault(n => n.NotificationType == ResourceReminderNotificationTypes.RequestedResourceChangesFailed && n.TotalRecords > 0);
            if (notification == null)
            {
                return;
            }
            _notifications.Add(new PullNotification
            {
                PullNotificationType = GetCaller(),
                Priority = Priority.Normal,
                Subject = ContentStrings.GetPageContentValue(66235),
                TargetUri = "/Reports/rpLogReport.asp",
                DisplayOrder = 22,
                TotalRecords = notification.TotalRecords,
                DiscoveredOn = notification.DiscoveredOn
            });
        }

        /// <summary>
        /// The VEX check gates the link. When allowed, UriParams lists the same five keys that
        /// appear empty in the TargetUri query string, each with an empty value. When not allowed,
        /// both are null and the entry is disabled.
        /// </summary>
        private void UnsubmittedExpense(ResourceReminderNotifications reminders, IExecutionContext executionContext)
        {
            var notification = reminders?.Notifications?.FirstOrDefault(n => n.NotificationType == ResourceReminderNotificationTypes.UnsubmittedExpense && n.TotalRecords > 0);
            if (notification == null)
            {
                return;
            }
            bool canEditExpenses = CPFeatures.CheckFeature(executionContext.ResourceId, "VEX", false, true);
            _notifications.Add(new PullNotification
            {
                PullNotificationType = GetCaller(),
                Priority = Priority.Normal,
                Subject = ContentStrings.GetPageContentValue(66172),
                TargetUri =
                    canEditExpenses
                        ? "/Core/Expense/vwExpenseSheet.aspx?rbyid=&expid=&cusid=&engid=&prjid="
                        : null,
                DisplayOrder = 14,
                Disabled = !canEditExpenses,
                UriParams =
                    canEditExpenses
                        ? new Dictionary<string, string>
                        {
                            {"rbyid", string.Empty},
                            {"expid", string.Empty},
                            {"cusid", string.Empty},
                            {"engid", string.Empty},
                            {"prjid", string.Empty}
                        }
                        : null,
                TotalRecords = notification.TotalRecords,
                DiscoveredOn = notification.DiscoveredOn
            });
        }

        /// <summary>
        /// Builds a new dictionary from the description list for the context's language and IsItd
        /// flag. ToDictionary throws ArgumentException if the list repeats a key.
        /// </summary>
        private IDictionary<string, string> GetWorkflowEntities(ExecutionContext executionContext)
        {
            return WorkflowEntityNameValueList
                .GetDescriptionList(executionContext.Language, executionContext.IsItd)
                .ToDictionary(x => x.Key, x => x.Value);
        }

        private string GetWorkflowEntityDescription(WorkflowEntityType entityType)
        {
            // The key is the enum name in upper case under the current culture; for example,
            // ResourceRequest gives RESOURCEREQUEST.
            string key = entityType.ToString().ToUpper();

            // A missing key or an unset dictionary gives an empty description instead of throwing,
            // and the workflow builders pass that empty string along with content ID 66150.
            return _workflowEnities != null && _workflowEnities.ContainsKey(key) ? _workflowEnities[key] : string.Empty;
        }
    }
}
