namespace 낙;

using BinanceAPI.Models.MarketData;

/// <summary>What the trading side reads of an exchange symbol.</summary>
internal static class 낙낥
{
    /// <summary>The largest quantity one market order may have (the market lot size filter's maximum); NaN when not given.</summary>
    public static double 낣(BinanceSymbol symbol)
    {
        var filter = symbol.Filters?.FirstOrDefault(f => f.Type == BinanceSymbolFilter.FilterTypeForMarketLotSize);
        return filter?.MaxQuantity is > 0 ? (double)filter.MaxQuantity.Value : double.NaN;
    }

    /// <summary>The symbol as shown in reports: base and quote asset.</summary>
    public static string 너(BinanceSymbol symbol) => symbol.BaseAsset + "/" + symbol.QuoteAsset;
}
