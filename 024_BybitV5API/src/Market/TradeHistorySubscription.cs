using BybitV5API.API.Models;

namespace BybitV5API.Market;

/// <summary>
/// Event on market trade
/// </summary>
/// <param name="symbol">Related symbol</param>
/// <param name="trade">Fresh trade</param>
public delegate void BybitOnMarketTradeEventHandler(BybitSymbol symbol, BybitRealtimeMarketTrade trade);
