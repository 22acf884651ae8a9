/*
 * Creates the IDemandUpdater to use for a given DemandType.
 */
using Albezo.BusinessServices.ResourceScheduling;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.DemandUpdater
{
    public interface IDemandUpdaterFactory
    {
        IDemandUpdater Create(DemandType demandType);
    }
}
