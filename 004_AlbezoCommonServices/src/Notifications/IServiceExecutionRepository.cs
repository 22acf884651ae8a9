/*
 * Declares reading the stored run dates and updating the last run date.
 */
using System;
// ReSharper disable InconsistentNaming

namespace Albezo.CommonServices.Notifications
{
    public interface IServiceExecutionRepository
    {
        ServiceExecutionRunDate Get();

        void Update(DateTime lastRunDate);
    }
}
