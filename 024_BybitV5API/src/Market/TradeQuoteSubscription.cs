using BybitV5API.API.Models;

namespace BybitV5API.Market;

/// <summary>
/// Event on market quote
/// </summary>
/// <param name="symbol">Related symbol</param>
/// <param name="quote">Fresh quote</param>
public delegate void BybitOnMarketQuoteEventHandler(BybitSymbol symbol, BybitRealtimeMarketQuote quote);
