/*
 * Declares internal contracts without implementations: lookup of additional info items by key,
 * position impact calculation, cross-rate entry lookup and a UTC clock.
 */
using System;
using TradingPlatform.BusinessLayer;
namespace TradingEmulator.Common
{
    interface IAdditionalInfoProvider
    {
        AdditionalInfoItem GetAdditionalInfo(string key);
    }
    interface IPositionImpactCalculator
    {
        AdditionalInfoItem GetAdditionalInfo(string key);

        double CalculateImpact(double value, PositionImpactType impactType, double amount);
    }
}
namespace TradingEmulator.Common
{
    interface IRateEntryLookup
    {
        /// <summary>
        /// Uses the Try pattern: the return value tells whether an entry exists for the pair, and
        /// the entry comes back through the out parameter.
        /// </summary>
        bool TryGetEntry(string first, string second, out TradingEmulator.EmulatorApi.CrossRates entry);
    }
    interface ICurrentTimeProvider
    {
        DateTime CurrentDateTimeUTC { get; }

    }
}
