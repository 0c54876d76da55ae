/*
 * A profile item that covers the chart's whole loaded history. The range starts at the left time
 * of the first bar and runs open-ended to DateTime.MaxValue. If the chart, series, cash item or
 * history is missing, the start is also DateTime.MaxValue. Updates are disabled.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart;

using System;
using BusinessLayer;
using BusinessLayer.Abstractions.Misc;
using Plugins.Renderers.VolumeProfile;
using BusinessLayer.Utils;

public class ChartSideProfileRendererChartRangeItem : ChartSideProfileRendererItem
{
    #region Properties

    public override Interval<DateTime> CurrentInterval
    {
        get
        {
            // Index 0 counted from Begin is the oldest bar.
            var from = this.Chart?.MainCashItemSeries?.CashItem?.historicalData != null ? this.Chart.MainCashItemSeries.CashItem.historicalData[0, SeekOriginHistory.Begin].TimeLeft : DateTime.MaxValue;
            var to = DateTime.MaxValue;

            return new Interval<DateTime>(from, to);
        }
    }

    public override bool IsUpdateAllowed => false;

    #endregion

    #region Constructor

    public ChartSideProfileRendererChartRangeItem(string id, Chart chart, bool enabled, VolumeProfileContentSettings settings, ICurrentDateTimeProvider dateTimeProvider, Func<ISessionsContainer> getSessionsContainer)
        : base(id, chart, enabled, settings, dateTimeProvider, getSessionsContainer)
    {
    }

    #endregion
}
