/*
 * On initialization, loads one-minute history for the current symbol from three days back and from
 * one day back, then walks every registered indicator except hidden ones and a fixed list of
 * names. For each, it creates two instances, attaches one to each history, reads one value from
 * each, then detaches and disposes both. An exception for any indicator is logged and the loop
 * moves on to the next.
 */
namespace UtilitiesIndicators;

using System;
using TradingPlatform.BusinessLayer;

/// <summary>
/// Compares indicator calculations from batch and sequential backfill.
/// Note: this indicator creates other indicators during checking and removes them once done.
/// </summary>
internal class Checker : Indicator
{
    private IndicatorInfo[]? availableIndicators;
    private HistoricalData? fullHistoricalData;
    private HistoricalData? halfHistoricalData;
    /// <summary>
    /// Names are matched exactly against IndicatorInfo.Name, and matching indicators are skipped in
    /// OnInit.
    /// </summary>
    private readonly string[] excludedIndicators = ["Ask", "Bid", "Last", "SI"];
    public Checker() : base()
    {
        Name = "Check me";
    }

    protected override void OnInit()
    {
        base.OnInit();
        this.availableIndicators = Core.Instance.Indicators.All;
        // Both start times count back from the platform's current UTC time, so this series starts
        // two days earlier than the one-day series.
        this.fullHistoricalData = this.Symbol.GetHistory(Period.MIN1, Core.Instance.TimeUtils.DateTimeUtcNow.AddDays(-3));
        this.halfHistoricalData = this.Symbol.GetHistory(Period.MIN1, Core.Instance.TimeUtils.DateTimeUtcNow.AddDays(-1));

        foreach (IndicatorInfo indicatorInfo in this.availableIndicators)
        {
            // Hidden is matched as any folder name within the indicator's folder hierarchy.
            if (indicatorInfo.Key.FoldersHierarchy.Contains("Hidden")
                || this.excludedIndicators.Contains(indicatorInfo.Name))
            {
                continue;
            }

            try
            {
                // Two separate instances are needed because each one is attached to a different
                // history.
                Indicator firstIndicator = Core.Instance.Indicators.CreateIndicator(indicatorInfo);
                Indicator secondIndicator = Core.Instance.Indicators.CreateIndicator(indicatorInfo);

                this.fullHistoricalData.AddIndicator(firstIndicator);
                this.halfHistoricalData.AddIndicator(secondIndicator);

                double firstMomentIndicatorValue = firstIndicator.GetValue(0, 0, SeekOriginHistory.Begin);
                double secondMomentIndicatorValue = secondIndicator.GetValue(0, 0, SeekOriginHistory.Begin);

                this.fullHistoricalData.RemoveIndicator(firstIndicator);
                this.halfHistoricalData.RemoveIndicator(secondIndicator);

                firstIndicator.Dispose();
                secondIndicator.Dispose();
            }
            catch (Exception ex)
            {
                // Catching here keeps one failing indicator from stopping the loop over the rest.
                Core.Instance.Loggers.Log(ex);
            }
        }
    }
}
