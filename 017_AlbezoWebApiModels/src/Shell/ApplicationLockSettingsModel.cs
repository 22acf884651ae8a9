/*
 * Admin settings for an application lock: lock date, immediate lock, warning threshold, forced
 * logoff and the messages shown.
 */
using System;

namespace Albezo.WebApi.Models.Shell
{
    public class ApplicationLockSettingsModel
    {
        public DateTime CurrentDate { get; set; }

        public bool AdminFullAccess { get; set; }

        public bool EnableForceLogoff { get; set; }

        public bool EnableWarnings { get; set; }

        public DateTime? LockDate { get; set; }

        public string LockMessage { get; set; } = string.Empty;

        public bool LockImmediately { get; set; }

        /// <summary>
        /// Starts as an empty Guid with an empty name instead of null, just as both message strings
        /// start empty.
        /// </summary>
        public IdentityModel<Guid> UpdatedBy { get; set; } = new IdentityModel<Guid> { Id = Guid.Empty, Name = string.Empty };

        public DateTime UpdatedOn { get; set; }

        public short WarningThreshold { get; set; }

        public string WarningMessage { get; set; } = string.Empty;
    }
}
