/*
 * One dashboard entry: id, name, and pinned, mandatory and system-defined flags, plus Cognos flags
 * and an object id.
 */
using System;

namespace Albezo.WebApi.Models.Shell
{
    public class DashboardInfoModel : BaseModel
    {
        public bool CognosDashboard { get; set; }

        public Guid CognosObjectId { get; set; }

        public bool CognosToolbarEnabled { get; set; }

        public bool CognosWorkspace { get; set; }

        public Guid Id { get; set; }

        public bool Mandatory { get; set; }

        public string Name { get; set; }

        public bool Pinned { get; set; }

        public bool SystemDefined { get; set; }
    }
}
