/*
 * Single validation step that takes no arguments and reports problems as BrokenRule items.
 */
using System.Collections.Generic;
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.CommonServices.Framework;

namespace Albezo.BusinessServices.WebEntities.ResourceScheduling.Validators
{
    public interface IDemandValidator
    {
        IEnumerable<BrokenRule> Validate();
    }
}
