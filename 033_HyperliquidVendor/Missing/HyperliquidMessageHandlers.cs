using System;

namespace HyperliquidVendor;

/// <summary>
/// A receiver of the adapter's stream messages. The handlers are records, so a new handler around the same method
/// equals the one added before (the vendor removes them that way).
/// </summary>
internal abstract record HyperliquidMessageProcessor;

internal sealed record HyperliquidLastHandler(Action<string, HyperliquidLastTrade> Handler) : HyperliquidMessageProcessor;

/// <summary>
/// Best prices of the book: called with the best ask first, then the best bid (as the public client's quote event).
/// </summary>
internal sealed record HyperliquidQuoteHandler(Action<string, HyperliquidPriceLevel, HyperliquidPriceLevel, DateTime> Handler) : HyperliquidMessageProcessor;

internal sealed record HyperliquidDomHandler(Action<string, HyperliquidOrderBook> Handler) : HyperliquidMessageProcessor;
