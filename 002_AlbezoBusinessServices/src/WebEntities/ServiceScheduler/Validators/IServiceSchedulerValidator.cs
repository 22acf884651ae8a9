/*
 * Single validation step that takes no arguments and yields BrokenRule items.
 */
using Albezo.CommonServices.Framework;
using System.Collections.Generic;

namespace Albezo.BusinessServices.WebEntities.ServiceScheduler.Validators
{
    public interface IServiceSchedulerValidator
    {
        IEnumerable<BrokenRule> Validate();
    }
}
