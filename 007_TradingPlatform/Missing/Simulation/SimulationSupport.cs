// Names the simulation controls use for types held under other names, and the pieces of absent holders they read.
global using ObStatusClearingType = EmulatorBasedHelper.ClearingType;
global using MarketReplayGenerationMode = SimulationEnvironmentControls.Models.QuoteGenerationParametersGenerationType;

using System;
using TradingPlatform.BusinessLayer;

namespace SimulationEnvironmentControls.Models
{
    /// <summary>Stand-in for the hidden names of the simulation's accounts: markers made from the member names.</summary>
    internal static class RandomUtils
    {
        public const string User = "{RandomUtils.User}";
        public const string AccountSuffix = "{RandomUtils.AccountSuffix}";
        public const string CryptoAccountName = "{RandomUtils.CryptoAccountName}";
    }

    /// <summary>The aggregation a replayed symbol serves its history in: ticks (the name its history metadata lists).</summary>
    internal static class CandlesDataProvider
    {
        public const string TickDataAggregationSource = HistoryAggregationTick.StaticName;
    }

    public static class SelectItemValueComparison
    {
        /// <summary>Compares a selector item's value with a value (0 when they are equal), as the generation-mode selector, the chart and 046's notification and historical symbol settings ask.</summary>
        public static int CompareTo(this object value, object other)
        {
            if (Equals(value, other))
                return 0;
            if (value is IComparable comparable && other != null && value.GetType() == other.GetType())
                return comparable.CompareTo(other);
            return value == null ? -1 : 1;
        }
    }
}
