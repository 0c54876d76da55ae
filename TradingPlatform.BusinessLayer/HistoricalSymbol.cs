using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

/// <summary>A symbol of replayed history (a backtest or market replay), not of a live connection.</summary>
public partial class HistoricalSymbol : Symbol
{
    internal HistoricalSymbol(MessageSymbol message, Connection connection)
        : base(message, connection)
    { }
}
