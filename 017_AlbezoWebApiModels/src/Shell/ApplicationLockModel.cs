/*
 * Flags and messages telling a client whether the application is locked, warned about or forcing
 * logoff.
 */
namespace Albezo.WebApi.Models.Shell
{
    public class ApplicationLockModel
    {
        public bool EnableWarning { get; set; }

        public bool ForceLogoff { get; set; }

        public bool Locked { get; set; }

        public string LockMessage { get; set; }

        public string WarningMessage { get; set; }
    }
}
