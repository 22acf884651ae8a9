/*
 * Declares shell services: application lock status depending on admin access, dashboards per
 * context and browser kind, and a quick-link menu item per session.
 */
namespace Albezo.CommonServices.Shell
{
    using System.Collections.Generic;
    using System.Threading.Tasks;

    using Framework;
    using Albezo.WebApi.Models.Shell;

    public interface IShellServiceProvider
    {
        Task<ApplicationLockModel> GetApplicationLockStatus(bool hasAdminAccess);

        Task<IEnumerable<DashboardInfoModel>> GetDashboards(IExecutionContext executionContext, bool isModernBrowser);

        MenuItemModel GetQuickLinkAction(System.Guid sessionId);
    }
}
