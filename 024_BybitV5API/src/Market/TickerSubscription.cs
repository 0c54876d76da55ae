using BybitV5API.API.Models;

namespace BybitV5API.Market;

/// <summary>
/// Event on ticker
/// </summary>
/// <param name="symbol">Related symbol</param>
/// <param name="ticker">Fresh ticker</param>
/// <param name="isSnapshot">Is this update a snapshot</param>
public delegate void BybitOnTickerEventHandler(BybitSymbol symbol, BybitRealtimeTicker ticker, bool isSnapshot);
