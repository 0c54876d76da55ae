using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Abstractions;

namespace HistoryProcessorVwap;


/// <summary>
/// A single VWAP point; open, high, low and close all report the VWAP value and volume reports the
/// cumulative volume.
/// </summary>
internal sealed class VwapHistoryItem : IVwapHistoryItem, IHistoryItem, ICloneable
{
    #region Properties
    /// <summary>
    /// Specifies the range id of this History Item.
    /// </summary>
    public int RangeIndex { get; internal set; }

    /// <summary>
    /// Specifies the History Item Time.
    /// </summary>
    public DateTime TimeLeft { get; internal set; }

    /// <summary>
    /// Specifies the Vwap Value.
    /// </summary>
    public double Value { get; internal set; }

    /// <summary>
    /// Specifies the Standard Coefficient.
    /// </summary>
    public double STDCoefficient { get; internal set; }

    /// <summary>
    /// Specifies the Cummulative Volume Coefficient.
    /// </summary>
    public double CumulativeVolume { get; internal set; }

    /// <summary>
    /// Specifies the Cummulative Price by Volume Coefficient.
    /// </summary>
    public double CumulativePriceMVolume { get; internal set; }

    /// <summary>
    /// Specifies the Mean Price Deviation Coefficient.
    /// </summary>
    public double MPDCoefficient { get; internal set; }

    /// <summary>
    /// Specifies the current direction of Vwap.
    /// </summary>
    public VwapDirection Direction { get; internal set; }
    #endregion Properties

    #region Overrides of Object

    public override string ToString()
    {
        return $"{this.TimeLeft}: {this.Value}";
    }
    #endregion Overrides of Object

    #region Implementation of ICloneable

    object ICloneable.Clone()
    {
        return new VwapHistoryItem
        {
            TimeLeft = this.TimeLeft,
            CumulativeVolume = this.CumulativeVolume,
            CumulativePriceMVolume = this.CumulativePriceMVolume,
            MPDCoefficient = this.MPDCoefficient,
            RangeIndex = this.RangeIndex,
            STDCoefficient = this.STDCoefficient,
            Value = this.Value,
            Direction = this.Direction
        };
    }
    #endregion Implementation of ICloneable

    #region Implementation of IHistoryItem

    /// <summary>
    /// Custom data is not supported; callers that attach or read extra data on history items will
    /// get an exception.
    /// </summary>
    void IHistoryItem.SetData(string key, object data)
    {
        throw new NotSupportedException();
    }

    bool IHistoryItem.TryGetData<T>(string key, out T data)
    {
        throw new NotSupportedException();
    }

    double IHistoryItem.this[PriceType type] => type switch
    {
        PriceType.Open or PriceType.High or PriceType.Low or PriceType.Close => this.Value,
        PriceType.Volume => this.CumulativeVolume,
        _ => double.NaN
    };

    /// <summary>
    /// Both edges map to the same time, so a point has zero width, and any tick count set is read
    /// as UTC.
    /// </summary>
    long IHistoryItem.TicksLeft
    {
        get => this.TimeLeft.Ticks;
        set => this.TimeLeft = new DateTime(value, DateTimeKind.Utc);
    }

    long IHistoryItem.TicksRight
    {
        get => this.TimeLeft.Ticks;
        set => this.TimeLeft = new DateTime(value, DateTimeKind.Utc);
    }

    /// <summary>
    /// Volume analysis is not kept; assignments are dropped and reads give null.
    /// </summary>
    VolumeAnalysisData IHistoryItem.VolumeAnalysisData
    {
        set { }
        get => null;
    }
    #endregion
}
