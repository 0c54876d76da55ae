namespace 낙;

using BinanceAPI.Models.MarketData;

/// <summary>What the trading side reads of an exchange symbol.</summary>
internal static class BinanceSymbolInfo
{
    /// <summary>The largest quantity one market order may have (the market lot size filter's maximum); NaN when not given.</summary>
    public static double 낣(BinanceSymbol symbol)
    {
        var filter = symbol.Filters?.FirstOrDefault(f => f.Type == BinanceSymbolFilter.FilterTypeForMarketLotSize);
        return filter?.MaxQuantity is > 0 ? (double)filter.MaxQuantity.Value : double.NaN;
    }

    /// <summary>The symbol as shown in reports: base and quote asset.</summary>
    public static string 너(BinanceSymbol symbol) => symbol.BaseAsset + "/" + symbol.QuoteAsset;

    /// <summary>
    /// Futures: whether a contract is on a non-crypto underlying (it is listed on the second exchange and grouped
    /// by its underlying). The crypto underlying type's text is a hidden string absent from the sources (a marker here);
    /// a contract that names no underlying type is crypto.
    /// </summary>
    public static bool 난(BinanceSymbol symbol)
        => !string.IsNullOrEmpty(symbol.UnderlyingType) && symbol.UnderlyingType != "{낙낥.난}";
}
