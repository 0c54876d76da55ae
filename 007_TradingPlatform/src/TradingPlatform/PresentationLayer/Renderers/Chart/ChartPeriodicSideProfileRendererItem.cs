/*
 * Keeps a side-profile item tied to the current period interval. An interval generator, built from
 * the current UTC time, the period and the chart's sessions, time zone and session-reset setting,
 * supplies CurrentInterval. TryUpdate advances the generator when the current time has left that
 * interval and then reloads. Reload rebuilds the generator whenever forceUpdate is set. TryUpdate
 * clears the flag only around its own reload.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart;

using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Abstractions.Misc;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.IntervalGeneration;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile;

public class ChartPeriodicSideProfileRendererItem : ChartSideProfileRendererItem
{
    #region Fields

    private IntervalGenerator intervalGenerator;
    private readonly Period period;
    private bool forceUpdate;

    #endregion

    #region Properties

    public override Interval<DateTime> CurrentInterval => this.intervalGenerator.Current;

    public override bool IsUpdateAllowed => true;

    #endregion

    #region Constructors

    public ChartPeriodicSideProfileRendererItem(
        string id,
        Chart chart,
        bool enabled,
        Period period,
        VolumeProfileContentSettings settings,
        ICurrentDateTimeProvider dateTimeProvider,
        Func<ISessionsContainer> getSessionsContainer)
        : base(id, chart, enabled, settings, dateTimeProvider, getSessionsContainer)
    {
        this.period = period;
        Initialize();

        // Set after Initialize, so Reload calls made from outside TryUpdate rebuild the generator
        // from the current time.
        this.forceUpdate = true;
    }

    #endregion

    #region Overrides

    public override void Reload(bool forceReload)
    {
        if (this.forceUpdate)
        {
            Initialize();
        }

        base.Reload(forceReload);
    }

    public override void TryUpdate()
    {
        if (this.CurrentInterval.Contains(DateTimeProvider.DateTimeUtcNow))
            return;

        // The generator advances only one step per call, so a time several intervals ahead is
        // caught up by later TryUpdate calls.
        this.intervalGenerator.MoveNext();
        try
        {
            // Clearing the flag stops Reload from calling Initialize, which would call TryUpdate
            // again and could recurse without end.
            this.forceUpdate = false;
            this.Reload(false);
        }
        finally
        {
            // Restored even if Reload throws, so the next outside Reload still rebuilds the
            // generator.
            this.forceUpdate = true;
        }
    }

    #endregion

    #region Private Methods

    private void Initialize()
    {
        this.intervalGenerator = new ChartIntervalGenerator(
            DateTimeProvider.DateTimeUtcNow,
            this.period,
            this.Chart.Model.SessionsContainer,
            this.Chart.Model.CurrentTimeZone,
            this.Chart.Model.IsResetOnSessionBoundaryEnabled);

        // Checks the new generator's current interval against now, and if now lies outside it,
        // advances once and reloads.
        TryUpdate();
    }

    #endregion
}
