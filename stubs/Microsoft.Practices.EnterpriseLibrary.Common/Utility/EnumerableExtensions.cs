// Stand-in for Enterprise Library's Common.Utility extension methods: 002 and 004 import the
// namespace for ForEach over any IEnumerable<T>.
using System;
using System.Collections.Generic;

namespace Microsoft.Practices.EnterpriseLibrary.Common.Utility
{
    public static class EnumerableExtensions
    {
        /// <summary>Runs the action on each item, in order.</summary>
        public static void ForEach<T>(this IEnumerable<T> sequence, Action<T> action)
        {
            if (sequence == null) throw new ArgumentNullException(nameof(sequence));
            if (action == null) throw new ArgumentNullException(nameof(action));

            foreach (var item in sequence)
            {
                action(item);
            }
        }
    }
}
