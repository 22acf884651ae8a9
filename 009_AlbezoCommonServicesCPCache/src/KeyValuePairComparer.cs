using System;
using System.Collections.Generic;

namespace Albezo.CommonServices.CPCache
{
    /// <summary>Compares key value pairs by their key, ignoring case.</summary>
    /// <typeparam name="T">Generic type parameter.</typeparam>
    internal class KeyValuePairComparer<T> : IEqualityComparer<KeyValuePair<string, T>>
    {
        /// <summary>Tests if two key value pairs have the same key.</summary>
        /// <param name="x">The first pair.</param>
        /// <param name="y">The second pair.</param>
        /// <returns>True if the keys are equal, false if they are not.</returns>
        public bool Equals(KeyValuePair<string, T> x, KeyValuePair<string, T> y)
        {
            // A null key on x throws NullReferenceException.
            return x.Key.Equals(y.Key, StringComparison.InvariantCultureIgnoreCase);
        }

        /// <summary>Gets a hash code for the key of the pair.</summary>
        /// <param name="x">The pair.</param>
        /// <returns>A hash code.</returns>
        public int GetHashCode(KeyValuePair<string, T> x)
        {
            // Uses the same case-insensitive rule as Equals, so keys equal under Equals always
            // share a hash code.
            return StringComparer.InvariantCultureIgnoreCase.GetHashCode(x.Key);
        }
    }
}
