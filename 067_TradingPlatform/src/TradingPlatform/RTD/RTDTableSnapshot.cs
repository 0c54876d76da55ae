using System;
using System.Collections.Generic;

namespace TradingPlatform.RTD
{
    /// <summary>
    /// Encapsulates a snapshot of table data, with values stored per row and column.
    /// </summary>
    public class RTDTableSnapshot
    {
        // value, delay, type
        private readonly Dictionary<(int row, int col), (object value, string delay, Type type)> _store;

        /// <summary>
        /// Initializes a new instance of the RTDTableSnapshot class.
        /// </summary>
        public RTDTableSnapshot()
        {
            // Keys pair row and column, so one entry is held per cell; each value carries its
            // data, a delay text and its type.
            _store = new Dictionary<(int row, int col), (object value, string delay, Type type)>();
        }

        /// <summary>
        /// Adds a value of the specified type to the collection using the provided row and column identifiers.
        /// An existing value for the same row and column is kept.
        /// </summary>
        /// <param name="row">The identifier of the row for which the value is added.</param>
        /// <param name="col">The identifier of the col for which the value is added.</param>
        /// <param name="value">The value to add to the collection.</param>
        public void AddValue(int row, int col, (object value, string delay, Type type) value)
        {
            // TryAdd keeps the first value for a cell, so a later add for the same row and column
            // is silently dropped instead of replacing it.
            _store.TryAdd((row, col), value);
        }

        /// <summary>
        /// Attempts to retrieve the value associated with the specified row and column identifiers.
        /// </summary>
        /// <param name="row">The unique identifier of the row whose value is to be retrieved.</param>
        /// <param name="col">The unique identifier of the col whose value is to be retrieved.</param>
        /// <param name="value">When this method returns, contains the value associated with the specified row and column, or the default value
        /// if no value is found.</param>
        /// <returns>true if a value for the specified row and column is found; otherwise, false.</returns>
        public bool TryGetValue(int row, int col, out (object value, string delay, Type type) value)
        {
            // A missing cell gives false and a default tuple, whose fields are all null.
            return _store.TryGetValue((row, col), out value);
        }
    }
}
