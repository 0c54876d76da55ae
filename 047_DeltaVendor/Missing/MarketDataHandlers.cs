namespace 냶;

// The events DeltaMarketClient raises for a subscribed symbol (trades, quotes, mark, spot price, ticker, order book).
internal delegate void 냶낵(냶냙 symbol, DeltaVendor.Common.Trade trade);

internal delegate void 냶났(냶냙 symbol, DeltaVendor.Common.QuoteUpdate quote);

internal delegate void 냶낡(냶냙 symbol, DeltaVendor.Common.PriceUpdate markPrice);

internal delegate void 냶낲(냶냙 symbol, DeltaVendor.Common.PriceValue spotPrice);

/// <summary>isFirst: the symbol's first ticker since it was subscribed.</summary>
internal delegate void 냶낕(냶냙 symbol, DeltaVendor.Common.Ticker ticker, bool isFirst);

internal delegate void 냶낢(냶냙 symbol, DeltaVendor.DeltaOrderBookMessage orderBook);
