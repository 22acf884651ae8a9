/*
 * Declares error log storage: delete by item identifier, read either through a DTO or by resource,
 * project and process identifiers, and insert one entry or many.
 */
namespace Albezo.BusinessServices.Repositories.ErrorLog
{
    using System;
    using System.Collections.Generic;

    using Albezo.BusinessServices.WebEntities.ErrorLog;

    public interface IErrorLogRepository
    {
        void Delete(Guid itemId);

        ErrorLogs Get(ErrorLogDTO errorLogDTO);

        IEnumerable<ErrorLogDTO> Get(Guid resourceId, Guid projectId, Guid processId);

        void Insert(ErrorLogDTO errorLogDTO);

        void Insert(IEnumerable<ErrorLogDTO> errors);
    }
}
