/*
 * Holds BrokenRule items. The constructor that takes items copies them into a new list, so later
 * changes to the source sequence do not show here.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace Albezo.CommonServices.Framework
{
    public sealed class BrokenRuleCollection : Collection<BrokenRule>
    {
        public BrokenRuleCollection()
        {
        }

        public BrokenRuleCollection(IEnumerable<BrokenRule> items)
            : base(new List<BrokenRule>(items))
        {
        }
    }
}
