/*
 * Holds a list of error records, each tying a process and task id to an error type, code and
 * description.
 */
using System;
using System.Collections.Generic;

namespace Albezo.BusinessServices.WebEntities.ErrorLog
{
    public class ErrorLogs
    {
        public ErrorLogs()
        {
            // The list is created here, so callers can add entries at once without a null check.
            ErrorLogEntities = new List<ErrorLogEntity>();
        }

        private IList<ErrorLogEntity> _errorLogEntities;
        public IList<ErrorLogEntity> ErrorLogEntities {
            get { return _errorLogEntities; }
            // The private setter lets callers change the list's contents but not swap the list
            // itself.
            private set { _errorLogEntities = value; }
        }
    }


    public class ErrorLogEntity
    {
        public Guid ProcessId { get; set; }

        public Guid TaskId { get; set; }

        public string ErrorType { get; set; }

        public int ErrorCode { get; set; }

        public string Description { get; set; }
    }
}
