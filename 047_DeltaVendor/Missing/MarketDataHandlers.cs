namespace 냶;

// The events DeltaMarketClient raises for a subscribed symbol (trades, quotes, mark, spot price, ticker, order book).
internal delegate void DeltaTradeHandler(IDeltaSymbol symbol, DeltaVendor.Common.Trade trade);

internal delegate void DeltaQuoteHandler(IDeltaSymbol symbol, DeltaVendor.Common.QuoteUpdate quote);

internal delegate void DeltaMarkPriceHandler(IDeltaSymbol symbol, DeltaVendor.Common.PriceUpdate markPrice);

internal delegate void DeltaSpotPriceHandler(IDeltaSymbol symbol, DeltaVendor.Common.PriceValue spotPrice);

/// <summary>isFirst: the symbol's first ticker since it was subscribed.</summary>
internal delegate void DeltaTickerHandler(IDeltaSymbol symbol, DeltaVendor.Common.Ticker ticker, bool isFirst);

internal delegate void DeltaOrderBookHandler(IDeltaSymbol symbol, DeltaVendor.DeltaOrderBookMessage orderBook);
