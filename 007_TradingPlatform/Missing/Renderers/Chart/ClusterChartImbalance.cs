// Chart centre: the cluster chart's imbalance pieces under the renderer's names, built on the repository's
// src/StackedImbalance (settings), src/ImbalanceInfo (the bar's info box) and src/ImbalanceZones (the calculator).
using System;
using System.Collections.Generic;
using ImbalanceZones;
using Localization;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>The stacked-imbalance settings of the cluster chart.</summary>
    internal class ClusterChartFilterSettings : StackedImbalance.StackedImbalanceSettings
    {
        /// <summary>Name of the setting that lets the visualization serve as the cash item (hidden text: marker).</summary>
        public const string VA_AVAILABLE_IN_VFC = "{ClusterChartFilterSettings.VA_AVAILABLE_IN_VFC}";

        /// <summary>Calls the handler each time the settings change in a way that needs the zones again.</summary>
        public void OnSettingsChanged(Action handler) => SettingsUpdated += handler;
    }

    /// <summary>The box of texts drawn over each bar (volume, delta, delta change, ratios, divergence).</summary>
    internal class ClusterChartInfoBox : ImbalanceInfo.ImbalanceInfoBox
    {
        /// <summary>Name of the box's on/off switch, which enables the box's other settings.</summary>
        public static string IsActiveEnabled => LocalizedStrings.EnabledName();
    }

    /// <summary>The labels' positions group of the footprint: its settings are the stacked-imbalance settings,
    /// enabled by their on/off switch.</summary>
    internal sealed class FootprintImbalanceLabelPositions : IDisposable
    {
        public static string ENABLE_SETTINGS_ITEM_NAME => Plugins.Strings.EnabledZones;

        public void Dispose()
        {
        }
    }

    /// <summary>The imbalance calculator of the cluster chart under the renderer's names.</summary>
    internal class ImbalanceDataManager : ImbalanceZoneCalculator
    {
        public ImbalanceDataManager(ClusterChartFilterSettings settings)
            : base(settings)
        {
        }

        /// <summary>The bars' imbalance state by the bar's left time (zero prints, unfinished auctions, ratios).</summary>
        public Dictionary<long, BarImbalanceCache> ZeroAndUnfinishedImbalances => BarCaches;

        public void UpdateHistoryItemDataSources(HistoricalData historicalData, double tickSize, int gapTicks) => Calculate(historicalData, tickSize, gapTicks);

        public void UpdateImbalance(IHistoryItem historyItem, IHistoryItem previousHistoryItem, int barIndex, double tickSize, int gapTicks, bool forceUpdate) =>
            Update(historyItem, previousHistoryItem, barIndex, tickSize, gapTicks, forceUpdate);

        public void ConsolidateStackedImbalances() => PublishZones();

        public void Reset() => Clear();
    }

    /// <summary>The zero/unfinished marks and labels of the visible bars, with the brushes and pens to draw them.</summary>
    internal class ClusterChartStackedZonesData : TradingPlatform.PresentationLayer.Plugins.Shared.PriceScaleDescriptor
    {
        public ClusterChartStackedZonesData(System.Drawing.Brush zeroTextBrush, System.Drawing.Pen zeroPen, System.Drawing.Brush unfinishedTextBrush, System.Drawing.Pen unfinishedPen)
            : base(zeroTextBrush, zeroPen, unfinishedTextBrush, unfinishedPen)
        {
        }
    }
}
