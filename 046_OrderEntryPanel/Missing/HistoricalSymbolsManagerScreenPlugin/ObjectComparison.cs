using System;

namespace HistoricalSymbolsManagerScreenPlugin
{
    internal static class ObjectComparison
    {
        /// <summary>A selector item's value compared with another value (the values are comparable enums).</summary>
        internal static int CompareTo(this object value, object other)
            => value is IComparable comparable ? comparable.CompareTo(other) : Equals(value, other) ? 0 : 1;
    }
}
