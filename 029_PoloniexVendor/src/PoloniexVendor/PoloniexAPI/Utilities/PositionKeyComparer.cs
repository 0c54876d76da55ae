/*
 * Treats two position entries as equal when their string keys match, ignoring the PoloniexPosition
 * values, so LINQ set operations match positions by symbol.
 */
using System.Collections.Generic;
using PoloniexVendor.PoloniexAPI.Models;

namespace PoloniexVendor.PoloniexAPI.Utilities
{
    /// <summary>
    /// Compares position entries by their key only.
    /// </summary>
    internal class PositionKeyComparer : IEqualityComparer<KeyValuePair<string, PoloniexPosition>>
    {
        public bool Equals(KeyValuePair<string, PoloniexPosition> x, KeyValuePair<string, PoloniexPosition> y)
        {
            return x.Key == y.Key;
        }

        public int GetHashCode(KeyValuePair<string, PoloniexPosition> obj)
        {
            // Hashes only the key, consistent with the ordinal string == in Equals.
            return obj.Key.GetHashCode();
        }
    }
}
