using BybitV5API.API.Models;

namespace BybitV5API.Market;
/// <summary>
/// Order book event
/// </summary>
/// <param name="symbol">Related symbol</param>
/// <param name="book">Fresh books</param>
public delegate void BybitOnOrderBookEventHandler(BybitSymbol symbol, BybitMarketOrderBook book);
