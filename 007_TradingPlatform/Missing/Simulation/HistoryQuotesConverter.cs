using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace SimulationEnvironmentControls.Models.History;

/// <summary>
/// Base of the replay's bar converters (Open, Close, OHLC, every price, mark): turns the history items of one step of a
/// symbol into the quotes the replay file holds, stamped with the replayed symbol's id.
/// </summary>
internal abstract class HistoryQuotesConverter
{
    protected readonly MessageSymbol symbol;

    protected HistoryQuotesConverter(MessageSymbol symbol)
    {
        this.symbol = symbol;
    }

    public abstract IEnumerable<EmulatorBasedHelper.QuotesHolder> GetQuotes(IHistoryItem[] items);
}
