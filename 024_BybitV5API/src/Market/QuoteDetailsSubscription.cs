using BybitV5API.API.Models;

namespace BybitV5API.Market;

/// <summary>
/// Event on mark price
/// </summary>
/// <param name="symbol">Related symbol</param>
/// <param name="mark">Fresh price</param>
public delegate void BybitOnMarkPriceEventHandler(BybitSymbol symbol, IBybitMarkPrice mark);

/// <summary>
/// Event on index price
/// </summary>
/// <param name="symbol">Related symbol</param>
/// <param name="index">Fresh index price</param>
public delegate void BybitOnIndexPriceEventHandler(BybitIndexSymbol symbol, IBybitIndexPrice index);
