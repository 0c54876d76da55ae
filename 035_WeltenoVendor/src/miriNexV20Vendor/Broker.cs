/*
 * Describes a broker by its name, a display name that falls back to that name, an exclusion list
 * of group names and a category-to-symbol-type mapper that returns Index for every id; each broker
 * subclass overrides these.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace miriNexV20Vendor
{
    internal class Broker
    {
        /// <summary>
        /// The private setter is only used by the constructors shown here, and both leave Id at 0.
        /// </summary>
        public int Id { get; private set; } = 0;
        /// <summary>
        /// A new list is built on every read, so changes a caller makes to it are lost.
        /// </summary>
        public virtual IList<string> ExcludedGroups => new List<string>(); 
        public virtual string BrokerName { get; private set; }
        public virtual string DisplayBrokerName => BrokerName;
        public virtual SymbolType GetSymbolTypeByCategotyID(long categoryId) => SymbolType.Index;
        public Broker()
        {
            Id = 0;
        }
        public Broker(string defaultBrokerName)
        {
            BrokerName = defaultBrokerName;
        }
    }
}
