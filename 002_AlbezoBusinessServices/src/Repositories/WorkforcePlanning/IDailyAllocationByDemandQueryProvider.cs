/*
 * Gives daily allocation query text for one DemandType: a fixed pre-query and a demand query that
 * can include system non-working days.
 */
using Albezo.BusinessServices.ResourceScheduling;

namespace Albezo.BusinessServices.Repositories.WorkforcePlanning
{
    public interface IDailyAllocationByDemandQueryProvider
    {
        DemandType DemandType { get; }

        string PreQuery { get; }

        string GetDemandQuery(bool includeSysNonWorkingDays = false);
    }
}
