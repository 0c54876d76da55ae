// VWAP: the kind of a forward-extension line of a VWAP range and the band price calculator; absent from
// the repository. The lines are PluginHelpers' TimeInterval and IndicatorInterval (Missing/VwapLines.cs).
using System;
using TradingPlatform.BusinessLayer.Abstractions;

namespace 난
{
    /// <summary>What a forward line carries: the VWAP, a deviation band or a permissible-deviation band.</summary>
    internal enum 난낭
    {
        VwapForwardExtension,
        DeviationForwardExtension,
        MpdForwardExtension,
    }

    /// <summary>The price of a VWAP band.</summary>
    internal static class 난낣
    {
        /// <summary>The VWAP value moved by the band's offset.</summary>
        public static double 낿(IVwapHistoryItem item, double offset) => item.Value + offset;

        /// <summary>The permissible-deviation band of the step: the VWAP moved by value × step × the item's MPD coefficient.</summary>
        public static double 낿(IVwapHistoryItem item, double value, int step) => item.Value + value * step * item.MPDCoefficient;
    }
}
