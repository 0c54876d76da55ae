/*
 * Keeps an ordered list of VWAP ranges and sends every input sample to the newest one. Initialize
 * calls Clear on the outgoing range and creates a cumulative range or, for any other calculation
 * type, a per-bar rolling range using the rolling period; it then appends the range and increments
 * the index. Calculate does nothing until Initialize has run once. Remove and Dispose dispose the
 * ranges they drop.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using HistoryProcessorVwap.Models;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using VwapRange = HistoryProcessorContainer.VwapSourceBase;
using IntradayRollingVwapRange = HistoryProcessorContainer.VwapSourcePerBar;

namespace HistoryProcessorVwap;


internal sealed class VwapCalculator : IDisposable
{
    #region Fields
    private readonly VwapDataType dataType;
    private readonly VwapStdCalculationType stdCalculationType;
    private readonly VwapCalculationType vwapCalculationType;
    /// <summary>
    /// Stays 0 when the constructor without a rolling period is used.
    /// </summary>
    private int rollingPeriod;
    private readonly IList<VwapRange> vwapRanges;
    private int rangeIndex;
    #endregion Fields

    #region Properties
    public VwapRange CurrentRange { get; private set; }
    /// <summary>
    /// Returns an array copy, so callers may Remove ranges while iterating it.
    /// </summary>
    public IEnumerable<VwapRange> VWAPRanges => this.vwapRanges.ToArray();
    public int RangesCount => this.vwapRanges.Count;
    public VwapDataType DataType => this.dataType;
    public VwapStdCalculationType StdCalculationType => this.stdCalculationType;
    public VwapCalculationType VwapCalculationType => this.vwapCalculationType;
    #endregion Properties

    public VwapCalculator()
    {
        this.vwapRanges = new List<VwapRange>();
    }

    public VwapCalculator(
        VwapCalculationType vwapCalculationType,
        VwapDataType dataType,
        VwapStdCalculationType stdCalculationType): this()
    {
        this.vwapCalculationType = vwapCalculationType;
        this.dataType = dataType;
        this.stdCalculationType = stdCalculationType;
    }

    public VwapCalculator(
        VwapCalculationType vwapCalculationType,
        VwapDataType dataType,
        VwapStdCalculationType stdCalculationType,
        int rollingPeriod): this(vwapCalculationType, dataType, stdCalculationType)
    {
        this.rollingPeriod = rollingPeriod;
    }

    public void Calculate(IVWAPSourceItem sourceItem, bool updateExisting = true)
    {
        this.CurrentRange?.Calculate(sourceItem, updateExisting);
    }

    public void Initialize(Interval<DateTime> interval)
    {
        // The outgoing range is cleared but stays in the list until Remove is called.
        this.CurrentRange?.Clear();

        switch (this.VwapCalculationType)
        {
            case VwapCalculationType.Cumulative:
                this.CurrentRange = new VwapRange(
                    interval.From,
                    interval.To,
                    this.rangeIndex,
                    this.DataType,
                    this.StdCalculationType);
                break;

            default:
                this.CurrentRange = new IntradayRollingVwapRange(
                    interval.From,
                    interval.To,
                    this.rangeIndex,
                    this.DataType,
                    this.StdCalculationType)
                {
                    OtherBarsInRow = this.rollingPeriod
                };
                break;
        }

        this.vwapRanges.Add(this.CurrentRange);

        // Increases with every range and is never reset, so each range gets its own index.
        this.rangeIndex++;
    }

    public bool Remove(VwapRange range)
    {
        if (range == null)
            return false;

        // The range is disposed even when it is not in the list, in which case false is returned.
        range.Dispose();

        return this.vwapRanges.Remove(range);
    }

    #region Implementation of IDisposable

    public void Dispose()
    {
        foreach (var vwapRange in this.vwapRanges)
        {
            vwapRange.Dispose();
        }

        this.vwapRanges.Clear();

        this.CurrentRange = null;
    }
    #endregion
}
