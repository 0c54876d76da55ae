// Chart centre: the imbalance enums, absent from the repository; members as their callers name them.
namespace ImbalanceZones
{
    /// <summary>What a bar's extreme level shows: nothing, volume on both sides (an unfinished auction), no buy volume
    /// or no sell volume. The profile renderer's names: TOP = no buy volume, BOTTOM = no sell volume.</summary>
    internal enum ZeroPrintType
    {
        None,
        Unfinished,
        NoBuy,
        NoSell,
        TOP = NoBuy,
        BOTTOM = NoSell,
    }

    /// <summary>The side of an imbalance zone. The profile renderer's names: buy zones colour the high level (buy)
    /// cells, sell zones the low level (sell) cells.</summary>
    internal enum ImbalanceZoneType
    {
        Buy,
        Sell,
        HIGH_LEVEL = Buy,
        LOW_LEVEL = Sell,
    }
}

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Cluster.Imbalance
{
    /// <summary>Which part of a bar ends a stacked zone: any part of its range (high to low) or its whole body (open
    /// to close).</summary>
    internal enum ImbalanceIntersectionType
    {
        Any,
        All,
        HighLow = Any,
    }
}

namespace ImbalanceInfo
{
    /// <summary>When the box shows a delta divergence: on every bar, or only after enough bars of rising highs or
    /// falling lows.</summary>
    internal enum DeltaDivergenceFilterType
    {
        Simple,
        HighLowBars,
        None = Simple,
        HighLowTrends = HighLowBars,
    }
}
