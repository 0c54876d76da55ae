using System;

namespace BybitV5API.API.Models
{
    /// <summary>
    /// Base interface for time bound records
    /// </summary>
    public interface IBybitTimeBased
    {
        /// <summary>
        /// Time, at witch an event occurred
        /// </summary>
        public DateTime Time { get; }
    }
}
