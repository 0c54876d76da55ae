/*
 * Holds one VWAP input sample (time, price, size and close) that HistoryProcessorVwap builds and
 * passes to VwapCalculator.Calculate; the copy constructor and Clone copy all four values into a
 * new instance.
 */
using System;
using HistoryProcessorVwap.Models;

namespace HistoryProcessorVwap;


internal sealed class VWAPSourceItem : IVWAPSourceItem, ICloneable
{
    public VWAPSourceItem()
    {
    }

    public VWAPSourceItem(VWAPSourceItem source)
    {
        this.Time = source.Time;
        this.Price = source.Price;
        this.Size = source.Size;
        this.Close = source.Close;
    }

    #region Implementation of ICloneable

    public object Clone()
    {
        return new VWAPSourceItem(this);
    }
    #endregion Implementation of ICloneable

    #region Implementation of IVWAPSourceItem

    public DateTime Time { get; set; }

    public double Price { get; set; }

    public double Size { get; set; }

    public double Close { get; set; }
    #endregion Implementation of IVWAPSourceItem
}
