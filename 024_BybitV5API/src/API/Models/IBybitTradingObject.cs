using System;

namespace BybitV5API.API.Models
{
    /// <summary>
    /// Trading object interface
    /// </summary>
    public interface IBybitTradingObject<TCategory, TKey>
    {
        /// <summary>
        /// Object Id
        /// </summary>
        public TKey Id { get; }

        /// <summary>
        /// Category/product
        /// </summary>
        public TCategory? Category {get;}
    }
}
