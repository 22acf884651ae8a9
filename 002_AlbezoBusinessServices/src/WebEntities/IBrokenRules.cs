/*
 * Exposes collected BrokenRule items through a read-only collection interface.
 */
using Albezo.CommonServices.Framework;
using System.Collections.Generic;

namespace Albezo.BusinessServices.WebEntities
{
    public interface IBrokenRules
    {
        IReadOnlyCollection<BrokenRule> BrokenRules { get; }
    }
}
