namespace TradingPlatform.BusinessLayer.PowerTrades;

/// <summary>Which trades a power-trades zone is built from: all, up-ticks only or down-ticks only.</summary>
public enum PowerTradesFiltrationSide
{
    None,
    Up,
    Down,
    // the power-trades settings' names: both sides, the ask (buying) side, the bid (selling) side
    Both = None,
    Ask = Up,
    Bid = Down,
}
