using HyperliquidVendor.Models;

namespace HyperliquidVendor;

/// <summary>
/// One price level of an l2Book message ("px", "sz", "n"): the book level under the name the vendor uses.
/// </summary>
internal class HyperliquidPriceLevel : HyperliquidBookLevel
{
    public int OrdersCount => QuotedLevels;

    public new HyperliquidPriceLevel Clone() => new HyperliquidPriceLevel
    {
        FormattedPrice = FormattedPrice,
        FormattedSize = FormattedSize,
        QuotedLevels = QuotedLevels
    };
}
