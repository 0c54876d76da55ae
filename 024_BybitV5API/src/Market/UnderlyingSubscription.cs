using BybitV5API.API.Models;

namespace BybitV5API.Market;

/// <summary>
/// Event on underlying price
/// </summary>
/// <param name="symbol">Related symbol</param>
/// <param name="underlier">Fresh underlier</param>
public delegate void BybitOnUnderlyingPriceEventHandler(BybitSymbol symbol, IBybitOptionUnderlierPrice underlier);
