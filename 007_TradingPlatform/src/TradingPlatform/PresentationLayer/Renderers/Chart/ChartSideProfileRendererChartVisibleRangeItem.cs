/*
 * A custom-range profile item whose range is supplied by the constructor or SetInterval, never by
 * the user. AllowRangeSettings is false, so no From/To pickers are offered or applied. Its
 * debounced reload waits 1000 ms instead of 500 ms.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart;

using System;
using BusinessLayer;
using BusinessLayer.Abstractions.Misc;
using Plugins.Renderers.VolumeProfile;
using BusinessLayer.Utils;

public class ChartSideProfileRendererChartVisibleRangeItem : ChartSideProfileRendererChartCustomRangeItem
{
    #region Properties

    public override bool AllowRangeSettings => false;

    protected override int DelayBeforeReload => 1000;

    #endregion

    #region Constructor

    public ChartSideProfileRendererChartVisibleRangeItem(
        string id,
        Chart chart,
        Interval<DateTime> interval,
        bool enabled,
        VolumeProfileContentSettings settings,
        ICurrentDateTimeProvider dateTimeProvider,
        Func<ISessionsContainer> getSessionsContainer)
        : base(id, chart, interval, enabled, settings, dateTimeProvider, getSessionsContainer)
    {
    }

    #endregion
}
