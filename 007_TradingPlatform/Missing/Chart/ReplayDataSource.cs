using System.Collections.Generic;
using EmulatorBasedHelper;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace Trading_Platform.PresentationLayer.Plugins.Replay;

/// <summary>
/// A source of the replay's quotes: turns recorded history items of one symbol into book snapshots (each kind of
/// source its own way), played at <see cref="Speed"/>.
/// </summary>
internal abstract class ReplayDataSource
{
    protected MessageSymbol Symbol { get; }

    /// <summary>Whether quotes are played without the shortest gap between them.</summary>
    public bool IgnoreMinQuoteTime { get; }

    public double Speed { get; }

    protected ReplayDataSource(MessageSymbol symbol, bool ignoreMinQuoteTime, double speed)
    {
        this.Symbol = symbol;
        this.IgnoreMinQuoteTime = ignoreMinQuoteTime;
        this.Speed = speed;
    }

    /// <summary>The book snapshots the items make.</summary>
    public abstract IEnumerable<QuotesHolder> GetQuotes(IHistoryItem[] items);

    /// <summary>A history volume as a book size: in lots of the symbol.</summary>
    protected double ConvertSize(double volume) => this.Symbol.LotSize > 0 ? volume / this.Symbol.LotSize : volume;
}
