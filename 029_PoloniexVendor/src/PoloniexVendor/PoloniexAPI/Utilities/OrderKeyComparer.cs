/*
 * Treats two order entries as equal when their long keys match, ignoring the PoloniexOrder values,
 * so LINQ set operations match orders by key.
 */
using System.Collections.Generic;
using PoloniexVendor.PoloniexAPI.Models;

namespace PoloniexVendor.PoloniexAPI.Utilities
{
    /// <summary>
    /// Compares order entries by their key only.
    /// </summary>
    internal class OrderKeyComparer : IEqualityComparer<KeyValuePair<long, PoloniexOrder>>
    {
        public bool Equals(KeyValuePair<long, PoloniexOrder> x, KeyValuePair<long, PoloniexOrder> y)
        {
            return x.Key == y.Key;
        }

        /// <summary>
        /// Hashes only the key, consistent with Equals.
        /// </summary>
        public int GetHashCode(KeyValuePair<long, PoloniexOrder> obj)
        {
            return obj.Key.GetHashCode();
        }
    }
}
