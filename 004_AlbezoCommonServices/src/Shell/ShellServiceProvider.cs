/*
 * Builds the data the application shell needs: the application lock state, the user's dashboards
 * and the quick link menu item. Each method reads one of the three injected repositories and maps
 * its record onto a web model. GetDashboards first calls GetReports to collect the ids of reports
 * flagged as Cognos reports into XML, and passes that XML to the dashboard repository. It then
 * asks the Cognos utilities which Cognos dashboards are workspaces. The repositories are the only
 * shared state, and they are set once in the constructor.
 */
using Albezo.CommonServices.Cognos;
using Albezo.CommonServices.Framework;
using Albezo.CommonServices.Shared.NameValueLists;
using Albezo.WebApi.Models.Shell;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using System.Xml.Linq;

namespace Albezo.CommonServices.Shell
{
    /// <summary>
    /// ShellServiceProvider .
    /// </summary>
    /// <seealso cref="IShellServiceProvider" />
    public class ShellServiceProvider : IShellServiceProvider
    {
        private readonly IApplicationLockRepository _applicationLockRepository;
        private readonly IDashboardRepository _dashboardRepository;
        private readonly IQuickLinkRepository _quickLinkRepository;

        /// <summary>
        /// Initializes a new instance of the <see cref="ShellServiceProvider"/> class.
        /// </summary>
        /// <param name="dashboardRepository">The dashboard repository.</param>
        /// <param name="applicationLockRepository">The application lock repository.</param>
        /// <param name="quickLinkRepository">The quick link repository.</param>
        public ShellServiceProvider(
            IDashboardRepository dashboardRepository,
            IApplicationLockRepository applicationLockRepository,
            IQuickLinkRepository quickLinkRepository)
        {
            // A missing repository fails here, at construction, instead of on the first call that
            // uses it.
            _dashboardRepository = dashboardRepository ?? throw new ArgumentNullException(nameof(dashboardRepository));
            _applicationLockRepository = applicationLockRepository ?? throw new ArgumentNullException(nameof(applicationLockRepository));
            _quickLinkRepository = quickLinkRepository ?? throw new ArgumentNullException(nameof(quickLinkRepository));
        }

        /// <inheritdoc />
        public async Task<ApplicationLockModel> GetApplicationLockStatus(bool hasAdminAccess)
        {
            var applicationLock = new ApplicationLockModel();

            // Users with admin access get the new model back unchanged, and the lock record is
            // never read.
            if (hasAdminAccess)
                return applicationLock;

            // When the repository returns null there is no lock configured, so the same unchanged
            // model is returned.
            if (await _applicationLockRepository.Get() is not { } dbLock)
                return applicationLock;

            applicationLock.ForceLogoff = dbLock.EnableForceLogoff;
            applicationLock.WarningMessage = dbLock.WarningMessage;
            applicationLock.LockMessage = dbLock.LockMessage;
            // The lock time is compared with the record's own CurrentDate, not with the local
            // clock. The comparison is strict: at exactly LockDate the app is not yet locked.
            applicationLock.Locked = dbLock.LockImmediately || (dbLock.LockDate.HasValue && dbLock.CurrentDate > dbLock.LockDate.Value);

            // if we have determined the app is locked, or the lock date doesn't exist, return
            // early with the response we already have (nothing else to check)
            if (applicationLock.Locked || !dbLock.LockDate.HasValue)
                return applicationLock;

            applicationLock.EnableWarning = dbLock.CurrentDate >= dbLock.LockDate.Value.AddMinutes(dbLock.WarningThreshold * -1);

            return applicationLock;
        }

        /// <inheritdoc />
        public async Task<IEnumerable<DashboardInfoModel>> GetDashboards(IExecutionContext executionContext, bool isModernBrowser)
        {
            // The report XML is built before the repository call because the repository query
            // takes it as input.
            var reports = GetReports(executionContext, isModernBrowser);

            var dashboards = (await _dashboardRepository.Get(executionContext, reports))
                .Select(x => new DashboardInfoModel
                {
                    Id = x.PortalTemplateId,
                    Name = x.TemplateName,
                    SystemDefined = x.SystemDefined,
                    Mandatory = x.Mandatory,
                    Pinned = x.Pinned,
                    CognosDashboard = x.CognosPortal,
                    CognosObjectId = x.CognosPortalId,
                    CognosToolbarEnabled = x.CognosToolbar,
                })
                .ToList();

            // The Cognos lookup is skipped entirely when no dashboard is a Cognos dashboard.
            if (!dashboards.Any(x => x.CognosDashboard))
                return dashboards;

            using var utils = new CognosUtils();

            // The Cognos dashboard list is fetched once and then reused for every Cognos dashboard
            // in the loop below.
            var baseClasses = utils.GetCognosDashboards(executionContext.SessionId, executionContext.ResourceId);

            foreach (var dashboard in dashboards.Where(x => x.CognosDashboard))
                dashboard.CognosWorkspace = utils.IsPortalCognosWorkspace(baseClasses, dashboard.CognosObjectId.ToString());

            return dashboards;
        }

        /// <inheritdoc />
        public MenuItemModel GetQuickLinkAction(Guid sessionId)
        {
            var quickLinkModel = _quickLinkRepository.Get(sessionId);

            // Having no quick link is not an error; callers receive null.
            if (quickLinkModel == null)
                return null;

            var menuItemModel = new MenuItemModel
            {
                Key = "QUICKLINK",
            };

            switch (quickLinkModel.Code.ToUpper())
            {
                case "VEX": // expense
                    menuItemModel.Path = "/Core/TreeViews/tvExpCustomerTree.asp";
                    menuItemModel.RenderTarget = RenderTarget.Classic;
                    break;

                case "VTS": // timesheets
                    menuItemModel.Route = "Timesheet";
                    menuItemModel.RenderTarget = RenderTarget.Angular;
                    break;

                // Any code other than VEX or VTS is treated as a report, and the stored
                // QuickLinkUrl becomes the path.
                default: // report
                    menuItemModel.Path = quickLinkModel.QuickLinkUrl;
                    menuItemModel.RenderTarget = RenderTarget.Angular;
                    break;
            }

            menuItemModel.QuickLinkCode = quickLinkModel.Code;
            menuItemModel.QuickLinkEntityId = quickLinkModel.EntityId;

            return menuItemModel;
        }

        /// <summary>
        /// Returns an XElement that wraps a list of report guids
        /// </summary>
        /// <param name="executionContext">The execution context</param>
        /// <param name="isModernBrowser">Whether the user is using a modern browser</param>
        /// <returns>A wrapping XElement node</returns>
        private static XElement GetReports(IExecutionContext executionContext, bool isModernBrowser)
        {
            var reports = new XElement("reports");

            using var utils = new CognosUtils();
            // The second argument is the inverse of isModernBrowser.
            using var dataTable = utils.GetCPReports(executionContext.ResourceId, !isModernBrowser, executionContext.SessionId);

            // Only rows whose CognosReport value equals boolean true are kept, so a DBNull or
            // false value is skipped. The id is read from the third column by position. The result
            // looks like <reports><report id="..."/></reports>.
            foreach (var row in dataTable.AsEnumerable().Where(x => x["CognosReport"].Equals(true)))
                reports.Add(new XElement("report", new XAttribute("id", row[2].ToString())));

            return reports;
        }
    }
}
